using System.IO;
using System.Text;

namespace Quatezo.IO
{
    /// <summary>
    /// A memory stream that carries the text encoding used to write strings into it.
    /// </summary>
    internal class MemoryStreamEx : MemoryStream
    {
        public MemoryStreamEx(Encoding encoding)
        {
            Encoding = encoding;
        }

        public Encoding Encoding { get; set; }
    }
}
