/*
 * Carries the license file path chosen in LicencaView to subscribers of its LicencaAtualizada
 * event.
 */
using System;

namespace ValraRen.Views.Configuracoes.Paginas
{
    public class SubstituirLicencaEventArgs : EventArgs
    {
        public string CaminhoArquivoLicenca { get; }
        
        public SubstituirLicencaEventArgs(string caminhoArquivoLicenca)
        {
            CaminhoArquivoLicenca = caminhoArquivoLicenca;
        }
    }
}
