namespace Quatezo.IO
{
    /// <summary>
    /// Source file system and Destination file system pair.
    /// </summary>
    public class SourceDestinationFileSystemsPair
    {
        /// <summary>
        /// Source.
        /// </summary>
        public IFileSystem Source;
        /// <summary>
        /// Destination.
        /// </summary>
        public IFileSystem Destination;

        /// <summary>
        /// Created only inside this assembly, but both fields are public and can be reassigned.
        /// </summary>
        internal SourceDestinationFileSystemsPair(IFileSystem source, IFileSystem dest)
        {
            Source = source;
            Destination = dest;
        }
    }
}
