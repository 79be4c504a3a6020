/*
 * Exception raised by the Scriptable getters when a parameter is missing or holds the wrong type.
 */
namespace Utils
{
    using System;

    public class CmdLineParameterException : Exception
    {
        public CmdLineParameterException() {
        }

        public CmdLineParameterException(string message) : base(message) {
        }

        public CmdLineParameterException(string message, Exception inner) : base(message, inner) {
        }
    }
}
