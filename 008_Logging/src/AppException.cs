using System;

namespace Logging
{
    /// <summary>
    /// Error raised by this library's own parsers, such as XmlStreamParser on malformed input.
    /// </summary>
    public class AppException : Exception
    {
        public AppException(string message) : base(message)
        {
        }
    }
}
