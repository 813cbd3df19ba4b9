/*
 * Compares two files by their names only, giving Equal or NotEqual.
 */
namespace Quatezo.IO
{
    public class FileNameComparer : FileComparer
    {
        private readonly bool _ignoreCase;

        public FileNameComparer() : this(true)
        {    
        }

        public FileNameComparer(bool ignoreCase)
        {
            _ignoreCase = ignoreCase;
        }

        public override FileComparisonResult Compare(IFileInfo x, IFileInfo y)
        {
            // With the default constructor, case is ignored, so "A.txt" and "a.txt" compare Equal.
            if (string.Compare(x.Name, y.Name, _ignoreCase) != 0)
            {
                return FileComparisonResult.NotEqual;
            }

            return FileComparisonResult.Equal;
        }
    }
}
