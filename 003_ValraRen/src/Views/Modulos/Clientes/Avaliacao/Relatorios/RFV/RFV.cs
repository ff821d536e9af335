/*
 * A WPF user control that shows client evaluation scores in a grid. Atualiza asks
 * AvaliacaoRFVService for the scores, turns them into rows sorted by entity, wraps the list in a
 * collection view and rebuilds the column headers with a client count. Busca filters that view by
 * client name and refreshes the count, so it has no effect until Atualiza has built the view.
 * Selecting rows raises ClientesSelecionados with the selected clients. Copying depends on the
 * sharing flag from the options, and the Excel export maps each column's binding path to a value.
 */
using Dapper;
using Serilog;
using Microsoft.Win32;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios.RFV
{
    /// <summary>
    /// Interação lógica para RFV.xaml
    /// </summary>
    public partial class RFV : UserControl, INotifyPropertyChanged, IRelatorioAvaliacao
    {
        public event EventHandler<ClientesSelecionadosEventArgs> ClientesSelecionados;

        /// <summary>
        /// Set once from the options; when false, CopiarDataGrid returns without copying.
        /// </summary>
        private readonly bool _permiteCompartilhar;
        public List<ItemListaRFV> Lista { get; set; } = new List<ItemListaRFV>();
        public ICollectionView ListaView { get; private set; }
        public bool Carregando { get; private set; }
        public VirtualDatabase.DataModel.Database VirtualDatabase { get; init; }
        public bool DataGridVisivel { get; private set; }

        public ColunaTotal EntidadeHeader { get; private set; }
        public ColunaTotal AvaliacaoGeralHeader { get; private set; }
        public ColunaTotal AtividadeHeader { get; private set; }
        public ColunaTotal FrequenciaHeader { get; private set; }
        public ColunaTotal TicketMedioHeader { get; private set; }

        public RFV(RelatorioAvaliacaoParams options)
        {
            VirtualDatabase = options.VirtualDatabase;
            _permiteCompartilhar = options.PermiteCompartilhar;

            InitializeComponent();
        }

        public async Task Atualiza()
        {
            // With no value in the virtual database nothing loads, and Lista, ListaView and the
            // headers keep their previous contents.
            if (!VirtualDatabase.PossuiValor)
                return;

            Carregando = true;

            try
            {
                // Activity settings are read from the user's preferences on every refresh.
                var avaliacoes = await AvaliacaoRFVService.GetClientesAvaliacao(VirtualDatabase, ConfiguracoesAtividade.GetFromPreferences());

                Lista = avaliacoes.Select(avaliacao => new ItemListaRFV
                {
                    Entidade = avaliacao.cliente,
                    NotaGeral = avaliacao.avaliacao.NotaGeral,
                    DescricaoGeral = avaliacao.avaliacao.DescricaoGeral,
                    NotaAtividade = avaliacao.avaliacao.NotaAtividade,
                    DescricaoAtividade = avaliacao.avaliacao.DescricaoAtividade,
                    NotaFrequencia = avaliacao.avaliacao.NotaFrequencia,
                    DescricaoFrequencia = avaliacao.avaliacao.DescricaoFrequencia,
                    NotaTicketMedio = avaliacao.avaliacao.NotaTicketMedio,
                    DescricaoTicketMedio = avaliacao.avaliacao.DescricaoTicketMedio
                })
                .OrderBy(x => x.Entidade)
                .ToList();

                // Headers count the full list, so 1 row gives "1 cliente" and 3 rows give "3
                // clientes".
                FormataColunas(Lista.Count);
                // A new default view replaces the old one, so a filter set earlier by Busca does
                // not carry over to the refreshed list.
                ListaView = CollectionViewSource.GetDefaultView(Lista);
            }
            catch
            {
                throw;
            }
            finally
            {
                // Runs on failure as well, so the loading flag is cleared and the grid is shown
                // even when the service throws.
                Carregando = false;
                DataGridVisivel = true;
            }
        }
        public void CopiarDataGrid()
        {
            if (!_permiteCompartilhar)
                return;

            dataGrid.Copiar();
        }
        public async Task SaveExcel(string caminho)
        {
            // Fails early if the named grid element is missing, because the export reads the
            // grid's columns.
            ArgumentNullException.ThrowIfNull(dataGrid, nameof(dataGrid));

            // The data table is disposed only after the file save has been awaited.
            using (var dataTable = dataGrid.ToDataTable(Lista, GetConteudoParaExcel))
                await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }

        private object GetConteudoParaExcel(ItemListaRFV item, string path)
        {
            // The path is lowercased, so binding paths match whatever their casing. Score columns
            // are exported as int, and any path not listed yields null.
            return path.ToLower() switch
            {
                "entidade.nome" => item.Entidade.Nome,
                "somanotas" => (int)item.NotaGeral,
                "notaatividade" => (int)item.NotaAtividade,
                "notafrequencia" => (int)item.NotaFrequencia,
                "notaticketmedio" => (int)item.NotaTicketMedio,
                _ => null
            };
        }

        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Each selected row's entity is cast to Cliente for the event arguments.
            var selectedData = dataGrid.SelectedItems.Cast<ItemListaRFV>()
                .Select(item => (Cliente)item.Entidade)
                .ToArray();

            // Raised only when a handler is attached and at least one row is selected, so clearing
            // the selection raises nothing.
            if (ClientesSelecionados != null && selectedData.Any())
                ClientesSelecionados(this, new ClientesSelecionadosEventArgs(selectedData));
        }

        private void FormataColunas(int quantidadeClientes)
        {
            EntidadeHeader = new ColunaTotal("Cliente", $"{quantidadeClientes.FormatAsNumeric()} {(quantidadeClientes == 1 ? "cliente" : "clientes")}");
            AvaliacaoGeralHeader = new ColunaTotal("Avaliação Geral", string.Empty, eEstiloTotalColuna.Texto, eCorDestaque.KPI);
            AtividadeHeader = new ColunaTotal("Atividade", string.Empty, eEstiloTotalColuna.Texto, eCorDestaque.KPI);
            FrequenciaHeader = new ColunaTotal("Frequencia", string.Empty, eEstiloTotalColuna.Texto, eCorDestaque.KPI);
            TicketMedioHeader = new ColunaTotal("Ticket Médio", string.Empty, eEstiloTotalColuna.Texto, eCorDestaque.KPI);
        }

        public void Busca(string valor)
        {
            if (ListaView == null) return;

            var busca = new BuscaHelper(valor);

            // Items that are not ItemListaRFV stay visible; rows are kept or hidden by
            // BuscaHelper's match on the entity name.
            ListaView.Filter = item => item is ItemListaRFV itemLista
                ? busca.EhVisivel(itemLista.Entidade.Nome)
                : true;

            // Counting the filtered view gives the number of visible rows, so the header shows,
            // for example, "2 clientes" after a search.
            int quantidadeClientes = ListaView.Cast<object>().Count();

            FormataColunas(quantidadeClientes);
        }

        #region # UserControl #
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Logged each time the control's Loaded event fires.
            Log.Information("[Avaliação RFV]: Iniciada");
        }
        #endregion
    }
}
