/*
 * Builds the city activity history report. AtualizaAsync asks AtividadeService for the activity
 * history of the city element over the allowed and selected periods, using the activity settings
 * and the returns preference. It then matches each history entry to its city and that city's state
 * by ID, and replaces the report items with the resulting rows. Each row keeps the date, names,
 * city ID and activity type, and gets a fixed status text from the type when it is built.
 */
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Services;

namespace ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade.Visualizacoes
{
    public class HistoricoAtividadeCidade : Relatorio<HistoricoAtividadeCidadeItem>
    {
        public async Task AtualizaAsync(Database virtualDatabase, IProgress<double> progresso, CancellationToken token)
        {
            // Items are cleared only after the history has loaded, so a cancelled or failed fetch
            // leaves the previous items in place.
            var historico = await GetHistoricoAtividadeCidades(virtualDatabase, progresso, token);
            Items.Clear();
            Items.AddRange(historico);
        }

        private async Task<IEnumerable<HistoricoAtividadeCidadeItem>> GetHistoricoAtividadeCidades(Database virtualDatabase, IProgress<double> progresso, CancellationToken cancellationToken)
        {
            var atividadeHistorico = await AtividadeService.GetHistoricoElementoAsync(virtualDatabase.PeriodoPermitido, virtualDatabase.PeriodoSelecionado, new ValraRen.Model.Elemento.Cidade(virtualDatabase), ConfiguracoesAtividade.GetFromPreferences(), Services.Preferencias.GetPreferencias().DesconsiderarDevolucoes, progresso, cancellationToken);
            var configuracoesAtividade = ConfiguracoesAtividade.GetFromPreferences();

            // This is an inner join, so a city whose EstadoID matches no state is dropped from the
            // report.
            var historico = from cidade in virtualDatabase.CidadesForaPeriodo
                                                        join estado in virtualDatabase.EstadosForaPeriodo on cidade.EstadoID equals estado.ID
                                                        select new { cidade, estado };

            // Each history entry whose EntidadeID matches a city ID becomes one row, so a city
            // with three entries yields three rows. Entries for IDs missing from
            // CidadesForaPeriodo produce no row.
            return historico.Join(atividadeHistorico,
                                 a => a.cidade.ID,
                                 historico => historico.EntidadeID,
                                 (a, historico) => new HistoricoAtividadeCidadeItem(
                                 historico.Data,
                                 a.cidade.Nome,
                                 a.estado.Nome,
                                 a.cidade.ID,
                                 historico.TipoAtividade));
        }


    }
    /// <summary>
    /// One row per activity event of a city. Status is computed once in the constructor, so a later
    /// change to Tipo does not update Status, while DescricaoTipo reads Tipo on every access.
    /// </summary>
    public class HistoricoAtividadeCidadeItem : ItemRelatorio
    {
        public DateOnly Data { get; set; }
        [PesquisavelNaView]
        public string Cidade { get; set; }
        [PesquisavelNaView]
        public string Estado { get; set; }
        public int CidadeID { get; set; }
        public eTipoAtividade Tipo { get; set; }
        public string DescricaoTipo => Tipo.GetDescricaoFeminino();
        public string Status { get; set; }

        public HistoricoAtividadeCidadeItem(DateOnly data, string cidade, string estado, int cidadeID, eTipoAtividade tipo)
        {
            Data = data;
            Cidade = cidade;
            Estado = estado;
            CidadeID = cidadeID;
            Tipo = tipo;
            Visivel = true;
            Status = GetStatus(tipo);
        }

        /// <summary>
        /// Maps each activity type to fixed wording for a city. Any type not listed, including
        /// values outside the enum, gets an empty string.
        /// </summary>
        private string GetStatus(eTipoAtividade tipoAtividade)
        {
            switch (tipoAtividade)
            {
                case eTipoAtividade.Ativo:
                    return $"Ocorreu mais uma venda e se tornou ativa";
                case eTipoAtividade.Novo:
                    return $"Primeira venda nessa cidade";
                case eTipoAtividade.Recuperado:
                    return $"Ocorreu uma venda após um longo período sem vendas";
                case eTipoAtividade.QuaseInativo:
                    return $"Já não há compras há algum tempo";
                case eTipoAtividade.Inativo:
                    return $"Parou de comprar";
                default:
                    return "";
            }
        }
    }
}
