using System;
using System.Collections.Generic;

namespace Quatezo.IO
{
    /// <summary>
    /// The base of every search condition. <see cref="FileTypes"/> tells which kinds of item the
    /// condition applies to: combined conditions skip a child for an item of another kind.
    /// </summary>
    public abstract class SearchCondition
    {
        private SearchConditionFileTypes _fileTypes;

        protected SearchCondition(SearchConditionFileTypes fileTypes)
        {
            _fileTypes = fileTypes;
        }

        /// <summary>
        /// Returns true if the file or directory satisfies the condition.
        /// </summary>
        public abstract bool Matches(IFileInfo file);

        /// <summary>
        /// Kinds of item (file, directory, symlink) the condition applies to.
        /// </summary>
        public virtual SearchConditionFileTypes FileTypes
        {
            get { return _fileTypes; }
            set { _fileTypes = value; }
        }

        /// <summary>
        /// A mask string stands for a <see cref="NameSearchCondition"/> over it; null stays null.
        /// </summary>
        public static implicit operator SearchCondition(string fileMasks)
        {
            return fileMasks == null ? null : new NameSearchCondition(fileMasks);
        }

        /// <summary>
        /// Items that match <paramref name="include"/> and not <paramref name="exclude"/>; the
        /// exclusion applies only to items of the kinds in exclude's FileTypes.
        /// </summary>
        public static SearchCondition operator -(SearchCondition include, SearchCondition exclude)
        {
            return new ExceptSearchCondition(include, exclude);
        }

        /// <summary>
        /// Collects the conditions given to a combined condition: conditions as they are, strings
        /// as name masks. Null entries are left out.
        /// </summary>
        protected static SearchCondition[] ExtractConditions(object[] conditions)
        {
            var result = new List<SearchCondition>();
            foreach (object condition in conditions ?? new object[0])
            {
                if (condition == null)
                {
                    continue;
                }
                var searchCondition = condition as SearchCondition;
                var masks = condition as string;
                if (searchCondition == null && masks == null)
                {
                    throw new ArgumentException("A condition must be a SearchCondition or a file mask string.", "conditions");
                }
                result.Add(searchCondition ?? new NameSearchCondition(masks));
            }
            return result.ToArray();
        }

        /// <summary>
        /// OutOfScope if the item is none of the given kinds; otherwise No as soon as a condition
        /// that applies to the item does not match, else Yes.
        /// </summary>
        protected static SearchConditionResult MatchesAllConditions(IFileInfo item, SearchCondition[] conditions, SearchConditionFileTypes fileTypes)
        {
            if (!IsOfType(item, fileTypes))
            {
                return SearchConditionResult.OutOfScope;
            }
            foreach (SearchCondition condition in conditions)
            {
                if (IsOfType(item, condition.FileTypes) && !condition.Matches(item))
                {
                    return SearchConditionResult.No;
                }
            }
            return SearchConditionResult.Yes;
        }

        /// <summary>
        /// OutOfScope if the item is none of the given kinds or no condition applies to it; Yes as
        /// soon as an applying condition matches, else No.
        /// </summary>
        protected static SearchConditionResult MatchesOneCondition(IFileInfo item, SearchCondition[] conditions, SearchConditionFileTypes fileTypes)
        {
            var result = SearchConditionResult.OutOfScope;
            if (IsOfType(item, fileTypes))
            {
                foreach (SearchCondition condition in conditions)
                {
                    if (IsOfType(item, condition.FileTypes))
                    {
                        if (condition.Matches(item))
                        {
                            return SearchConditionResult.Yes;
                        }
                        result = SearchConditionResult.No;
                    }
                }
            }
            return result;
        }

        private static bool IsOfType(IFileInfo item, SearchConditionFileTypes fileTypes)
        {
            return (item.IsFile && (fileTypes & SearchConditionFileTypes.File) != 0)
                || (item.IsDirectory && (fileTypes & SearchConditionFileTypes.Directory) != 0)
                || (item.IsSymlink && (fileTypes & SearchConditionFileTypes.Symlink) != 0);
        }

        private sealed class ExceptSearchCondition : SearchCondition
        {
            private readonly SearchCondition[] _include;
            private readonly SearchCondition[] _exclude;

            public ExceptSearchCondition(SearchCondition include, SearchCondition exclude)
                : base(include.FileTypes)
            {
                _include = new[] { include };
                _exclude = new[] { exclude };
            }

            public override bool Matches(IFileInfo file)
            {
                return MatchesAllConditions(file, _include, _include[0].FileTypes) != SearchConditionResult.No
                    && MatchesOneCondition(file, _exclude, _exclude[0].FileTypes) != SearchConditionResult.Yes;
            }
        }
    }
}
