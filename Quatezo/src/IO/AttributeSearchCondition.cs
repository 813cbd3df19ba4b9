using System;
using System.IO;

namespace Quatezo.IO
{
    /// <summary>
    /// Search conditions for specified file attributes.
    /// </summary>
    public class AttributeSearchCondition : SearchCondition
    {
        readonly FileAttributes _attrs;
        /// <summary>
        /// Create new instance of <see cref="AttributeSearchCondition"/> class.
        /// </summary>
        /// <param name="attributes">Attribute to search.</param>
        public AttributeSearchCondition(FileAttributes attributes)
            : this(attributes, SearchConditionFileTypes.Any)
        { }

        /// <summary>
        /// Create new instance of <see cref="AttributeSearchCondition"/> class.
        /// </summary>
        /// <param name="attributes">Attribute to search.</param>
        /// <param name="fileType">Search "any", or "File", or "Directory".</param>
        public AttributeSearchCondition(FileAttributes attributes, SearchConditionFileTypes fileType)
            : base(fileType)
        {
            _attrs = attributes;
        }

        /// <summary>
        /// Returns true if file attribute has <see cref="Attributes"/>.
        /// </summary>
        /// <param name="file">File to search.</param>
        /// <returns>Returns true if file attribute has <see cref="Attributes"/>.</returns>
        public override bool Matches(IFileInfo file)
        {
            if (file == null)
            {
                throw new ArgumentNullException("file");
            }
            // Matches when the file has any of the requested attributes, not all of them: Hidden |
            // System matches a file that is only Hidden. Zero attributes match nothing. FileTypes
            // is not checked here.
            return (file.Attributes & Attributes) != 0;
        }

        /// <summary>
        /// Attributes
        /// </summary>
        public FileAttributes Attributes
        {
            get { return _attrs; }
        }
    }

}
