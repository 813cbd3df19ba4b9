namespace Quatezo.IO
{
    /// <summary>
    /// The base of the comparers that decide whether a file must be transferred or synchronized.
    /// </summary>
    public abstract class FileComparer
    {
        public abstract FileComparisonResult Compare(IFileInfo x, IFileInfo y);
    }
}
