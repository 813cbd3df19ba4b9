using System;
using System.Text;

namespace Quatezo.IO
{
    /// <summary>
    /// Search files contiditon for file with specified name.
    /// </summary>
    public class NameSearchCondition : SearchCondition
    {
        /// <summary>
        /// Creare new instance of <see cref="NameSearchCondition"/> class.
        /// </summary>
        /// <param name="fileMasks">Case insensitive file mask with wildcard chars. Masks are separated with ; (ASCII 3B), | (ASCII 7C) or , (ASCII 2C). If the pattern starts with the colon character (:) the comparison is case sensitive.</param>
        public NameSearchCondition(string fileMasks)
            : this(fileMasks, true)
        { }

        /// <summary>
        /// User friedly name.
        /// </summary>
        public override string ToString()
        {
            // Masks are joined with '|' whatever separators were used when parsing.
            var sb = new StringBuilder("");
            if (_masks != null)
            {
                foreach (var mask in _masks)
                {
                    sb.Append(mask + "|");
                }
            }
            if (sb.Length > 0)
            {
                sb.Length -= 1;
            }
            return string.Format("FileMasks: {0}, FileType: {1}", sb, FileTypes);
        }
        /// <summary>
        /// Create new instance of <see cref="NameSearchCondition"/> class.
        /// </summary>
        /// <param name="fileMasks">File masks.</param>
        /// <param name="ignoreCase">if true ignore case.</param>
        public NameSearchCondition(string fileMasks, bool ignoreCase)
            : this(fileMasks, SearchConditionFileTypes.Any)
        {
            // A leading colon forces case-sensitive matching. The chained constructor has already
            // set that and stripped the colon, so ignoreCase only applies without it.
            if (fileMasks == null || !fileMasks.StartsWith(":"))
            {
                _ignoreCase = ignoreCase;
            }
        }

        /// <summary>
        /// Create new instance of <see cref="NameSearchCondition"/> class.
        /// </summary>
        /// <param name="fileMasks">File masks.</param>
        /// <param name="fileTypes">Type of file to match.</param>
        public NameSearchCondition(string fileMasks, SearchConditionFileTypes fileTypes)
            : base(fileTypes)
        {
            // Null leaves no masks, and Matches then accepts every file.
            if (fileMasks == null)
            {
                return;
            }
            // Only trailing whitespace is removed, so in "*.txt; *.doc" the second mask is "
            // *.doc", leading space included.
            fileMasks = fileMasks.TrimEnd();
            if (fileMasks.Length == 0)
            {
                throw new ArgumentException("The fileMasks is an empty string, or contains only whitespace.", "fileMasks");
            }
            // Only the platform's DirectorySeparatorChar is rejected.
            if (fileMasks.IndexOf(System.IO.Path.DirectorySeparatorChar) != -1)
            {
                throw new ArgumentException("The fileMasks contains a path.", "fileMasks");
            }
            if (fileMasks.StartsWith(":"))
            {
                _ignoreCase = false;
                fileMasks = fileMasks.Remove(0, 1);
            }
            else
            {
                _ignoreCase = true;
            }
            // Empty entries are kept: "*.txt;" also yields an empty mask, which matches only an
            // empty name.
            _masks = fileMasks.Split(new[] { ';', '|', ',' });
        }

        bool _ignoreCase;
        string[] _masks;


        /// <summary>
        /// Returns true if file matches with <see cref="NameSearchCondition"/> condition.
        /// </summary>
        /// <param name="file">File to match with this <see cref="SearchCondition"/> condition.</param>
        /// <returns>True if file matches with <see cref="NameSearchCondition"/> condition.</returns>
        public override bool Matches(IFileInfo file)
        {
            if (file == null)
            {
                throw new ArgumentNullException("file");
            }

            if (_masks == null)
            {
                return true;
            }
            string name = file.Name;
            // Any one mask matching is enough.
            foreach (string fileMask in _masks)
            {
                if (Wildcard.Match(fileMask, name, _ignoreCase))
                    return true;
            }
            return false;
        }


        /// <summary>
        /// True if search case insensitive.
        /// </summary>
        public bool IgnoreCase
        {
            get { return _ignoreCase; }
            set { _ignoreCase = value; }
        }

        /// <summary>
        /// Header file masks separated with | , or ;.
        /// On C#:  string[] masks = FileMasks. Split(new char[]{ ';' , '|', ','});.
        /// </summary>
        public string[] FileMasks
        {
            get { return _masks; }
            // The array is stored as given, with no colon handling, trimming or splitting, and
            // IgnoreCase is left unchanged.
            set { _masks = value; }
        }

        internal bool IsSearchingAll()
        {
            // Needs masks to be set. Only a single "*" or "*.*" mask counts; "*;*.txt" does not.
            if (_masks.Length == 1 && (_masks[0] == "*" || _masks[0] == "*.*"))
            {
                return true;
            }
            return false;
        }
    }
}
