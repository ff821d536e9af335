/*
 * Builds the client activity history report. AtualizaAsync fetches the client element's activity
 * history from AtividadeService and replaces Items with a new list. The list has one row per
 * history entry whose EntidadeID matches a client. Row properties are init-only and Status has a
 * private setter, so a row's text is fixed once it is built. For new clients the status wording
 * depends on the configured number of months.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Services;
using Cyreren.Helpers.Extensions;
using ValraRen.Model;

namespace ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade.Visualizacoes
{
    public class HistoricoAtividadeCliente : Relatorio<HistoricoAtividadeClienteItem>
    {
        public async Task AtualizaAsync(Database virtualDatabase, IProgress<double> progresso, CancellationToken token)
        {
            // A fresh list is assigned instead of clearing the old one. Code still holding the
            // previous Items list keeps the old rows, and a failed fetch leaves Items unchanged.
            Items = (await GetHistoricoAtividadeClientes(virtualDatabase, progresso, token)).ToList();
        }
        private async Task<IEnumerable<HistoricoAtividadeClienteItem>> GetHistoricoAtividadeClientes(Database virtualDatabase, IProgress<double> progresso, CancellationToken cancellationToken)
        {
            var atividadeHistorico = await AtividadeService.GetHistoricoElementoAsync(virtualDatabase.PeriodoPermitido, virtualDatabase.PeriodoSelecionado, new ValraRen.Model.Elemento.Cliente(virtualDatabase), ConfiguracoesAtividade.GetFromPreferences(), Services.Preferencias.GetPreferencias().DesconsiderarDevolucoes, progresso, cancellationToken);
            var configuracoes = ConfiguracoesAtividade.GetFromPreferences();

            // The query is deferred: the join runs only when ToList in AtualizaAsync enumerates
            // it. Clients with no history entries produce no rows.
            var historico = from cliente in virtualDatabase.ClientesForaPeriodo
                            join h in atividadeHistorico on cliente.ID equals h.EntidadeID
                            select new HistoricoAtividadeClienteItem(h.Data, cliente.Nome, cliente.ID, h.TipoAtividade, configuracoes);

            return historico;
        }
    }

    public class HistoricoAtividadeClienteItem : ItemRelatorio
    {
        public DateOnly Data { get; init; }

        [PesquisavelNaView]
        public string Cliente { get; init; }
        public int ClienteID { get; init; }
        public eTipoAtividade Tipo { get; init; }
        [PesquisavelNaView]
        public string DescricaoTipo => Tipo.GetDescription();
        public string Status { get; private set; }

        /// <summary>
        /// configuracoesAtividade is read only to build the status text for new clients and is not
        /// stored.
        /// </summary>
        public HistoricoAtividadeClienteItem(DateOnly data, string clienteNome, int clienteID, eTipoAtividade tipo, ConfiguracoesAtividade configuracoesAtividade)
        {
            Data = data;
            Cliente = clienteNome;
            ClienteID = clienteID;
            Tipo = tipo;
            Status = GetStatus(tipo, configuracoesAtividade);
            Visivel = true;

        }
        /// <summary>
        /// Static, so the status depends only on the type and the settings passed in. Types not
        /// listed get an empty string.
        /// </summary>
        private static string GetStatus(eTipoAtividade tipoAtividade, ConfiguracoesAtividade configuracoesAtividade)
        {
            switch (tipoAtividade)
            {
                case eTipoAtividade.Ativo:
                    return $"Realizou mais uma compra e se tornou ativo";
                case eTipoAtividade.Novo:
                    int mesesConsiderado = configuracoesAtividade.MesesConsideradoNovo;
                    // The singular form is used only for exactly 1. A value of 1 gives "há menos
                    // de 1 mês", 3 gives "há menos de 3 meses", and 0 gives "0 meses".
                    string mesesConsideradoStr = configuracoesAtividade.MesesConsideradoNovo == 1 ? "mês" : "meses";
                    return $"Fez sua primeira compra há menos de {mesesConsiderado} {mesesConsideradoStr}";
                case eTipoAtividade.Recuperado:
                    return $"Fez uma compra após um longo período sem comprar";
                case eTipoAtividade.QuaseInativo:
                    return $"Já não compra há algum tempo";
                case eTipoAtividade.Inativo:
                    return $"Parou de comprar";
                default:
                    return "";
            }
        }
    }
}
