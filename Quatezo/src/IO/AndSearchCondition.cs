using System.Collections;

namespace Quatezo.IO
{
    /// <summary>
    /// Multiple search contiditon combined by &amp; operator.
    /// </summary>
    public class AndSearchCondition : SearchCondition
    {
        readonly SearchCondition[] _conditions;

        /// <summary>
        /// Create new instance of class <see cref="AndSearchCondition"/>.
        /// </summary>
        /// <param name="conditions">Array of <see cref="SearchCondition"/>.</param>
        public AndSearchCondition(params object[] conditions)
            : base(SearchConditionFileTypes.Any)
        {
            // At least two conditions must remain after extraction, or the constructor throws.
            _conditions = ExtractConditions(conditions);
            if (_conditions.Length < 2)
            {
                throw new System.ArgumentOutOfRangeException("conditions", _conditions.Length, "An AndSearchCondition requires at least two conditions.");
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
            return MatchesAllConditions(item, _conditions, FileTypes) != SearchConditionResult.No;
        }

        /// <summary>
        /// Returns all <see cref="SearchCondition"/> collection.
        /// </summary>
        public IEnumerable Conditions
        {
            get { return _conditions; }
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
                foreach (var condition in _conditions)
                {
                    types |= condition.FileTypes;
                }
                return types;
            }
            set
            {
                // Writes one value to every child, so reading FileTypes afterwards returns that
                // value.
                foreach (var condition in _conditions)
                {
                    condition.FileTypes = value;
                }
            }
        }
    }
}
