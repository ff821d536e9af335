using System;
using System.Collections.Generic;
using Cyreren.Integrador.Model;

namespace Cyreren.Integrador.Exceptions
{
    /// <summary>
    /// The source has invalid rows; Erros holds every one of them, and nothing was written.
    /// </summary>
    public class ValidacaoArquivoImportacaoException : Exception
    {
        public List<ErroImportacao> Erros { get; }

        public ValidacaoArquivoImportacaoException(List<ErroImportacao> erros)
            : base($"O arquivo possui {erros.Count} erro(s) de validação")
        {
            Erros = erros;
        }
    }
}
