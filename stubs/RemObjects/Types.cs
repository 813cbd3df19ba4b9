// Stand-in (see Sdk.cs): the RemObjects.SDK.Types that 001 and 002 use.
using System.ComponentModel;
using System.IO;

namespace RemObjects.SDK.Types
{
    /// <summary>A block of bytes passed through a call as it is.</summary>
    public class Binary : MemoryStream
    {
        public Binary() { }
        public Binary(byte[] data) { Write(data, 0, data.Length); Position = 0; }
    }

    /// <summary>A structure that travels field by field: ReadComplex and WriteComplex name each field.</summary>
    public abstract class ComplexType : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        public abstract void ReadComplex(Serializer serializer);
        public abstract void WriteComplex(Serializer serializer);
        protected void TriggerPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
