/*
 * Mutable record for one client note, whose author is kept only as the numeric UsuarioClienteID.
 */
using System;

namespace ValraRen.Services.ObservacaoCliente
{
    public record ObservacaoCliente
    {
        public int ID { get; set; }
        public int UsuarioClienteID { get; set; }
        public string Observacao { get; set; }
        public bool Privado { get; set; }
        public DateTime Data { get; set; }
        public string CNPJ { get; set; }

        /// <summary>
        /// Text fields start empty, not null, until assigned.
        /// </summary>
        public ObservacaoCliente()
        {
            Observacao = string.Empty;
            CNPJ = string.Empty;
        }
    }
}
