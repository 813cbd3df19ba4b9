/*
 * Matches files whose length lies in an inclusive range between the minimum and maximum sizes, and
 * passes SearchConditionFileTypes.File to its base.
 */
namespace Quatezo.IO
{
    public class SizeSearchCondition : SearchCondition
    {
        private readonly long _maxSize;
        private readonly long _minSize;

        public SizeSearchCondition(long minSize, long maxSize) : base(SearchConditionFileTypes.File)
        {
            _minSize = minSize;
            _maxSize = maxSize;
        }

        public override bool Matches(IFileInfo file)
        {
            if (file == null)
            {
                throw new System.ArgumentNullException("file");
            }

            // Both bounds are inclusive: with 10 and 20, lengths 10 and 20 match but 21 does not.
            return (file.Length >= MinSize && !(file.Length > MaxSize));
        }

        #region properties

        public long MaxSize
        {
            get { return _maxSize; }
        }

        public long MinSize
        {
            get { return _minSize; }
        }

        #endregion
    }
}
