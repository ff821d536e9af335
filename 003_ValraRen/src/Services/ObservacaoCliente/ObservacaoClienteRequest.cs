/*
 * Carries a note's text, privacy flag, date and CNPJ, with no ID or author.
 */
using System;

namespace ValraRen.Services.ObservacaoCliente
{
    public record ObservacaoClienteRequest
    {
        public string Observacao { get; set; }
        public bool Privado { get; set; }
        public DateTime Data { get; set; }
        public string CNPJ { get; set; }

        /// <summary>
        /// Both strings default to empty.
        /// </summary>
        public ObservacaoClienteRequest()
        {
            Observacao = string.Empty;
            CNPJ = string.Empty;
        }
    }
}
