/*
 * Declares an internal, serializable exception type that adds no state of its own and only
 * forwards a message and an optional inner exception to Exception.
 */
using System;

namespace Cyreren.Core.Licenciamento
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
        /// Deserialization constructor; passing info and context to the base restores the message
        /// and inner exception.
        /// </summary>
        protected ChaveNaoEncontradaException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
        {
        }
    }
}
