using System.Collections;

namespace Quatezo.IO
{
    /// <summary>
    /// Multiple search contiditon combined by &amp; operator.
    /// </summary>
    public class AndSearchCondition : SearchCondition
    {
        readonly SearchCondition[] _cs;

        /// <summary>
        /// Create new instance of class <see cref="AndSearchCondition"/>.
        /// </summary>
        /// <param name="conditions">Array of <see cref="SearchCondition"/>.</param>
        public AndSearchCondition(params object[] conditions)
            : base(SearchConditionFileTypes.Any)
        {
            // At least two conditions must remain after extraction, or the constructor throws.
            _cs = ExtractConditions(conditions);
            if (_cs.Length < 2)
            {
                throw new System.ArgumentOutOfRangeException("conditions", _cs.Length, "An AndSearchCondition requires at least two conditions.");
            }
        }

        /// <summary>
        /// Check if item satisfiend search condition.
        /// </summary>
        /// <param name="item">File or directory item to check.</param>
        /// <returns>True if file satisfied search condition.</returns>
        public override bool Matches(IFileInfo item)
        {
            // Only an explicit No fails the item; any other result counts as a match.
            return MatchesAllConditions(item, _cs, FileTypes) != SearchConditionResult.No;
        }

        /// <summary>
        /// Returns all <see cref="SearchCondition"/> collection.
        /// </summary>
        public IEnumerable Conditions
        {
            get { return _cs; }
        }

        /// <summary>
        /// File type to include to search result.
        /// </summary>
        public override SearchConditionFileTypes FileTypes
        {
            get
            {
                // Union of the children's file types, so the combination accepts a type if any
                // child does.
                SearchConditionFileTypes types = SearchConditionFileTypes.None;
                foreach (var condtion in _cs)
                {
                    types |= condtion.FileTypes;
                }
                return types;
            }
            set
            {
                // Writes one value to every child, so reading FileTypes afterwards returns that
                // value.
                foreach (var condtion in _cs)
                {
                    condtion.FileTypes = value;
                }
            }
        }
    }
}
