namespace Quatezo.IO
{
    /// <summary>
    /// Multiple file comparer combined with &amp;&amp; operator.
    /// </summary>
    public class AndFileComparer : FileComparer
    {
        readonly FileComparer[] _comparers;

        /// <summary>
        /// Create new instance of class <see cref="AndFileComparer"/>.
        /// </summary>
        /// <param name="comparers">List of <see cref="FileComparer"/>.</param>
        public AndFileComparer(params FileComparer[] comparers)
        {
            // The array is kept as passed. With no comparers, Compare returns Equal for any pair.
            _comparers = comparers;
        }
        /// <summary>
        /// Compares two files with or files metadata.
        /// </summary>
        /// <param name="x">Source file.</param>
        /// <param name="y">Destination file.</param>
        /// <returns>if true source file and destination file are equal, otherwise NotEqual.</returns>
        public override FileComparisonResult Compare(IFileInfo x, IFileInfo y)
        {
            // Stops at the first comparer that does not report Equal, so later comparers are not
            // called. Any such result becomes NotEqual.
            foreach (var comparer in _comparers)
                if (comparer.Compare(x, y) != FileComparisonResult.Equal)
                    return FileComparisonResult.NotEqual;
            return FileComparisonResult.Equal;
        }
    }
}
