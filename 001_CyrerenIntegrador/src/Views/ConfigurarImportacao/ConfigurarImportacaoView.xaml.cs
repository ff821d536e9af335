/*
 * A WPF window that lets the user map each column of a data source (a delimited or fixed-width
 * file, or a .sql query) to a destination type, preview sample values, and save the mapping
 * together with the import preferences. The constructor works out whether the source is a query.
 * Window_Loaded then reads the preferences and the stored layout, and CarregaLayout reads the
 * first rows on a background task and builds Colunas from them. A single category context menu is
 * shared by every column's type button, and its PlacementTarget tells AlterarTipo which column to
 * change. Salvar checks for duplicate and missing required destinations, then writes the
 * preferences and the database display names and closes. Carregado is false until Colunas and
 * _linhas exist, and handlers check it first.
 */
#nullable disable
namespace Cyreren.Integrador.Views.ConfigurarImportacao
{
  using Cyreren.Core.Model;
  using Cyreren.Integrador.Helpers;
  using Cyreren.Integrador.Helpers.Extensions;
  using Cyreren.Integrador.Model;
  using Cyreren.Integrador.Model.ColunaDestino;
  using Cyreren.Integrador.Model.FonteDados;
  using Cyreren.Integrador.Repositories;
  using Cyreren.Integrador.Services;
  using Cyreren.Integrador.Views;
  using Serilog;
  using System;
  using System.Collections.Generic;
  using System.ComponentModel;
  using System.IO;
  using System.Linq;

  public partial class ConfigurarImportacaoView : System.Windows.Window, INotifyPropertyChanged
  {
    /// <summary>
    /// Source being configured; the extension of its Caminho decides _ehQuery, and GetValues reads
    /// its rows.
    /// </summary>
    private FonteDados _fonteDados;
    private string _stringConexaoBanco;
    /// <summary>
    /// Up to 10 rows read from the source, each array indexed by zero-based column position; a
    /// header row, if there is one, is included as the first row.
    /// </summary>
    private List<string[]> _linhas;
    /// <summary>
    /// Layout last passed to CarregaLayout; AtualizaExemplos writes column widths into it by
    /// zero-based key before the source is read again.
    /// </summary>
    private LayoutImportacao _layout;
    /// <summary>
    /// Set only after a successful save, so that Modulo_Closing closes without asking.
    /// </summary>
    private bool _salvo;
    /// <summary>
    /// True when the path ends in .sql in any letter case; a query always has a header and cannot
    /// have that option changed.
    /// </summary>
    private bool _ehQuery;

    /// <summary>
    /// Built once on load and shared by all type buttons; its PlacementTarget holds the button that
    /// opened it last, which AlterarTipo, FocoBotao and RetiraFocoBotaoAnterior all read.
    /// </summary>
    private System.Windows.Controls.ContextMenu _menuCategorias;

    /// <summary>
    /// False while CarregaLayout runs; the header, focus and closing handlers do nothing or skip
    /// prompts until it is true.
    /// </summary>
    public bool Carregado { get; private set; }
    public bool SelecaoTipoVisivel { get; private set; }
    public IColunaDestino TipoSelecionado {  get; set; }
    /// <summary>
    /// Column whose type button was clicked last; the menu's Closed handler refreshes its display
    /// name.
    /// </summary>
    public ColunaArquivoImportacao ColunaAtual { get; set; }
    public List<ColunaArquivoImportacao> Colunas { get; set; }
    public bool PossuiCabecalho { get; set; }
    public bool Normalizar { get; set; }
    public string CaminhoArquivo { get; private set; }
    public List<SeparadorItem> Separadores { get; set; }
    public eSeparadorDecimal Separador { get; set; }
    public bool TamanhoVisivel { get; private set; }
    public bool OpcaoCabecalhoDisponivel { get; private set; }

    /// <summary>
    /// Refreshing before the first load would touch Colunas and _linhas while they are still null,
    /// so the call waits for Carregado.
    /// </summary>
    public void OnPossuiCabecalhoChanged()
    {
      if (!Carregado)
      {
        return;
      }
      AtualizaExemplos();
    }
    public void OnColunasChanged() => _ = Carregado;

    public event PropertyChangedEventHandler PropertyChanged;

    public ConfigurarImportacaoView(FonteDados fonteDados, string stringConexaoBanco)
    {
      _fonteDados = fonteDados;
      _stringConexaoBanco = stringConexaoBanco;
      // For example, "vendas.SQL" gives ".SQL", which matches ".sql" when case is ignored, so the
      // source is treated as a query.
      _ehQuery = Path.GetExtension(_fonteDados.Caminho).Equals(".sql", StringComparison.InvariantCultureIgnoreCase);
      this.CaminhoArquivo = Path.GetFileName(_fonteDados.Caminho);
      // When the source has fixed-width columns, widths are shown, and editing them makes
      // AtualizaExemplos read the source again.
      this.TamanhoVisivel = _fonteDados.ColunasTemTamanhoFixo;

      // The separator list is filled before InitializeComponent, so it already holds values when
      // the XAML is built.
      this.CarregaSeparadoresCasasDecimais();

      this.InitializeComponent();
    }

    private async void Window_Loaded(object sender, System.Windows.RoutedEventArgs e)
    {
      try
      {
        Log.Information("[Configurar importação]: Tela iniciada");
        this.OpcaoCabecalhoDisponivel = !_ehQuery;
        _menuCategorias = this.GetMenuCategorias();
        // Preferences must be loaded before CarregaLayout, because it reads PossuiCabecalho to
        // decide whether the first row is a header.
        this.CarregaPreferencias();
        var layout = LayoutRepository.Get();
        await this.CarregaLayout(layout);

        TelemetriaStorage.RegistrarEvento("Configurar importação");
      }
      catch (Exception ex)
      {
        // The message depends on the source kind: a query can fail because of the SQL or the
        // database connection, and a file because it is corrupt or cannot be opened.
        _ = System.Windows.MessageBox.Show(_ehQuery
            ? $"Desculpe, não foi possível iniciar a configuração do arquivo de entrada '{_fonteDados.Caminho}'.\n\nVerifique se o mesmo é uma query válida, ou se o banco de dados descrito na string de conexão está disponível.\n\nDetalhes: {ex.Message}"
            : $"Desculpe, não foi possível iniciar a configuração do arquivo de entrada '{_fonteDados.Caminho}'.\n\nVerifique se o mesmo não está corrompido ou inacessível.\n\nDetalhes: {ex.Message}",
            "Erro ao configurar.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        Log.Error(ex, "[Configuração de importação]: Erro");
        // If loading failed before CarregaLayout finished, Carregado is still false, so
        // Modulo_Closing closes without the unsaved-changes prompt.
        this.Close();
      }
    }

    private async System.Threading.Tasks.Task CarregaLayout(LayoutImportacao layout)
    {
      this.Carregado = false;

      _layout = layout;

      // The read runs on a thread-pool task so the window stays responsive, and only the first 10
      // rows are kept for the preview.
      _linhas = await System.Threading.Tasks.Task.Run(() => _fonteDados.GetValues(_layout).Take(10).ToList());

      var tiposBanco = Tipo.RetornaTipos(_stringConexaoBanco).ToList();
      // A query always counts as having a header, whatever PossuiCabecalho holds.
      this.Colunas = GetColunas(_linhas, _layout, PossuiCabecalho || _ehQuery, tiposBanco);

      this.Carregado = true;
      Log.Information("[Configuração de importação]: Layout carregado");
    }

    private void CarregaSeparadoresCasasDecimais()
    {
      this.Separadores = [
          new SeparadorItem() { Nome = "Vírgula", Tipo = eSeparadorDecimal.Virgula },
          new SeparadorItem() { Nome = "Ponto", Tipo = eSeparadorDecimal.Ponto }
      ];
    }

    private void CarregaPreferencias()
    {
      // For a query the header flag is forced to true, whatever the saved preference says.
      var preferencias = PreferenciasServices.GetPreferencias();
      this.PossuiCabecalho = _ehQuery || preferencias.Importacao.PossuiCabecalho;
      this.Normalizar = preferencias.Importacao.Normalizar;
      this.Separador = preferencias.Importacao.SeparadorDecimal;
    }

    /// <summary>
    /// Takes its settings from a predefined layout; unlike the other overload, it does not force
    /// the header flag for queries.
    /// </summary>
    private void CarregaPreferencias(LayoutPredefinido layout)
    {
      this.PossuiCabecalho = layout.Importacao.PossuiCabecalho;
      this.Normalizar = layout.Importacao.Normalizar;
      this.Separador = layout.Importacao.SeparadorDecimal;
    }

    /// <summary>
    /// Builds one submenu for each of the four categories, each listing the destination types of
    /// that category in the order ColunaDestinoFactory.GetAll returns them.
    /// </summary>
    private System.Windows.Controls.ContextMenu GetMenuCategorias()
    {
      IEnumerable<Categoria> GetCategorias()
      {
        return new List<Categoria>
        {
          new Categoria(eCategoriaColunaDestino.Pedido, "Venda", "Informações atreladas a um pedido"),
          new Categoria(eCategoriaColunaDestino.ItemDoPedido, "Item da venda", "Informações atreladas a um produto dentro de um pedido"),
          new Categoria(eCategoriaColunaDestino.Cliente, "Cliente", "Informações referentes a um cliente"),
          new Categoria(eCategoriaColunaDestino.Produto, "Produto", "Informações referentes a um produto")
        };
      }

      void AtualizaNomeExibicao()
      {
        var tiposBanco = Tipo.RetornaTipos(_stringConexaoBanco).ToList();
        this.ColunaAtual?.AtualizaNomeExibicao(tiposBanco);
      }

      System.Windows.Controls.MenuItem CriaMenuItem(string nome, string descricao, eCategoriaColunaDestino categoria, List<IColunaDestino> colunas)
      {
        object CriaCabecalho()
        {
          return new System.Windows.Controls.StackPanel
          {
            MaxWidth = 250,
            Margin = new System.Windows.Thickness(0, 2, 0, 2),
            Children =
            {
              new System.Windows.Controls.TextBlock
              {
                Text = nome,
                FontFamily = (System.Windows.Media.FontFamily)System.Windows.Application.Current.FindResource("DemiBold"),
                TextWrapping = System.Windows.TextWrapping.Wrap
              },
              new System.Windows.Controls.TextBlock
              {
                Text = descricao,
                TextWrapping = System.Windows.TextWrapping.Wrap,
                FontSize = 11,
                Margin = new System.Windows.Thickness(0, 2, 0, 0)
              }
            }
          };
        }

        var cabecalho = CriaCabecalho();
        var menuItem = new System.Windows.Controls.MenuItem { Header = cabecalho };

        // A destination type whose category is none of the four appears in no submenu.
        foreach (var coluna in colunas.Where(x => x.Categoria == categoria))
        {
          // A separator goes in before any type whose enum member carries SeparatorAttribute,
          // which splits the submenu into groups.
          if (PossuiSeparador(coluna.TipoColuna))
          {
            menuItem.Items.Add(new System.Windows.Controls.Separator
            {
              Style = (System.Windows.Style)System.Windows.Application.Current.FindResource("SeparatorStyle")
            });
          }

          // The chosen destination type is the CommandParameter, so AlterarTipoCommand receives it
          // directly.
          menuItem.Items.Add(new System.Windows.Controls.MenuItem
          {
            Header = coluna.Nome,
            Command = this.AlterarTipoCommand,
            CommandParameter = coluna,
            ToolTip = new System.Windows.Controls.ToolTip { Content = coluna, Tag = "Submenu" }
          });
        }

        return menuItem;
      }

      var categorias = GetCategorias().ToList();
      var tipos = ColunaDestinoFactory.GetAll().ToList<IColunaDestino>();
      var menuPrincipal = new System.Windows.Controls.ContextMenu();

      categorias.ForEach(c => menuPrincipal.Items.Add(CriaMenuItem(c.Nome, c.Descricao, c.CategoriaColuna, tipos)));

      // On close, the highlighted button gets its white background back, and the current column's
      // display name is recomputed from types freshly read from the database.
      menuPrincipal.Closed += (sender, e) =>
      {
        this.RetiraFocoBotaoAnterior();
        AtualizaNomeExibicao();
      };

      return menuPrincipal;
    }

    private static bool PossuiSeparador(eTipoColunaImportacao tipoColuna)
    {
      // Looks up the enum member by its name through reflection and checks it for
      // SeparatorAttribute, without looking at inherited attributes.
      return typeof(eTipoColunaImportacao).GetField(tipoColuna.ToString()).IsDefined(typeof(SeparatorAttribute), false);
    }

    private List<ColunaArquivoImportacao> GetColunas(List<string[]> linhas, LayoutImportacao layout, bool possuiCabecalho, List<Tipo> tiposBanco)
    {
      // Select is deferred, so the shift happens when OrderBy enumerates: positions 0, 1, 2 become
      // 1, 2, 3. GetLayout in Salvar subtracts 1 to get back the layout keys.
      var fields = ColunaArquivoImportacao.GetAll(linhas, layout, possuiCabecalho, tiposBanco).Select(x =>
      {
        // Isso é necessário para que a posição referente a tela seja na base 1
        x.Posicao = x.Posicao + 1;
        return x;
      });
      return [.. fields.OrderBy(x => x.Posicao)];
    }

    public System.Windows.Input.ICommand AlterarTipoCommand => new Command<IColunaDestino>(this.AlterarTipo);
    /// <summary>
    /// The target column comes from the DataContext of the button that opened the menu, not from
    /// ColunaAtual. Nothing changes if the menu was not opened from a button or the button is not
    /// bound to a column.
    /// </summary>
    private void AlterarTipo(IColunaDestino tipo)
    {
      if (this._menuCategorias == null || this._menuCategorias.PlacementTarget == null)
      {
        return;
      }

      if (!(this._menuCategorias.PlacementTarget is System.Windows.Controls.Button botao))
      {
        return;
      }

      if (!(botao.DataContext is ColunaArquivoImportacao coluna))
      {
        return;
      }

      coluna.TipoColuna = tipo;
    }

    /// <summary>
    /// Order matters: ColunaAtual is taken from the button's Tag, the previous button is reset
    /// while PlacementTarget still points to it, and only then is the menu moved to this button and
    /// the button highlighted.
    /// </summary>
    private void BotaoTipo_Click(object sender, System.Windows.RoutedEventArgs e)
    {
      var botao = sender as System.Windows.Controls.Button;

      void AbrePopup()
      {
        this._menuCategorias.PlacementTarget = botao;
        this._menuCategorias.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
        this._menuCategorias.IsOpen = true;
        // Marking the click handled stops the event from routing further.
        e.Handled = true;
      }
      void FocoBotao()
      {
        if (!(this._menuCategorias.PlacementTarget is System.Windows.Controls.Button botao))
        {
          return;
        }

        botao.Background = (System.Windows.Media.SolidColorBrush)System.Windows.Application.Current.FindResource("CorPadraoSolidLightPressed");
      }

      if (botao == null)
      {
        return;
      }

      this.ColunaAtual = botao.Tag as ColunaArquivoImportacao;
      // This must run before AbrePopup, which replaces PlacementTarget with the new button.
      this.RetiraFocoBotaoAnterior();

      AbrePopup();
      FocoBotao();
    }

    private void RetiraFocoBotaoAnterior()
    {
      if (!(this._menuCategorias.PlacementTarget is System.Windows.Controls.Button botao))
      {
        return;
      }

      botao.Background = System.Windows.Media.Brushes.White;
    }

    public System.Windows.Input.ICommand CarregarCommand => new Command(this.Carregar);

    /// <summary>
    /// Opens the predefined-layout dialog; a null Retorno means it was cancelled. Load errors are
    /// shown and logged, and the window stays open.
    /// </summary>
    private async void Carregar()
    {
      var modal = new LayoutPredefinidoView();
      modal.ShowDialog(this);

      if (modal.Retorno == null)
      {
        return;
      }

      try
      {
        await this.CarregaModeloImportacao(modal.Retorno);
      }
      catch (Exception ex)
      {
        _ = System.Windows.MessageBox.Show($"Desculpe, não foi possível carregar o layout selecionado.\n\nDetalhes: {ex.Message}", "Erro ao carregar.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
        Log.Error(ex, "[Configuração de importação]: Erro ao carregar layout");
      }
    }

    /// <summary>
    /// The layout's settings are applied first so that CarregaLayout uses its header flag. Saved
    /// names are applied last because CarregaLayout rebuilds Colunas.
    /// </summary>
    private async System.Threading.Tasks.Task CarregaModeloImportacao(LayoutPredefinido layout)
    {
      this.CarregaPreferencias(layout);
      await this.CarregaLayout(layout.Importacao.LayoutImportacao);
      this.AtualizaNomeCampo(layout.Importacao.LayoutImportacao.Values.ToList());
    }

    public System.Windows.Input.ICommand SalvarCommand => new Command(this.Salvar);

    /// <summary>
    /// Nothing is written unless Validar passes. After that come the preferences, then the database
    /// names, then _salvo, and then the window closes.
    /// </summary>
    private void Salvar()
    {
      void SaveLayoutEPreferencias()
      {
        var preferences = PreferenciasServices.GetPreferencias();

        // For a query the header preference is left alone, since the header is forced on there and
        // saving it would overwrite the file setting.
        if (!_ehQuery)
        {
          preferences.Importacao.PossuiCabecalho = PossuiCabecalho;
        }

        preferences.Importacao.SeparadorDecimal = Separador;
        preferences.Importacao.LayoutImportacao = GetLayout();
        preferences.Importacao.Normalizar = Normalizar;

        PreferenciasServices.SavePreferencias(preferences);
      }

      void SalvaNomeCamposBanco()
      {
        var tiposBanco = Tipo.RetornaTipos(_stringConexaoBanco).ToList();
        // Only enabled columns with a Nome are used; each is matched to a database type through
        // TipoColunaBanco, and each match is saved on its own.
        foreach (var importacaoItem in Colunas.Where(x => x.Habilitado && x.Nome != null))
        {
          var tipoBanco = tiposBanco.FirstOrDefault(x => x.TipoColuna == importacaoItem.TipoColuna.TipoColunaBanco);
          if (tipoBanco != null)
          {
            tipoBanco.DescricaoSingular = importacaoItem.NomeExibicao.NomeSingular;
            tipoBanco.DescricaoPlural = importacaoItem.NomeExibicao.NomePlural;
            tipoBanco.Genero = importacaoItem.NomeExibicao.Genero;
            tipoBanco.Salvar(_stringConexaoBanco);
          }
        }
      }

      bool Validar()
      {
        var duplicadas = GetColunasDuplicadas();
        if (duplicadas.Length != 0)
        {
          _ = System.Windows.MessageBox.Show(duplicadas.Length == 1
              ? $"A informação \"{duplicadas.First()}\" está configurada em mais de uma coluna.\n\nRevise a configuração e tente novamente."
              : $"Há duas ou mais colunas definidas com o mesmo destino. Revise a configuração e tente novamente.\n\nColunas: {string.Join(", ", duplicadas)}",
              "Destinos duplicados", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
          Log.Warning("[Configuração de importação]: Colunas duplicadas");
          return false;
        }

        var obrigatoriosPendentes = GetObrigatoriosPendentes();
        if (obrigatoriosPendentes.Count > 0)
        {
          _ = System.Windows.MessageBox.Show($"Há uma ou mais colunas obrigatórias que não foram selecionadas em seu arquivo: {string.Join(", ", obrigatoriosPendentes)}.\n\nValide as colunas e tente novamente.", "Colunas pendentes", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
          Log.Warning("[Configuração de importação]: Colunas obrigatórias não selecioadas");
          return false;
        }

        return true;
      }

      // Starts from the stored layout and turns each 1-based Posicao back into a zero-based key,
      // adding any missing entry; for example, Posicao 3 updates key 2.
      LayoutImportacao GetLayout()
      {
        var layout = PreferenciasServices.GetPreferencias().Importacao.LayoutImportacao;
        foreach (var coluna in Colunas)
        {
          if (!layout.ContainsKey(coluna.Posicao - 1))
          {
            layout.Add(coluna.Posicao - 1, new LayoutImportacaoItem());
          }

          layout[coluna.Posicao - 1].TipoColuna = coluna.TipoColuna.TipoColuna;
          layout[coluna.Posicao - 1].Habilitado = coluna.Habilitado;
          layout[coluna.Posicao - 1].Tamanho = coluna.Tamanho;
        }
        // Entries past the number of current columns are disabled; for example, 4 columns and 6
        // stored entries leave keys 4 and 5 disabled.
        for (int i = Colunas.Count; i < layout.Count; i++)
        {
          layout[i].Habilitado = false;
        }
        return layout;
      }

      // Groups enabled columns by destination type and, for each type used more than once, reports
      // the Nome of the first column in the group; if columns "A" and "C" share a type, the result
      // is ["A"].
      string[] GetColunasDuplicadas()
      {
        return [.. Colunas.Where(x => x.Habilitado)
                                   .GroupBy(x => x.TipoColuna.TipoColuna)
                                   .Where(x => x.Count() > 1)
                                   .Select(x => x.Select(y => y.Nome).First())];
      }

      List<string> GetObrigatoriosPendentes()
      {
        // Collects the enum members marked ObrigatorioAttribute, leaves out CNPJ, and reports
        // those used by no enabled column.
        return [.. typeof(eTipoColunaImportacao).GetFields()
                                               .Select(member => new
                                               {
                                                 member,
                                                 att = member.GetCustomAttributes(false).OfType<ObrigatorioAttribute>().FirstOrDefault()
                                               })
                                               .Where(a => a.att != null)
                                               .Select(a => a.member.GetValue(null))
                                               .Cast<eTipoColunaImportacao>()
                                               .ToList()
                                               .Where(x => x != eTipoColunaImportacao.CNPJ)
                                               .Where(x => !Colunas.Any(coluna => coluna.Habilitado && coluna.TipoColuna.TipoColuna == x))
                                               .Select(x => x.ToString())];
      }

      if (!Validar())
      {
        return;
      }
      SaveLayoutEPreferencias();
      SalvaNomeCamposBanco();
      _ = System.Windows.MessageBox.Show("Configurações de importação salvar com sucesso!", "Salvo com sucesso", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
      Log.Information("[Configuração de importação]: Salvo com sucesso");
      _salvo = true;
      this.Close();
    }

    /// <summary>
    /// Gives the new name to the first column whose database type matches; it does nothing on a
    /// null name, before Colunas exists, or when no column matches.
    /// </summary>
    private void AtualizaNomeCampo(eTipoColuna tipoColuna, ColunaNome novoNome)
    {
      if (novoNome == null || this.Colunas == null)
      {
        return;
      }

      var campo = this.Colunas.FirstOrDefault(x => x.TipoColuna.TipoColunaBanco == tipoColuna);
      if (campo == null)
      {
        return;
      }

      campo.NomeExibicao = novoNome;
    }

    /// <summary>
    /// For each saved layout item, finds the column with the same import type and passes that
    /// column's database type and the item's saved name to the other overload.
    /// </summary>
    private void AtualizaNomeCampo(List<LayoutImportacaoItem> itens)
    {
      if (itens == null || this.Colunas == null || itens.Count == 0)
      {
        return;
      }

      foreach (var item in itens)
      {
        var campo = this.Colunas.FirstOrDefault(x => x.TipoColuna.TipoColuna == item.TipoColuna);
        if (campo == null)
        {
          continue;
        }

        // Skips a column whose destination has no database type (null) and an item with no saved
        // name.
        if (campo.TipoColuna.TipoColunaBanco is not eTipoColuna tipoColunaBanco || item.Nome == null)
        {
          continue;
        }

        AtualizaNomeCampo(tipoColunaBanco, item.Nome);
      }
    }

    /// <summary>
    /// For fixed-width sources, copies the width of the i-th column into layout key i and reads 10
    /// rows again on the calling thread. In every case it then rebuilds the sample text of each
    /// column.
    /// </summary>
    private void AtualizaExemplos()
    {
      void AtualizaLayout()
      {
        for (int i = 0; i < Colunas.Count; i++)
        {
          this._layout[i].Tamanho = Colunas[i].Tamanho;
        }
      }

      void AtualizaLinhas()
      {
        _linhas = _fonteDados.GetValues(_layout).Take(10).ToList();
      }

      void AtualizaValoresExemplos()
      {
        // For column i, takes the first 3 non-blank trimmed values. With a header, "Nome", "Ana",
        // "Bia" gives "Ana" and "Bia" on two lines. If only one non-blank value exists, the sample
        // is empty.
        var exemplos = Colunas.Select((_, i) =>
        {
          var valoresExemplo = this._linhas
              .Select(linhaValor => linhaValor[i].Trim())
              .Where(x => !string.IsNullOrWhiteSpace(x))
              .Take(3);

          var exemplo = valoresExemplo.Count() > 1
              ? string.Join(System.Environment.NewLine, valoresExemplo.Skip(this.PossuiCabecalho ? 1 : 0))
              : "";
          return exemplo;
        }).ToList();

        for (var i = 0; i < Colunas.Count; i++)
        {
          Colunas[i].Exemplos = exemplos[i];
        }
      }

      if (TamanhoVisivel)
      {
        AtualizaLayout();
        AtualizaLinhas();
      }

      AtualizaValoresExemplos();
    }

    /// <summary>
    /// Losing focus on an edited value, such as a width, refreshes the samples once the layout has
    /// loaded.
    /// </summary>
    private void TextBox_LostFocus(object sender, System.Windows.RoutedEventArgs e)
    {
      if (!this.Carregado)
      {
        return;
      }
      AtualizaExemplos();
    }

    /// <summary>
    /// Asks only when the layout has loaded and nothing was saved; answering No cancels the close.
    /// </summary>
    private void Modulo_Closing(object sender, CancelEventArgs e)
    {
      if (this._salvo || !this.Carregado)
      {
        return;
      }

      var result = System.Windows.MessageBox.Show(
                "Deseja realmente fechar essa janela sem salvar?",
                "Fechar janela",
                System.Windows.MessageBoxButton.YesNo,
                System.Windows.MessageBoxImage.Question);
      e.Cancel = result == System.Windows.MessageBoxResult.No;
    }

    public System.Windows.Input.ICommand RenomearCommand => new Command<ColunaArquivoImportacao>(Renomear);

    /// <summary>
    /// Columns without a database type cannot be renamed. The dialog edits the matching database
    /// type, and a null Retorno means it was cancelled.
    /// </summary>
    private void Renomear(ColunaArquivoImportacao colunaDestino)
    {
      if (colunaDestino.TipoColuna.TipoColunaBanco == null)
      {
        return;
      }

      var renomearColunaView = new RenomearColunaView(Tipo.RetornaTipos(_stringConexaoBanco).First(x => x.TipoColuna == colunaDestino.TipoColuna.TipoColunaBanco));
      _ = renomearColunaView.ShowDialog();

      if (renomearColunaView.Retorno == null)
      {
        return;
      }

      var tipoColuna = colunaDestino.TipoColuna.TipoColunaBanco;
      if (tipoColuna == null)
      {
        return;
      }

      // The new name is applied to the display name of the first column using this database type;
      // it is written to the database only when Salvar runs.
      AtualizaNomeCampo(tipoColuna.Value, renomearColunaView.Retorno);
    }

  }
}
