/*
 * Treats two files as Equal only when their last-write times are identical; any difference gives
 * NotEqual.
 */
namespace Quatezo.IO
{
    public class FileLastWriteTimeComparer : FileComparer
    {
        public override FileComparisonResult Compare(IFileInfo x, IFileInfo y)
        {
            if(x.LastWriteTime != y.LastWriteTime)
            {
                return FileComparisonResult.NotEqual;
            }

            return FileComparisonResult.Equal;
        }
    }
}
