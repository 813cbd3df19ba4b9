/*
 * Compares two files by length. With resumability checking on, it also reports Resumable when x is
 * longer than y; otherwise it gives only Equal or NotEqual.
 */
namespace Quatezo.IO
{
    public class FileSizeComparer : FileComparer
    {
        private bool _checkForResumability;

        /// <summary>
        /// Resumability checking is off by default.
        /// </summary>
        public FileSizeComparer()
        {
        }

        public FileSizeComparer(bool checkForResumability)
        {
            _checkForResumability = checkForResumability;
        }

        public override FileComparisonResult Compare(IFileInfo x, IFileInfo y)
        {
            if (_checkForResumability)
            {
                // For example, x of 100 bytes and y of 40 gives Resumable, while y of 120 gives
                // NotEqual.
                if(x.Length == y.Length)
                {
                    return FileComparisonResult.Equal;
                }
                else if(x.Length > y.Length)
                {
                    return FileComparisonResult.Resumable;
                }

                return FileComparisonResult.NotEqual;
            }

            if (x.Length != y.Length)
            {
                return FileComparisonResult.NotEqual;
            }

            return FileComparisonResult.Equal;
        }
    }
}
