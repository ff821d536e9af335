using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using Cyreren.Services.Model;
using System.Text;

namespace ValraRen.Views.Filtros {

    public partial class FiltroItem {

        public string Observacoes { get; init; } = string.Empty;

        #region [ GET FILTRO CLIENTE ]
        #endregion
        private static string GetObservacoesCliente(string cidade, string estado, string cnpj) {
            var sb = new StringBuilder();

            // tratamento de cidade e estado
            if (!string.IsNullOrWhiteSpace(cidade)) {
                // Separators depend on which parts exist: "Recife - PE. ", "Recife. " or "PE. ";
                // the CNPJ follows on the same line.
                if (!string.IsNullOrWhiteSpace(estado))
                    sb.Append($"{cidade} - {estado}. ");
                else
                    sb.Append($"{cidade}. ");
            } else if (!string.IsNullOrWhiteSpace(estado))
                sb.Append($"{estado}. ");

            // tratamento de cnpj
            if (!string.IsNullOrWhiteSpace(cnpj))
                sb.Append($"CNPJ: {cnpj}");

            return sb.ToString();
        }

        #region [ GET FILTRO PRODUTO ]
        #endregion
        private static string GetObservacoesProduto(string marca, string linha, string grupo, string subgrupo, string campo1, string campo2, string campo3, string campo4, string campo5) {
            var parameters = new List<string>() { marca, linha, grupo, subgrupo, campo1, campo2, campo3, campo4, campo5 };

            // Trim runs before the blank check, so whitespace-only fields are dropped as empty. A
            // null field throws here, since Trim is called on it.
            var parameters2 = parameters.Select(x => x.Trim());
            var parameters3 = parameters2.Where(x => !string.IsNullOrEmpty(x));
            // Only the exact uppercase "ND" is dropped, compared after trimming, so " ND " is
            // removed too while "nd" or "N/D" stay in the note.
            var parameters4 = parameters3.Where(x => x != "ND");

            return string.Join(" • ", parameters4);
        }

        #region [ GET ENTITY ]
        #endregion
        /// <summary>
        /// The factory picks the concrete entity type from the given type; only ID and Nome are set
        /// here.
        /// </summary>
        private static Entidade GetEntidade(eTipo tipo, int id, string nome) {
            var entidade = EntidadeFactory.GetNovaInstanciaDeEntidade(tipo);

            entidade.ID = id;
            entidade.Nome = nome;

            return entidade;
        }
    }
}
