/*
 * Reports two files as Equal only when their attribute values match exactly; any difference gives
 * NotEqual.
 */
namespace Quatezo.IO
{
    public class FileAttributesComparer : FileComparer
    {
        public override FileComparisonResult Compare(IFileInfo x, IFileInfo y)
        {
            if (x.Attributes != y.Attributes)
            {
                return FileComparisonResult.NotEqual;
            }

            return FileComparisonResult.Equal;
        }
    }
}
