/*
 * Describes the import destination column for the last four digits of a client CNPJ, read from a
 * parsed row's CNPJFinal, which FonteDados fills directly or by splitting a full CNPJ.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaCNPJParte2 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.CNPJParte2;

        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Cliente;

        public string Nome => "CNPJ (Fim)";

        public string Descricao => "4 dígitos após a barra do CNPJ do cliente";

        public string Exemplo => $"\"0001\"";

        public eTipoColuna? TipoColunaBanco => eTipoColuna.TextoCNPJ4;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.CNPJFinal;
        }
    }
}
