using System;

namespace BRIRENEX.Common
{
    /// <summary>
    /// Base64 text of a byte array.
    /// </summary>
    public class Base64Encoder
    {
        private readonly byte[] _input;

        public Base64Encoder(byte[] input)
        {
            _input = input;
        }

        public char[] GetEncoded()
        {
            return Convert.ToBase64String(_input).ToCharArray();
        }
    }

    /// <summary>
    /// The bytes of Base64 text.
    /// </summary>
    public class Base64Decoder
    {
        private readonly char[] _input;

        public Base64Decoder(char[] input)
        {
            _input = input;
        }

        public byte[] GetDecoded()
        {
            return Convert.FromBase64CharArray(_input, 0, _input.Length);
        }
    }
}

namespace BRIRENEX.Cloud
{
    /// <summary>
    /// Creates an instance from constructor arguments (see CloudActivator).
    /// </summary>
    public delegate T ObjectActivator<T>(params object[] args);
}
