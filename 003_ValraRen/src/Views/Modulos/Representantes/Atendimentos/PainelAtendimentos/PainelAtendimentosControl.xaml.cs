/*
 * Shows a side panel of summary figures for one or more selected representative-service records,
 * and turns those figures into clickable rows that open report tabs. Assigning Parametros triggers
 * Atualiza, which recomputes the title, the list of TabelaItem rows and the overview button text,
 * and raises PropertyChanged for each so bindings refresh. Each row's click action builds a
 * PaginaView and hands it to whoever listens on AdicionarAba, so the panel never opens tabs
 * itself. The close and overview buttons likewise only raise events (BotaoFecharClicado,
 * VisaoRepresentanteClicado) for the host to act on.
 */
using System;
using System.Collections.Generic;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using ValraRen.Controls.TabelaInformacoesSidebar;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Vendas.Pedidos;
using ValraRen.Views.Pagina;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using Serilog;

namespace ValraRen.Views.Modulos.Representantes.Atendimentos.PainelAtendimentos
{
    /// <summary>
    /// Lógica interna para PainelAtendimentosControl.xaml
    /// </summary>
    public partial class PainelAtendimentosControl : ValraRen.Model.Painel, INotifyPropertyChanged
    {
        /// <summary>
        /// Obtained once in the constructor from Preferencias.GetPreferencias.
        /// </summary>
        private readonly IPreferencias _preferencias;
        /// <summary>
        /// Registering a property-changed callback means every new Parametros value rebuilds the
        /// panel through OnOptionsChanged.
        /// </summary>
        public static readonly DependencyProperty ParametrosProperty = DependencyProperty.Register(name: "Parametros", propertyType: typeof(PainelAtendimentosControlParams), ownerType: typeof(PainelAtendimentosControl), typeMetadata: new FrameworkPropertyMetadata(propertyChangedCallback: OnOptionsChanged));

        public PainelAtendimentosControlParams Parametros
        {
            get => (PainelAtendimentosControlParams)base.GetValue(dp: ParametrosProperty);
            set => base.SetValue(dp: ParametrosProperty, value: value);
        }

        /// <summary>
        /// WPF calls this only when the stored value changes, and for a class that means a
        /// different reference, so editing the list inside the current params object does not
        /// refresh the panel; a new PainelAtendimentosControlParams must be assigned.
        /// </summary>
        private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            if (dependencyObject is not PainelAtendimentosControl painel)
                return;

            painel.Atualiza();
        }

        private string _Titulo = string.Empty;
        /// <summary>
        /// The setter is private and only notifies when the text really changes, so repeated
        /// Atualiza calls with the same selection do not cause redundant binding updates.
        /// </summary>
        public string Titulo
        {
            get => _Titulo;
            private set
            {
                if (string.Equals(_Titulo, value))
                    return;
                _Titulo = value;
                this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Titulo)));
            }
        }

        /// <summary>
        /// Atualiza always produces a new list, so the reference check here normally passes and
        /// both notifications fire on each refresh.
        /// </summary>
        private List<TabelaItem> _Valores = new List<TabelaItem>();
        public List<TabelaItem> Valores
        {
            get => _Valores;
            private set
            {
                if (Equals(_Valores, value))
                    return;
                _Valores = value;
                // SemSelecao is derived from Valores, so it is notified together with it.
                this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(SemSelecao)));
                this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Valores)));
            }
        }
        /// <summary>
        /// True when GetValores returned no rows, which happens when the selection is empty.
        /// </summary>
        public bool SemSelecao => Valores.Count == 0;

        private bool _iniciado;

        private string _BotaoVisaoGeralTexto = string.Empty;
        public string BotaoVisaoGeralTexto
        {
            get => _BotaoVisaoGeralTexto;
            private set
            {
                if (string.Equals(_BotaoVisaoGeralTexto, value))
                    return;
                _BotaoVisaoGeralTexto = value;
                this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(BotaoVisaoGeralTexto)));
            }
        }

        public PainelAtendimentosControl()
        {
            InitializeComponent();
            _preferencias = Preferencias.GetPreferencias();
        }

        /// <summary>
        /// Only marks the control as started and logs it; any exception is logged and recorded in
        /// telemetry instead of escaping the Loaded event.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                _iniciado = true;
                Log.Information("[Painel de informações de atendimento]: Iniciado");
            }
            catch (Exception ex)
            {
                Log.Error(exception: ex, messageTemplate: "[Painel de informações de atendimento]: Erro");
                TelemetriaStorage.RegistrarErro("Erro ao abrir painel de preferências de atendimento");
            }
        }

        /// <summary>
        /// With no Parametros it returns early and keeps whatever title and rows were shown before.
        /// </summary>
        private void Atualiza()
        {
            if (this.Parametros == null)
                return;

            this.Titulo = GetTitulo();
            this.Valores = GetValores();
            // Singular text only for exactly one selection; zero and several both use the plural.
            this.BotaoVisaoGeralTexto = this.Parametros.AtendimentosSelecionados.Count == 1 ? "Visão geral do representante" : "Visão geral dos representantes";

            // Picks the title by count: 0 gives an empty string, 1 gives that record's
            // Representante, and 3 gives "3 representantes".
            string GetTitulo()
            {
                int count = this.Parametros.AtendimentosSelecionados.Count;

                return count switch
                {
                    0 => $"",
                    1 => this.Parametros.AtendimentosSelecionados.First().Representante,
                    _ => $"{count} representantes",
                };
            }

            List<TabelaItem> GetValores()
            {
                // Guards again because this local function reads the selection directly; an empty
                // result makes SemSelecao true.
                if (this.Parametros == null || this.Parametros.AtendimentosSelecionados == null || this.Parametros.AtendimentosSelecionados.Count == 0)
                    return new List<TabelaItem>();

                SolidColorBrush corPositiva = (SolidColorBrush)Application.Current.Resources["DinheiroPositivo"];
                SolidColorBrush corNegativa = (SolidColorBrush)Application.Current.Resources["DinheiroNegativo"];

                decimal valorTotal = this.Parametros.AtendimentosSelecionados.Sum(x => x.ValorTotal);
                int pedidos = this.Parametros.AtendimentosSelecionados.Sum(x => x.Pedidos);

                // Suffix appended to the tooltip words, so one selection reads "o representante"
                // and two read "os representantes".
                string plural = this.Parametros.AtendimentosSelecionados.Count > 1 ? "s" : "";
                int[] representantesIDs = this.Parametros.AtendimentosSelecionados.Select(x => x.RepresentanteID).ToArray();
                // Turns the selected representative IDs into representative filters, named from
                // the database's Representantes table.
                var filtroRepresentantes = this.Parametros.VirtualDatabase.Representantes.Where(x => representantesIDs.Contains(x.ID)).Select(x => new Filtro(Cyreren.Services.Model.eTipo.Representante, x.ID, x.Nome)).ToList();
                // Keeps every database filter except representative ones and adds the selection's
                // representative filters, so the opened reports are limited to the selected
                // representatives while other active filters carry over; Union drops duplicates
                // using Filtro's equality.
                List<Filtro> filtros = this.Parametros.VirtualDatabase.Filtros.Where(x => x.Tipo != Cyreren.Services.Model.eTipo.Representante).Union(filtroRepresentantes).ToList();

                // Ordem values skip 3 and 5 to 9 so the rows added below can slot between these;
                // with a single selection and a nonzero total the full set runs 1 to 9.
                List<TabelaItem> itens = new()
                {
                    new TabelaItem()
                    {
                        Titulo = "Clientes atendidos",
                        ValorFormatado = this.Parametros.AtendimentosSelecionados.SelectMany(x => x.ClientesAtendidosIDs).Distinct().Count().ToString("N0"),
                        Ordem = 1,
                        DescricaoTooltip = $"Quantidade de clientes que realizaram ao menos uma compra com o{plural} representante{plural} no periodo",
                        AcaoClick = () =>
                        {
                            // Each click action captures filtros and the current period, so the
                            // tab opens with the panel's filters as they were at refresh time.
                            ConfiguracoesRelatorioVendas configuracoes = new(eTipoSelecao.Cliente);
                            PaginaView pagina = new(eModulo.RelatorioVendas, configuracoes, filtros, this.Parametros.VirtualDatabase.PeriodoSelecionado);
                            this.AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
                        }
                    },
                    new TabelaItem()
                    {
                        Titulo = "Clientes abertos",
                        ValorFormatado = this.Parametros.AtendimentosSelecionados.Sum(x => x.ClientesAbertos).ToString("N0"),
                        Ordem = 2,
                        DescricaoTooltip = "Quantidade de clientes em que a primeira compra foi realizada com esse" + plural + " representante" + plural,
                        AcaoClick = () =>
                        {
                            PaginaView pagina = new(eModulo.Aquisicao, null, filtros, this.Parametros.VirtualDatabase.PeriodoSelecionado);
                            this.AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
                        }
                    },
                    new TabelaItem()
                    {
                        Titulo = "Pedidos",
                        ValorFormatado = pedidos.ToString("N0"),
                        Ordem = 4,
                        Separador = true,
                        DescricaoTooltip = "Quantidade total de pedidos realizados pelo" + plural + " representante" + plural,
                        AcaoClick = () =>
                        {
                            ConfiguracoesRelatorioVendas configuracoes = new(eTipoSelecao.Pedido);
                            PaginaView pagina = new(eModulo.RelatorioVendas, configuracoes, filtros, this.Parametros.VirtualDatabase.PeriodoSelecionado);
                            this.AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
                        }
                    }
                };

                // Value rows appear only for a nonzero total; since zero is excluded, the brush is
                // positive for any total above zero and negative below.
                if (valorTotal != 0)
                {
                    itens.AddRange(new[]
                    {
                        new TabelaItem()
                        {
                            Titulo = "Valor total",
                            ValorFormatado = valorTotal.ToString("C"),
                            CorValor = (valorTotal >= 0 ? corPositiva : corNegativa),
                            Ordem = 3,
                            Separador = true,
                            DescricaoTooltip = "Valor total em vendas realizadas no período"
                        },
                        new TabelaItem()
                        {
                            Titulo = "Ticket médio",
                            ValorFormatado = (valorTotal / pedidos).ToString("C"),
                            CorValor = (valorTotal >= 0 ? corPositiva : corNegativa),
                            Ordem = 5,
                            DescricaoTooltip = $"Valor médio de cada pedido realizado pelo{plural} representante{plural} no periodo"
                        }
                    });
                }

                // Time-window and recency rows only make sense for one representative, so they are
                // added only when exactly one record is selected.
                if (this.Parametros.AtendimentosSelecionados.Count == 1)
                {
                    ItemLista atendimento = this.Parametros.AtendimentosSelecionados.First();

                    Periodo periodo = this.Parametros.VirtualDatabase.PeriodoSelecionado;
                    // Both windows end on the selected period's final date and reach back 7 and 30
                    // days from it.
                    Periodo ultimaSemana = new(periodo.Final.AddDays(-7), periodo.Final);
                    Periodo ultimoMes = new(periodo.Final.AddDays(-30), periodo.Final);

                    itens.AddRange(new List<TabelaItem>
                    {
                        new TabelaItem()
                        {
                            Titulo = "Clientes nos últimos 7 dias",
                            ValorFormatado = atendimento.ClientesNaUltimaSemana.ToString("N0"),
                            Ordem = 7,
                            Separador = true,
                            DescricaoTooltip = $"Quantidade de clientes atendidos de {ultimaSemana}",
                            AcaoClick = () =>
                            {
                                ConfiguracoesRelatorioVendas configuracoes = new(eTipoSelecao.Cliente);
                                PaginaView pagina = new(eModulo.RelatorioVendas, configuracoes, filtros, ultimaSemana);
                                this.AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
                            }
                        },
                        new TabelaItem()
                        {
                            Titulo = "Clientes nos últimos 30 dias",
                            ValorFormatado = atendimento.ClientesNoUltimoMes.ToString("N0"),
                            Ordem = 8,
                            DescricaoTooltip = $"Quantidade de clientes atendidos de {ultimoMes}",
                            AcaoClick = () =>
                            {
                                ConfiguracoesRelatorioVendas configuracoes = new(eTipoSelecao.Cliente);
                                PaginaView pagina = new(eModulo.RelatorioVendas, configuracoes, filtros, ultimoMes);
                                this.AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
                            }
                        },
                        new TabelaItem()
                        {
                            Titulo = "Último atendimento",
                            ValorFormatado = atendimento.DataUltimoAtendimento.ToString("dd/MM/yyyy"),
                            Ordem = 9,
                            DescricaoTooltip = "Há quanto tempo ocorreu a última venda do representante",
                            AcaoClick = () =>
                            {
                                // Opens the Pedidos module on the representative's most recent
                                // sale by Emissao date, with the 30-day window as the page period.
                                ConfiguracoesPedidosView configuracoesPedido = new(this.Parametros.VirtualDatabase.Vendas.Where(x => x.RepresentanteID == atendimento.RepresentanteID).OrderByDescending(x => x.Emissao).Select(x => x.ID).FirstOrDefault());

                                PaginaView pagina = new(eModulo.Pedidos, configuracoesPedido, filtros, ultimoMes);
                                this.AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
                            }
                        },
                        new TabelaItem()
                        {
                            Titulo = "Produtos por atendimento",
                            ValorFormatado = this.Parametros.AtendimentosSelecionados.Average(x => x.ProdutosPorAtendimento).ToString("N1"),
                            Ordem = 6,
                            DescricaoTooltip = "Também conhecida como \"Mix de Produtos\", é a quantidade média de produtos diferentes em cada pedido"
                        }
                    });
                }

                return itens;
            }
        }

        /// <summary>
        /// Raised from the close control's mouse-down, passing that control's sender and mouse
        /// event arguments through unchanged.
        /// </summary>
        public override event EventHandler? BotaoFecharClicado;

        private void btnFechar_MouseDown(object sender, MouseButtonEventArgs e)
        {
            this.BotaoFecharClicado?.Invoke(sender, e);
        }

        /// <summary>
        /// Hides the base class event; because the class lists INotifyPropertyChanged itself, the
        /// interface maps to this event, so bindings receive the notifications raised by the
        /// setters above.
        /// </summary>
        new public event PropertyChangedEventHandler? PropertyChanged;

        public event EventHandler<VisaoRepresentanteClicadoEventArgs>? VisaoRepresentanteClicado;

        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;

        /// <summary>
        /// Sends the IDs of every selected representative to the host; without parameters or a
        /// selection list nothing is raised.
        /// </summary>
        private void VisaoRepresentantes_Click(object sender, RoutedEventArgs e)
        {
            if (this.Parametros == null || this.Parametros.AtendimentosSelecionados == null)
                return;
            int[] representantesIDs = this.Parametros.AtendimentosSelecionados.Select(x => x.RepresentanteID).ToArray();
            this.VisaoRepresentanteClicado?.Invoke(this, new VisaoRepresentanteClicadoEventArgs(representantesIDs));
        }
    }

    /// <summary>
    /// Both members are required and init-only, so a refresh means building a new instance and
    /// assigning it to Parametros.
    /// </summary>
    public class PainelAtendimentosControlParams
    {
        /// <summary>
        /// The records whose figures are summed or shown; the count decides the title, plural forms
        /// and which rows appear.
        /// </summary>
        public required List<ItemLista> AtendimentosSelecionados { get; init; }
        /// <summary>
        /// Supplies the representatives, existing filters, selected period and sales used to build
        /// the rows and their click actions.
        /// </summary>
        public required Database VirtualDatabase { get; init; }
    }

    /// <summary>
    /// Carries the representative IDs from the overview button to the VisaoRepresentanteClicado
    /// listeners.
    /// </summary>
    public class VisaoRepresentanteClicadoEventArgs : EventArgs
    {
        public int[] RepresentantesIDs { get; set; }

        public VisaoRepresentanteClicadoEventArgs(int[] representantesIDs)
        {
            this.RepresentantesIDs = representantesIDs;
        }
    }
}
