using System;
using System.IO;

namespace Quatezo.IO
{
    /// <summary>
    /// Compares the bytes of two files, read through their own file systems (the reads are
    /// reported as Comparing progress). With resumability checking on, an x that starts with all
    /// of a shorter y reports Resumable.
    /// </summary>
    public class FileContentComparer : FileComparer
    {
        private readonly bool _checkForResumability;

        public FileContentComparer()
        {
        }

        public FileContentComparer(bool checkForResumability)
        {
            _checkForResumability = checkForResumability;
        }

        public override FileComparisonResult Compare(IFileInfo x, IFileInfo y)
        {
            byte[] first = Read(x, y);
            byte[] second = Read(y, x);
            int common = Math.Min(first.Length, second.Length);
            for (int i = 0; i < common; i++)
            {
                if (first[i] != second[i])
                {
                    return FileComparisonResult.NotEqual;
                }
            }
            if (first.Length == second.Length)
            {
                return FileComparisonResult.Equal;
            }
            return _checkForResumability && first.Length > second.Length ? FileComparisonResult.Resumable : FileComparisonResult.NotEqual;
        }

        private static byte[] Read(IFileInfo file, IFileInfo other)
        {
            var content = new MemoryStream();
            file.FileSystem.TransferDataFromFileToStream(file, other.FileSystem, other, content, true, 0);
            return content.ToArray();
        }
    }
}
