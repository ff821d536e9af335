using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Controls.BlocoValor
{
    /// <summary>
    /// Lógica interna para BlocoValorMini.xaml
    /// </summary>
    public partial class BlocoValorMini : Button, INotifyPropertyChanged
    {
        /// <summary>
        /// CasasDecimaisEvolucao defaults to 1, so EvolucaoFormatada shows one decimal place unless
        /// a binding sets it.
        /// </summary>
        public static readonly DependencyProperty CasasDecimaisEvolucaoProperty = DependencyProperty.Register("CasasDecimaisEvolucao", typeof(int), typeof(BlocoValorMini), new FrameworkPropertyMetadata(1));
        public static readonly DependencyProperty TituloProperty = DependencyProperty.Register("Titulo", typeof(string), typeof(BlocoValorMini), new FrameworkPropertyMetadata(null));
        public static readonly DependencyProperty CorTituloProperty = DependencyProperty.Register("CorTitulo", typeof(Brush), typeof(BlocoValorMini), new FrameworkPropertyMetadata(null));
        public static readonly DependencyProperty ValorProperty = DependencyProperty.Register("Valor", typeof(string), typeof(BlocoValorMini), new FrameworkPropertyMetadata(null));
        /// <summary>
        /// Evolucao is a fraction, not a percentage. EvolucaoFormatada multiplies it by 100, so
        /// 0.125 means twelve and a half percent.
        /// </summary>
        public static readonly DependencyProperty EvolucaoProperty = DependencyProperty.Register("Evolucao", typeof(double), typeof(BlocoValorMini), new FrameworkPropertyMetadata(default(double)));
        public static readonly DependencyProperty ImagemProperty = DependencyProperty.Register("Imagem", typeof(ImageSource), typeof(BlocoValorMini), new FrameworkPropertyMetadata(null));
        public static readonly DependencyProperty TituloLegendaProperty = DependencyProperty.Register("TituloLegenda", typeof(string), typeof(BlocoValorMini), new FrameworkPropertyMetadata(null));
        public static readonly DependencyProperty ValorLegendaProperty = DependencyProperty.Register("ValorLegenda", typeof(string), typeof(BlocoValorMini), new FrameworkPropertyMetadata(null));
        public static readonly DependencyProperty InstrucoesProperty = DependencyProperty.Register("Instrucoes", typeof(string), typeof(BlocoValorMini), new FrameworkPropertyMetadata(null));
        public static readonly DependencyProperty FundoProperty = DependencyProperty.Register("Fundo", typeof(Brush), typeof(BlocoValorMini), new FrameworkPropertyMetadata(null));
        /// <summary>
        /// PossuiLink also drives DeslocamentoClick: 1 when true, 0 otherwise.
        /// </summary>
        public static readonly DependencyProperty PossuiLinkProperty = DependencyProperty.Register(nameof(PossuiLink), typeof(bool), typeof(BlocoValorMini), new FrameworkPropertyMetadata(false));

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// A null, empty or whitespace-only TituloLegenda or Instrucoes hides the separator. Valor
        /// plays no part here, unlike in TooltipVisivel.
        /// </summary>
        public bool SeparadorVisivel => !string.IsNullOrWhiteSpace(TituloLegenda) && !string.IsNullOrWhiteSpace(Instrucoes);
        /// <summary>
        /// Needs the same two texts as SeparadorVisivel and also a non-blank Valor, so a tile
        /// without a figure never shows the tooltip.
        /// </summary>
        public bool TooltipVisivel => !string.IsNullOrWhiteSpace(TituloLegenda) && !string.IsNullOrWhiteSpace(Instrucoes) && !string.IsNullOrWhiteSpace(Valor);

        /// <summary>
        /// Gets or sets um inteiro que representa o número de casas decimais para exibição da evolução
        /// </summary>
        public int CasasDecimaisEvolucao
        {
            get { return (int)GetValue(CasasDecimaisEvolucaoProperty); }
            set { SetValue(CasasDecimaisEvolucaoProperty, value); }
        }

        /// <summary>
        /// Gets or sets um string que representa o título do bloco valor
        /// </summary>
        public string Titulo
        {
            get { return (string)GetValue(TituloProperty); }
            set { SetValue(TituloProperty, value); }
        }

        /// <summary>
        /// Gets or sets um Brush que representa a cor do título do bloco valor
        /// </summary>
        public Brush CorTitulo
        {
            get { return (Brush)GetValue(CorTituloProperty); }
            set { SetValue(CorTituloProperty, value); }
        }

        /// <summary>
        /// Gets or sets uma string que representa o Valor principal, autoexplicativo do bloco
        /// </summary>
        public string Valor
        {
            get { return (string)GetValue(ValorProperty); }
            set { SetValue(ValorProperty, value); }
        }

        /// <summary>
        /// Gets or sets um double que representa a evolução da propriedade Valor do bloco
        /// </summary>
        public double Evolucao
        {
            get => (double)GetValue(EvolucaoProperty);
            set => SetValue(EvolucaoProperty, value);
        }

        /// <summary>
        /// The "P" format uses the current culture and scales by 100. With Evolucao 0.125 and the
        /// default one decimal this gives about "12.5 %", depending on the culture's percent
        /// pattern. With 0 decimals it rounds to "13 %".
        /// </summary>
        public string EvolucaoFormatada => this.Evolucao.ToString($"P{this.CasasDecimaisEvolucao}");

        /// <summary>
        /// Gets or sets um ImageSource que representa a imagem do bloco
        /// </summary>
        public ImageSource Imagem
        {
            get { return (ImageSource)GetValue(ImagemProperty); }
            set { SetValue(ImagemProperty, value); }
        }

        /// <summary>
        /// Gets or sets uma string que representa o título na legenda/tooltip
        /// </summary>
        public string TituloLegenda
        {
            get { return (string)GetValue(TituloLegendaProperty); }
            set { SetValue(TituloLegendaProperty, value); }
        }

        /// <summary>
        /// Gets or sets uma string que representa o valor na legenda/tooltip
        /// </summary>
        public string ValorLegenda
        {
            get { return (string)GetValue(ValorLegendaProperty); }
            set { SetValue(ValorLegendaProperty, value); }
        }

        /// <summary>
        /// Gets or sets uma string que representa instruções para a utilização do bloco, principalmente acessibilidade, exibidos na legenda/tooltip
        /// </summary>
        public string Instrucoes
        {
            get { return (string)GetValue(InstrucoesProperty); }
            set { SetValue(InstrucoesProperty, value); }
        }

        /// <summary>
        /// Gets or sets um Brush que representa o fundo do bloco
        /// </summary>
        public Brush Fundo
        {
            get => (Brush)GetValue(FundoProperty);
            set => SetValue(FundoProperty, value);
        }

        /// <summary>
        /// Gets or sets um booleano que informa se possui link ou não
        /// </summary>
        public bool PossuiLink
        {
            get => (bool)GetValue(PossuiLinkProperty);
            set => SetValue(PossuiLinkProperty, value);
        }

        /// <summary>
        /// Gets o deslocamento que o botão sofrerá ao ser clicado
        /// </summary>
        public double DeslocamentoClick => PossuiLink ? 1 : 0;

        /// <summary>
        /// The XAML names the root Button "Controle"; its template shows Imagem, Titulo and Valor
        /// (in the button's Foreground) from the dependency properties above.
        /// </summary>
        public BlocoValorMini()
        {
            InitializeComponent();
        }
    }
}
