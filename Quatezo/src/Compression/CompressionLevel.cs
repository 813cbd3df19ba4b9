namespace Quatezo.Compression
{
    /// <summary>
    /// Members are declared in increasing order of compression strength.
    /// </summary>
    public enum CompressionLevel
    {
        Low,
        Medium,
        High
    }
}
