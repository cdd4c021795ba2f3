namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// How a key (a connection string, SQL or a credential part) was encoded by Encryption.
    /// </summary>
    public enum EncryptionType
    {
        Unknown,
        ASCII
    }
}
