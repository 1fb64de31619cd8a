/*
 * An Exception subclass that adds no state, passing a message and optional inner exception to the
 * base constructors.
 */
using System;

namespace Sydador.DLC.Base.Engine
{
    [Serializable]
    public class DLCException : Exception
    {
        public DLCException(string msg)
            : base(msg)
        {
        }

        public DLCException(string msg, Exception innerException)
            : base(msg, innerException)
        {
        }     
    }
}
