/*
 * Internal serializable exception type with no members of its own; each constructor passes its
 * arguments unchanged to the matching Exception base constructor.
 */
using System;
using System.Runtime.Serialization;

namespace Cyreren.Services.Licenciamento
{
    [Serializable]
    internal class ChaveNaoEncontradaException : Exception
    {
        public ChaveNaoEncontradaException()
        {
        }

        public ChaveNaoEncontradaException(string message) : base(message)
        {
        }

        public ChaveNaoEncontradaException(string message, Exception innerException) : base(message, innerException)
        {
        }

        /// <summary>
        /// Serialization constructor that restores the state the base Exception stored.
        /// </summary>
        protected ChaveNaoEncontradaException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
