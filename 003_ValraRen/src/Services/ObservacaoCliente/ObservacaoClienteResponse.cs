/*
 * Client note as returned with its ID and nested author, convertible to the flat ObservacaoCliente
 * that keeps only the author's UsuarioId.
 */
using System;

namespace ValraRen.Services.ObservacaoCliente
{
    public record ObservacaoClienteResponse
    {
        public int ID { get; set; }
        public string Observacao { get; set; }
        public bool Privado { get; set; }
        public DateTime Data { get; set; }
        public string CNPJ { get; set; }
        public ObservacaoClienteResponseAutor Autor { get; set; }

        public ObservacaoClienteResponse()
        {
            Observacao = string.Empty;
            CNPJ = string.Empty;
        }

        /// <summary>
        /// Autor starts null, so it must be set before calling, or reading Autor.UsuarioId throws.
        /// </summary>
        public ObservacaoCliente ToObservacaoCliente()
        {
            return new ObservacaoCliente
            {
                ID = ID,
                Observacao = Observacao,
                CNPJ = CNPJ,
                Data = Data,
                Privado = Privado,
                UsuarioClienteID = Autor.UsuarioId
            };
        }
    }
}
