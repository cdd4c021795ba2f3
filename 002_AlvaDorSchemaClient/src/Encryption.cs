using System;
using System.Net;
using System.Text;

namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// Encodes keys so that they do not travel or sit in plain text. An encoded key is the name of
    /// its EncryptionType, a colon, and the hex codes of its UTF-8 bytes, e.g. "ASCII:616263" for
    /// "abc". A string that was not made here decodes to itself, as Unknown.
    /// </summary>
    public static class Encryption
    {
        public static string EncryptKey(string key, EncryptionType type)
        {
            if (key == null || type == EncryptionType.Unknown)
                return key;
            StringBuilder sb = new StringBuilder(type.ToString()).Append(':');
            foreach (byte b in Encoding.UTF8.GetBytes(key))
                sb.Append(b.ToString("X2"));
            return sb.ToString();
        }

        public static string DecryptKey(string key, out EncryptionType type)
        {
            type = EncryptionType.Unknown;
            string prefix = EncryptionType.ASCII + ":";
            if (key == null || !key.StartsWith(prefix) || (key.Length - prefix.Length) % 2 != 0)
                return key;
            byte[] bytes = new byte[(key.Length - prefix.Length) / 2];
            for (int i = 0; i < bytes.Length; i++)
            {
                if (!byte.TryParse(key.Substring(prefix.Length + 2 * i, 2), System.Globalization.NumberStyles.HexNumber, null, out bytes[i]))
                    return key;
            }
            type = EncryptionType.ASCII;
            return Encoding.UTF8.GetString(bytes);
        }

        public static NetworkCredential EncryptCredentials(NetworkCredential creds)
        {
            return new NetworkCredential(EncryptKey(creds.UserName, EncryptionType.ASCII), EncryptKey(creds.Password, EncryptionType.ASCII), EncryptKey(creds.Domain, EncryptionType.ASCII));
        }

        public static NetworkCredential DecryptCredentials(NetworkCredential creds)
        {
            EncryptionType type;
            return new NetworkCredential(DecryptKey(creds.UserName, out type), DecryptKey(creds.Password, out type), DecryptKey(creds.Domain, out type));
        }
    }
}
