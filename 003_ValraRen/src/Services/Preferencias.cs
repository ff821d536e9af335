/*
 * Holds the application's per-user settings in one object, reads them from a JSON file and writes
 * them back only when something has changed. LoadPreferencias lets Json.NET fill a new instance
 * while _iniciado is still false, so the setters it calls are not counted as edits. It then sets
 * _iniciado, and from that point OnPropertyChanged marks the instance as modified. Salvar
 * serializes the whole object and replaces the file, but only when both flags are set. The
 * password stays in memory as plain text and crosses the file boundary through SenhaProtegida,
 * which encrypts it with Windows DPAPI for the current user and stores it base64-encoded under the
 * key Senha. Every other setting is a property backed by a field, and that field's initial value
 * is what a file without that key produces.
 */
using Newtonsoft.Json;
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao;
using ValraRen.Views.Modulos.Acompanhamento.Metas;
using ValraRen.Views.Modulos.Acompanhamento.Mes.TipoComparacao;
using ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao;
using ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade;
using ValraRen.Views.Modulos.Clientes.Atividade;
using ValraRen.Views.Modulos.Clientes.CurvaABC;
using ValraRen.Views.Modulos.Desempenho.Ranking.Grafico;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using static Cyreren.Services.Model.eTipo;
using eTipoAbaCliente = Views.Modulos.Clientes.Clientes.eTipoAbaCliente;
namespace ValraRen.Services
{
    /// <summary>
    /// Implements IPreferencias and INotifyPropertyChanged. Every public setter below has the same
    /// shape: it returns early when the new value equals the stored one, stores the value, then
    /// calls OnPropertyChanged. That is how a real change made after loading sets the dirty flag
    /// that Salvar checks.
    /// </summary>
    public class Preferencias : IPreferencias, INotifyPropertyChanged
    {
        #region Método Auxiliares
        /// <summary>
        /// Computed once when the type is initialized: preferencias.json under Cyreren\Mapas in
        /// the current Windows user's roaming AppData folder.
        /// </summary>
        static readonly string _caminhoPreferencias = GetCaminhoPreferencias();

        /// <summary>
        /// Called only from the static field initializer above, so the folder is resolved once and
        /// every load and save in the process uses the same path. Path.Combine only joins the
        /// segments; it does not check or create any folder.
        /// </summary>
        static string GetCaminhoPreferencias() => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Cyreren", "Mapas", "preferencias.json");

        #endregion

        #region Construtor

        /// <summary>
        /// Private, so code outside this class cannot create an instance whose _iniciado is left
        /// false. Json.NET can still call it, because its default constructor handling falls back
        /// to a non-public parameterless constructor when there is no public one. Field
        /// initializers run here, so every setting holds its default before values from the file
        /// are applied.
        /// </summary>
        Preferencias() { }

        #endregion

        #region Getter/Setter

        /// <summary>
        /// Returns the IPreferencias registered in AppContainer instead of building one. With the
        /// constructor private, this is how the rest of the program reaches the shared settings
        /// object.
        /// </summary>
        public static IPreferencias GetPreferencias() => AppContainer.Resolve<IPreferencias>();

        #endregion

        #region Perda de Performance

        /// <summary>
        /// Stays false while Json.NET fills a fresh instance, so the setters it calls do not count
        /// as user changes. LoadPreferencias sets it to true on every path before returning. Salvar
        /// also refuses to write while it is false.
        /// </summary>
        bool _iniciado = false;
        /// <summary>
        /// Dirty flag. It is set by OnPropertyChanged once loading has finished, or set directly by
        /// SenhaProtegida when a stored password cannot be decrypted. Salvar clears it just before
        /// it serializes.
        /// </summary>
        bool _modificado = false;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Records that a change happened, and only after loading has finished. Whether the flag is
        /// set depends on _iniciado alone; the name and the before and after values play no part in
        /// it.
        /// </summary>
        public void OnPropertyChanged(string propertyName, object before, object after)
        {
            // Example: while Json.NET sets ProgramaBeta to true from the file, _iniciado is false
            // and nothing is marked. The same assignment made later from the UI sets _modificado,
            // so the next Salvar writes the file.
            if (_iniciado)
                _modificado = true;
        }

        #endregion

        #region Módulo Inicial

        /// <summary>
        /// Defaults to eModulo.ResumoVendasDia. Json.NET writes enums as their numeric value by
        /// default, so reordering or renumbering the members of any enum used in this class changes
        /// what existing files load as.
        /// </summary>
        eModulo _moduloPrincipal = eModulo.ResumoVendasDia;
        /// <summary>
        /// Módulo que deverá aparecer na tela.
        /// </summary>
        public eModulo ModuloPrincipal
        {
            get => _moduloPrincipal;
            set
            {
                // The early return keeps an assignment of the current value away from
                // OnPropertyChanged. Re-selecting the module already shown therefore does not make
                // Salvar rewrite the file.
                if (this._moduloPrincipal == value)
                {
                    return;
                }

                // before and after are read through the getter on each side of the assignment.
                // Every other property in this class repeats these four steps on a single line.
                var before = this.ModuloPrincipal;
                this._moduloPrincipal = value;
                var after = this.ModuloPrincipal;
                OnPropertyChanged(nameof(ModuloPrincipal), before, after);
            }
        }

        #endregion

        #region Geral

        string _ultimaVersaoAberta = "0.0.0.0"; public string UltimaVersaoAberta { get => _ultimaVersaoAberta; set { if (string.Equals(_ultimaVersaoAberta, value)) return; var before = UltimaVersaoAberta; _ultimaVersaoAberta = value; var after = UltimaVersaoAberta; OnPropertyChanged(nameof(UltimaVersaoAberta), before, after); } }

        /// <summary>
        /// Starts false, so a file without this key leaves this option off.
        /// </summary>
        bool _programaBeta = false; public bool ProgramaBeta { get => _programaBeta; set { if (_programaBeta == value) return; var before = ProgramaBeta; _programaBeta = value; var after = ProgramaBeta; OnPropertyChanged(nameof(ProgramaBeta), before, after); } }

        /// <summary>
        /// Starts true. Unlike the booleans that have no initializer, a file lacking this key
        /// yields true here.
        /// </summary>
        bool _desconsiderarDevolucoes = true; public bool DesconsiderarDevolucoes { get => _desconsiderarDevolucoes; set { if (_desconsiderarDevolucoes == value) return; var before = DesconsiderarDevolucoes; _desconsiderarDevolucoes = value; var after = DesconsiderarDevolucoes; OnPropertyChanged(nameof(DesconsiderarDevolucoes), before, after); } }

        #endregion

        #region LoginWindow

        /// <summary>
        /// Has no initializer, so the login is null until the file or the UI supplies one.
        /// string.Equals treats null and "" as different, so switching between them counts as a
        /// change.
        /// </summary>
        string _login; public string Login { get => _login; set { if (string.Equals(_login, value)) return; var before = Login; _login = value; var after = Login; OnPropertyChanged(nameof(Login), before, after); } }

        /// <summary>
        /// Plain-text password, held only in memory. [JsonIgnore] stops Json.NET from writing it;
        /// the stored form goes through SenhaProtegida instead. Setting it after loading marks the
        /// preferences modified like any other property.
        /// </summary>
        string _senha; [JsonIgnore] public string Senha { get => _senha; set { if (string.Equals(_senha, value)) return; var before = Senha; _senha = value; var after = Senha; OnPropertyChanged(nameof(Senha), before, after); } }

        /// <summary>
        /// Private, but Json.NET still reads and writes it because of this attribute. The attribute
        /// also names it Senha in the file, so the encrypted string sits under the key the ignored
        /// plain property would otherwise have used.
        /// </summary>
        [JsonProperty(nameof(Senha))]
        string SenhaProtegida
        {
            get
            {
                // null and "" are returned unchanged because there is nothing to protect. Reading
                // them back takes the matching early branch in the setter.
                if (string.IsNullOrEmpty(_senha))
                    return _senha;

                // Encrypts the UTF-8 bytes with DPAPI under the current Windows user and no extra
                // entropy, so only a process running as that same user can decrypt them. DPAPI
                // adds random data to each blob, so two saves of the same password can produce
                // different text in the file.
                var dados = ProtectedData.Protect(Encoding.UTF8.GetBytes(_senha), null, DataProtectionScope.CurrentUser);
                // Base64 turns the binary blob into text that fits inside a JSON string.
                return Convert.ToBase64String(dados);
            }
            // Runs during deserialization, while _iniciado is false. It writes _senha directly
            // rather than through Senha, so a successful decrypt never marks the instance
            // modified.
            set
            {
                // A null or empty value in the file means no stored password. It is copied as is,
                // with no decode attempt.
                if (string.IsNullOrEmpty(value))
                {
                    _senha = value;
                    return;
                }

                try
                {
                    // Reverses the getter: base64 to bytes, then DPAPI unprotect for the current
                    // user, then bytes to UTF-8 text.
                    _senha = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(value), null, DataProtectionScope.CurrentUser));
                }
                catch (Exception e) when (e is FormatException || e is CryptographicException)
                {
                    // Reached when the value is not valid base64 (FormatException) or cannot be
                    // decrypted for this user (CryptographicException), for example a blob
                    // protected under another account. The raw text is then taken as the password
                    // itself. Exception types outside this filter are not caught here and
                    // propagate out of deserialization.
                    _senha = value;
                    // Set directly, bypassing the _iniciado check in OnPropertyChanged, so the
                    // flag survives loading. Example: a file holding Senha "abc" fails base64
                    // decoding because its length is not a multiple of four. _senha becomes "abc",
                    // and once LoadPreferencias sets _iniciado, the next Salvar stores it
                    // encrypted.
                    _modificado = true;
                }
            }
        }

        /// <summary>
        /// Starts true, so a file without this key keeps the option on.
        /// </summary>
        bool _salvarSenha = true; public bool SalvarSenha { get => _salvarSenha; set { if (_salvarSenha == value) return; var before = SalvarSenha; _salvarSenha = value; var after = SalvarSenha; OnPropertyChanged(nameof(SalvarSenha), before, after); } }

        /// <summary>
        /// The sender name and sender address below both start null. string.Equals makes a change
        /// between null and an empty string count as an edit, so clearing a text box that started
        /// null marks the preferences modified.
        /// </summary>
        string _emailNomeRemetente; public string Email_NomeRemetente { get => _emailNomeRemetente; set { if (string.Equals(_emailNomeRemetente, value)) return; var before = Email_NomeRemetente; _emailNomeRemetente = value; var after = Email_NomeRemetente; OnPropertyChanged(nameof(Email_NomeRemetente), before, after); } }

        string _emailEmailRemetente; public string Email_EmailRemetente { get => _emailEmailRemetente; set { if (string.Equals(_emailEmailRemetente, value)) return; var before = Email_EmailRemetente; _emailEmailRemetente = value; var after = Email_EmailRemetente; OnPropertyChanged(nameof(Email_EmailRemetente), before, after); } }

        #endregion

        #region BI_Home

        /// <summary>
        /// The menu-section flags in this region start true when they have an initializer and false
        /// when they do not. Each flag is persisted, so a section the user opens or closes is
        /// written by the next Salvar after the change.
        /// </summary>
        bool _menuFixado = true; public bool MenuFixado { get => _menuFixado; set { if (_menuFixado == value) return; var before = MenuFixado; _menuFixado = value; var after = MenuFixado; OnPropertyChanged(nameof(MenuFixado), before, after); } }

        bool _menuResumoDeVendasAberto = true; public bool MenuResumoDeVendasAberto { get => _menuResumoDeVendasAberto; set { if (_menuResumoDeVendasAberto == value) return; var before = MenuResumoDeVendasAberto; _menuResumoDeVendasAberto = value; var after = MenuResumoDeVendasAberto; OnPropertyChanged(nameof(MenuResumoDeVendasAberto), before, after); } }

        /// <summary>
        /// No initializer, so this section starts closed, as do the Evolucao, Mapas and
        /// Representantes menus below.
        /// </summary>
        bool _menuDesempenhoAberto; public bool MenuDesempenhoAberto { get => _menuDesempenhoAberto; set { if (_menuDesempenhoAberto == value) return; var before = MenuDesempenhoAberto; _menuDesempenhoAberto = value; var after = MenuDesempenhoAberto; OnPropertyChanged(nameof(MenuDesempenhoAberto), before, after); } }

        bool _menuEvolucaoAberto; public bool MenuEvolucaoAberto { get => _menuEvolucaoAberto; set { if (_menuEvolucaoAberto == value) return; var before = MenuEvolucaoAberto; _menuEvolucaoAberto = value; var after = MenuEvolucaoAberto; OnPropertyChanged(nameof(MenuEvolucaoAberto), before, after); } }

        bool _menuMapasAberto; public bool MenuMapasAberto { get => _menuMapasAberto; set { if (_menuMapasAberto == value) return; var before = MenuMapasAberto; _menuMapasAberto = value; var after = MenuMapasAberto; OnPropertyChanged(nameof(MenuMapasAberto), before, after); } }

        bool _menuRepresentantesAberto; public bool MenuRepresentantesAberto { get => _menuRepresentantesAberto; set { if (_menuRepresentantesAberto == value) return; var before = MenuRepresentantesAberto; _menuRepresentantesAberto = value; var after = MenuRepresentantesAberto; OnPropertyChanged(nameof(MenuRepresentantesAberto), before, after); } }

        bool _menuVendasHistoricoAberto = true; public bool MenuVendasHistoricoAberto { get => _menuVendasHistoricoAberto; set { if (_menuVendasHistoricoAberto == value) return; var before = MenuVendasHistoricoAberto; _menuVendasHistoricoAberto = value; var after = MenuVendasHistoricoAberto; OnPropertyChanged(nameof(MenuVendasHistoricoAberto), before, after); } }

        bool _menuVendasAnaliseAberto = true; public bool MenuVendasAnaliseAberto { get => _menuVendasAnaliseAberto; set { if (_menuVendasAnaliseAberto == value) return; var before = MenuVendasAnaliseAberto; _menuVendasAnaliseAberto = value; var after = MenuVendasAnaliseAberto; OnPropertyChanged(nameof(MenuVendasAnaliseAberto), before, after); } }

        bool _menuClientesAnaliseAberto = true; public bool MenuClientesAnaliseAberto { get => _menuClientesAnaliseAberto; set { if (_menuClientesAnaliseAberto == value) return; var before = MenuClientesAnaliseAberto; _menuClientesAnaliseAberto = value; var after = MenuClientesAnaliseAberto; OnPropertyChanged(nameof(MenuClientesAnaliseAberto), before, after); } }

        bool _menuClientesAberturasEPerdasAberto = true; public bool MenuClientesAberturasEPerdasAberto { get => _menuClientesAberturasEPerdasAberto; set { if (_menuClientesAberturasEPerdasAberto == value) return; var before = MenuClientesAberturasEPerdasAberto; _menuClientesAberturasEPerdasAberto = value; var after = MenuClientesAberturasEPerdasAberto; OnPropertyChanged(nameof(MenuClientesAberturasEPerdasAberto), before, after); } }

        bool _menuClientesComportamentoAberto = true; public bool MenuClientesComportamentoAberto { get => _menuClientesComportamentoAberto; set { if (_menuClientesComportamentoAberto == value) return; var before = MenuClientesComportamentoAberto; _menuClientesComportamentoAberto = value; var after = MenuClientesComportamentoAberto; OnPropertyChanged(nameof(MenuClientesComportamentoAberto), before, after); } }

        #endregion

        #region Desempenho_HistoricoEKPIs

        /// <summary>
        /// eTipoSelecao is shared by many settings in this class, and each one picks its own
        /// default member. The setter accepts any value of the enum; it does not check that the
        /// value fits the screen that reads it.
        /// </summary>
        eTipoSelecao _historicoEKPIsTipoGrafico = eTipoSelecao.Valor; public eTipoSelecao Desempenho_HistoricoEKPIs_TipoGrafico { get => _historicoEKPIsTipoGrafico; set { if (_historicoEKPIsTipoGrafico == value) return; var before = Desempenho_HistoricoEKPIs_TipoGrafico; _historicoEKPIsTipoGrafico = value; var after = Desempenho_HistoricoEKPIs_TipoGrafico; OnPropertyChanged(nameof(Desempenho_HistoricoEKPIs_TipoGrafico), before, after); } }

        /// <summary>
        /// Equals on two lists compares references, so only assigning a different List instance
        /// marks a change. Adding to or removing from the current list in place leaves _modificado
        /// untouched. The altered contents are still written whenever some other change triggers
        /// Salvar.
        /// </summary>
        List<TipoTempo> _historicoEKPIsTiposMaisUsados = new List<TipoTempo>(); public List<TipoTempo> Desempenho_HistoricoEKPIs_TiposMaisUsados { get => _historicoEKPIsTiposMaisUsados; set { if (Equals(_historicoEKPIsTiposMaisUsados, value)) return; var before = Desempenho_HistoricoEKPIs_TiposMaisUsados; _historicoEKPIsTiposMaisUsados = value; var after = Desempenho_HistoricoEKPIs_TiposMaisUsados; OnPropertyChanged(nameof(Desempenho_HistoricoEKPIs_TiposMaisUsados), before, after); } }

        #endregion

        #region Desempenho_RelatorioDeVendas

        /// <summary>
        /// Defaults to Cliente. The Ranking search type below shares this default but is stored in
        /// its own field, so the two screens change independently.
        /// </summary>
        eTipoSelecao _relatorioDeVendasTipoPesquisa = eTipoSelecao.Cliente; public eTipoSelecao Desempenho_RelatorioDeVendas_TipoPesquisa { get => _relatorioDeVendasTipoPesquisa; set { if (_relatorioDeVendasTipoPesquisa == value) return; var before = Desempenho_RelatorioDeVendas_TipoPesquisa; _relatorioDeVendasTipoPesquisa = value; var after = Desempenho_RelatorioDeVendas_TipoPesquisa; OnPropertyChanged(nameof(Desempenho_RelatorioDeVendas_TipoPesquisa), before, after); } }

        /// <summary>
        /// Has no initializer, so percentages start hidden; the details panel on the next line
        /// starts visible.
        /// </summary>
        bool _relatorioDeVendasExibePercentuais; public bool Desempenho_RelatorioDeVendas_ExibePercentuais { get => _relatorioDeVendasExibePercentuais; set { if (_relatorioDeVendasExibePercentuais == value) return; var before = Desempenho_RelatorioDeVendas_ExibePercentuais; _relatorioDeVendasExibePercentuais = value; var after = Desempenho_RelatorioDeVendas_ExibePercentuais; OnPropertyChanged(nameof(Desempenho_RelatorioDeVendas_ExibePercentuais), before, after); } }

        bool _relatorioDeVendasExibePainelDetalhes = true; public bool Desempenho_RelatorioDeVendas_ExibePainelDetalhes { get => _relatorioDeVendasExibePainelDetalhes; set { if (_relatorioDeVendasExibePainelDetalhes == value) return; var before = Desempenho_RelatorioDeVendas_ExibePainelDetalhes; _relatorioDeVendasExibePainelDetalhes = value; var after = Desempenho_RelatorioDeVendas_ExibePainelDetalhes; OnPropertyChanged(nameof(Desempenho_RelatorioDeVendas_ExibePainelDetalhes), before, after); } }

        #endregion

        #region Desempenho_Ranking

        eTipoSelecao _rankingTipoPesquisa = eTipoSelecao.Cliente; public eTipoSelecao Desempenho_Ranking_TipoPesquisa { get => _rankingTipoPesquisa; set { if (_rankingTipoPesquisa == value) return; var before = Desempenho_Ranking_TipoPesquisa; _rankingTipoPesquisa = value; var after = Desempenho_Ranking_TipoPesquisa; OnPropertyChanged(nameof(Desempenho_Ranking_TipoPesquisa), before, after); } }

        eTipoSelecao _rankingTipoValor = eTipoSelecao.Valor; public eTipoSelecao Desempenho_Ranking_TipoValor { get => _rankingTipoValor; set { if (_rankingTipoValor == value) return; var before = Desempenho_Ranking_TipoValor; _rankingTipoValor = value; var after = Desempenho_Ranking_TipoValor; OnPropertyChanged(nameof(Desempenho_Ranking_TipoValor), before, after); } }

        /// <summary>
        /// Defaults to 10. The setter stores any int, zero or negative included, without clamping.
        /// </summary>
        int _rankingQuantidadeItensGrafico = 10; public int Desempenho_Ranking_Quantidade_Itens_Grafico { get => _rankingQuantidadeItensGrafico; set { if (_rankingQuantidadeItensGrafico == value) return; var before = Desempenho_Ranking_Quantidade_Itens_Grafico; _rankingQuantidadeItensGrafico = value; var after = Desempenho_Ranking_Quantidade_Itens_Grafico; OnPropertyChanged(nameof(Desempenho_Ranking_Quantidade_Itens_Grafico), before, after); } }

        /// <summary>
        /// Has no initializer, so it starts at the eLegendaGrafico member whose value is 0.
        /// </summary>
        eLegendaGrafico _rankingLegendaGrafico; public eLegendaGrafico Desempenho_Ranking_Legenda_Grafico { get => _rankingLegendaGrafico; set { if (_rankingLegendaGrafico == value) return; var before = Desempenho_Ranking_Legenda_Grafico; _rankingLegendaGrafico = value; var after = Desempenho_Ranking_Legenda_Grafico; OnPropertyChanged(nameof(Desempenho_Ranking_Legenda_Grafico), before, after); } }

        #endregion

        #region Evolucao_LinhaDoTempo

        /// <summary>
        /// The timeline's display, period and total choices default to Representante, Mes and Valor
        /// respectively.
        /// </summary>
        eTipoSelecao _linhaDoTempoExibir = eTipoSelecao.Representante; public eTipoSelecao Evolucao_LinhaDoTempo_Exibir { get => _linhaDoTempoExibir; set { if (_linhaDoTempoExibir == value) return; var before = Evolucao_LinhaDoTempo_Exibir; _linhaDoTempoExibir = value; var after = Evolucao_LinhaDoTempo_Exibir; OnPropertyChanged(nameof(Evolucao_LinhaDoTempo_Exibir), before, after); } }

        eTipoSelecao _linhaDoTempoPeriodo = eTipoSelecao.Mes; public eTipoSelecao Evolucao_LinhaDoTempo_Periodo { get => _linhaDoTempoPeriodo; set { if (_linhaDoTempoPeriodo == value) return; var before = Evolucao_LinhaDoTempo_Periodo; _linhaDoTempoPeriodo = value; var after = Evolucao_LinhaDoTempo_Periodo; OnPropertyChanged(nameof(Evolucao_LinhaDoTempo_Periodo), before, after); } }

        eTipoSelecao _linhaDoTempoTotal = eTipoSelecao.Valor; public eTipoSelecao Evolucao_LinhaDoTempo_Total { get => _linhaDoTempoTotal; set { if (_linhaDoTempoTotal == value) return; var before = Evolucao_LinhaDoTempo_Total; _linhaDoTempoTotal = value; var after = Evolucao_LinhaDoTempo_Total; OnPropertyChanged(nameof(Evolucao_LinhaDoTempo_Total), before, after); } }

        /// <summary>
        /// Has no initializer, so it starts at the eTipoEvolucao member whose value is 0.
        /// </summary>
        eTipoEvolucao _linhaDoTempoTipoEvolucao; public eTipoEvolucao Evolucao_LinhaDoTempo_TipoEvolucao { get => _linhaDoTempoTipoEvolucao; set { if (_linhaDoTempoTipoEvolucao == value) return; var before = Evolucao_LinhaDoTempo_TipoEvolucao; _linhaDoTempoTipoEvolucao = value; var after = Evolucao_LinhaDoTempo_TipoEvolucao; OnPropertyChanged(nameof(Evolucao_LinhaDoTempo_TipoEvolucao), before, after); } }

        bool _linhaDoTempoTotaisSempreVisiveis; public bool Evolucao_LinhaDoTempo_TotaisSempreVisiveis { get => _linhaDoTempoTotaisSempreVisiveis; set { if (_linhaDoTempoTotaisSempreVisiveis == value) return; var before = Evolucao_LinhaDoTempo_TotaisSempreVisiveis; _linhaDoTempoTotaisSempreVisiveis = value; var after = Evolucao_LinhaDoTempo_TotaisSempreVisiveis; OnPropertyChanged(nameof(Evolucao_LinhaDoTempo_TotaisSempreVisiveis), before, after); } }

        /// <summary>
        /// Defaults to 5. Like the ranking count, any int is accepted as is.
        /// </summary>
        int _linhaDoTempoQuantidadeItensGrafico = 5; public int Evolucao_LinhaDoTempo_QuantidadeItensGrafico { get => _linhaDoTempoQuantidadeItensGrafico; set { if (_linhaDoTempoQuantidadeItensGrafico == value) return; var before = Evolucao_LinhaDoTempo_QuantidadeItensGrafico; _linhaDoTempoQuantidadeItensGrafico = value; var after = Evolucao_LinhaDoTempo_QuantidadeItensGrafico; OnPropertyChanged(nameof(Evolucao_LinhaDoTempo_QuantidadeItensGrafico), before, after); } }

        #endregion

        #region Desempenho_TabelaDinamica

        /// <summary>
        /// Row, column and value choices for the pivot table start at Representante, Estado and
        /// Valor. Nothing here stops the row and column settings from holding the same member.
        /// </summary>
        eTipoSelecao _tabelaDinamicaTipoLinha = eTipoSelecao.Representante; public eTipoSelecao Desempenho_TabelaDinamica_TipoLinha { get => _tabelaDinamicaTipoLinha; set { if (_tabelaDinamicaTipoLinha == value) return; var before = Desempenho_TabelaDinamica_TipoLinha; _tabelaDinamicaTipoLinha = value; var after = Desempenho_TabelaDinamica_TipoLinha; OnPropertyChanged(nameof(Desempenho_TabelaDinamica_TipoLinha), before, after); } }

        eTipoSelecao _tabelaDinamicaTipoColuna = eTipoSelecao.Estado; public eTipoSelecao Desempenho_TabelaDinamica_TipoColuna { get => _tabelaDinamicaTipoColuna; set { if (_tabelaDinamicaTipoColuna == value) return; var before = Desempenho_TabelaDinamica_TipoColuna; _tabelaDinamicaTipoColuna = value; var after = Desempenho_TabelaDinamica_TipoColuna; OnPropertyChanged(nameof(Desempenho_TabelaDinamica_TipoColuna), before, after); } }

        eTipoSelecao _tabelaDinamicaTipoValor = eTipoSelecao.Valor; public eTipoSelecao Desempenho_TabelaDinamica_TipoValor { get => _tabelaDinamicaTipoValor; set { if (_tabelaDinamicaTipoValor == value) return; var before = Desempenho_TabelaDinamica_TipoValor; _tabelaDinamicaTipoValor = value; var after = Desempenho_TabelaDinamica_TipoValor; OnPropertyChanged(nameof(Desempenho_TabelaDinamica_TipoValor), before, after); } }

        bool _tabelaDinamicaPainelVisivel = true; public bool Desempenho_TabelaDinamica_PainelVisivel { get => _tabelaDinamicaPainelVisivel; set { if (_tabelaDinamicaPainelVisivel == value) return; var before = Desempenho_TabelaDinamica_PainelVisivel; _tabelaDinamicaPainelVisivel = value; var after = Desempenho_TabelaDinamica_PainelVisivel; OnPropertyChanged(nameof(Desempenho_TabelaDinamica_PainelVisivel), before, after); } }

        #endregion

        #region Evolucao_RelatorioPeriodo

        /// <summary>
        /// Search type and value default to Mes and Valor. These are separate from the timeline
        /// settings that share the same defaults.
        /// </summary>
        eTipoSelecao _relatorioPeriodoTipoPesquisa = eTipoSelecao.Mes; public eTipoSelecao Evolucao_RelatorioPeriodo_TipoPesquisa { get => _relatorioPeriodoTipoPesquisa; set { if (_relatorioPeriodoTipoPesquisa == value) return; var before = Evolucao_RelatorioPeriodo_TipoPesquisa; _relatorioPeriodoTipoPesquisa = value; var after = Evolucao_RelatorioPeriodo_TipoPesquisa; OnPropertyChanged(nameof(Evolucao_RelatorioPeriodo_TipoPesquisa), before, after); } }

        eTipoSelecao _relatorioPeriodoValorPesquisa = eTipoSelecao.Valor; public eTipoSelecao Evolucao_RelatorioPeriodo_ValorPesquisa { get => _relatorioPeriodoValorPesquisa; set { if (_relatorioPeriodoValorPesquisa == value) return; var before = Evolucao_RelatorioPeriodo_ValorPesquisa; _relatorioPeriodoValorPesquisa = value; var after = Evolucao_RelatorioPeriodo_ValorPesquisa; OnPropertyChanged(nameof(Evolucao_RelatorioPeriodo_ValorPesquisa), before, after); } }

        /// <summary>
        /// A double compared with ==. 1 and 1.0 are equal, but NaN never equals itself, so
        /// assigning double.NaN while NaN is already stored passes the check and marks a change
        /// every time.
        /// </summary>
        double _relatorioPeriodoProporcaoGrafico = 1; public double Evolucao_RelatorioPeriodo_ProporcaoGrafico { get => _relatorioPeriodoProporcaoGrafico; set { if (_relatorioPeriodoProporcaoGrafico == value) return; var before = Evolucao_RelatorioPeriodo_ProporcaoGrafico; _relatorioPeriodoProporcaoGrafico = value; var after = Evolucao_RelatorioPeriodo_ProporcaoGrafico; OnPropertyChanged(nameof(Evolucao_RelatorioPeriodo_ProporcaoGrafico), before, after); } }

        /// <summary>
        /// Same reference rule as the other lists: in-place edits do not set the dirty flag.
        /// </summary>
        List<TipoTempo> _relatorioPeriodoTiposMaisUsados = new List<TipoTempo>(); public List<TipoTempo> Evolucao_RelatorioPeriodo_TiposMaisUsados { get => _relatorioPeriodoTiposMaisUsados; set { if (Equals(_relatorioPeriodoTiposMaisUsados, value)) return; var before = Evolucao_RelatorioPeriodo_TiposMaisUsados; _relatorioPeriodoTiposMaisUsados = value; var after = Evolucao_RelatorioPeriodo_TiposMaisUsados; OnPropertyChanged(nameof(Evolucao_RelatorioPeriodo_TiposMaisUsados), before, after); } }

        /// <summary>
        /// Has no initializer, so it starts at the eTipoGrafico member whose value is 0.
        /// </summary>
        eTipoGrafico _relatorioPeriodoTipoGrafico; public eTipoGrafico Evolucao_RelatorioPeriodo_TipoGrafico { get => _relatorioPeriodoTipoGrafico; set { if (_relatorioPeriodoTipoGrafico == value) return; var before = Evolucao_RelatorioPeriodo_TipoGrafico; _relatorioPeriodoTipoGrafico = value; var after = Evolucao_RelatorioPeriodo_TipoGrafico; OnPropertyChanged(nameof(Evolucao_RelatorioPeriodo_TipoGrafico), before, after); } }

        #endregion

        #region Evolucao_ComparacaoPeriodos

        /// <summary>
        /// Defaults to Estado. The Valor setting on the next line defaults to Cliente.
        /// </summary>
        eTipoSelecao _comparacaoPeriodosTipo = eTipoSelecao.Estado; public eTipoSelecao Evolucao_ComparacaoPeriodos_Tipo { get => _comparacaoPeriodosTipo; set { if (_comparacaoPeriodosTipo == value) return; var before = Evolucao_ComparacaoPeriodos_Tipo; _comparacaoPeriodosTipo = value; var after = Evolucao_ComparacaoPeriodos_Tipo; OnPropertyChanged(nameof(Evolucao_ComparacaoPeriodos_Tipo), before, after); } }

        eTipoSelecao _comparacaoPeriodosValor = eTipoSelecao.Cliente; public eTipoSelecao Evolucao_ComparacaoPeriodos_Valor { get => _comparacaoPeriodosValor; set { if (_comparacaoPeriodosValor == value) return; var before = Evolucao_ComparacaoPeriodos_Valor; _comparacaoPeriodosValor = value; var after = Evolucao_ComparacaoPeriodos_Valor; OnPropertyChanged(nameof(Evolucao_ComparacaoPeriodos_Valor), before, after); } }

        #endregion

        #region Atividade

        /// <summary>
        /// The month thresholds here default to 12, 1 and 3. Each setter accepts any int on its
        /// own. The class keeps no relation among the three, so keeping them consistent is up to
        /// the screen that edits them.
        /// </summary>
        int _mesesInativo = 12; public int Atividade_MesesInativo { get => _mesesInativo; set { if (_mesesInativo == value) return; var before = Atividade_MesesInativo; _mesesInativo = value; var after = Atividade_MesesInativo; OnPropertyChanged(nameof(Atividade_MesesInativo), before, after); } }

        int _mesesQuaseInativo = 1; public int Atividade_MesesQuaseInativo { get => _mesesQuaseInativo; set { if (_mesesQuaseInativo == value) return; var before = Atividade_MesesQuaseInativo; _mesesQuaseInativo = value; var after = Atividade_MesesQuaseInativo; OnPropertyChanged(nameof(Atividade_MesesQuaseInativo), before, after); } }

        int _mesesNovo = 3; public int Atividade_MesesNovo { get => _mesesNovo; set { if (_mesesNovo == value) return; var before = Atividade_MesesNovo; _mesesNovo = value; var after = Atividade_MesesNovo; OnPropertyChanged(nameof(Atividade_MesesNovo), before, after); } }

        /// <summary>
        /// Defaults to eElementoAtividade.Cliente.
        /// </summary>
        eElementoAtividade _atividadeMapaTipo = eElementoAtividade.Cliente; public eElementoAtividade Atividade_Mapa_Tipo { get => _atividadeMapaTipo; set { if (_atividadeMapaTipo == value) return; var before = Atividade_Mapa_Tipo; _atividadeMapaTipo = value; var after = Atividade_Mapa_Tipo; OnPropertyChanged(nameof(Atividade_Mapa_Tipo), before, after); } }

        #endregion

        #region Desempenho_Mapa_Calor

        /// <summary>
        /// Defaults to Valor.
        /// </summary>
        eTipoSelecao _mapaCalorTipo = eTipoSelecao.Valor; public eTipoSelecao Desempenho_Mapa_Calor_Tipo { get => _mapaCalorTipo; set { if (_mapaCalorTipo == value) return; var before = Desempenho_Mapa_Calor_Tipo; _mapaCalorTipo = value; var after = Desempenho_Mapa_Calor_Tipo; OnPropertyChanged(nameof(Desempenho_Mapa_Calor_Tipo), before, after); } }

        #endregion

        #region Atividade_ComposicaoCarteira

        /// <summary>
        /// Has no initializer, so it starts at the eTipoRelatorio member whose value is 0.
        /// </summary>
        eTipoRelatorio _composicaoCarteiraTipoRelatorio; public eTipoRelatorio Atividade_ComposicaoCarteira_TipoRelatorio { get => _composicaoCarteiraTipoRelatorio; set { if (_composicaoCarteiraTipoRelatorio == value) return; var before = Atividade_ComposicaoCarteira_TipoRelatorio; _composicaoCarteiraTipoRelatorio = value; var after = Atividade_ComposicaoCarteira_TipoRelatorio; OnPropertyChanged(nameof(Atividade_ComposicaoCarteira_TipoRelatorio), before, after); } }

        /// <summary>
        /// The client panel starts visible and percentages start hidden.
        /// </summary>
        bool _composicaoCarteiraPainelClienteVisivel = true; public bool Atividade_ComposicaoCarteira_PainelClienteVisivel { get => _composicaoCarteiraPainelClienteVisivel; set { if (_composicaoCarteiraPainelClienteVisivel == value) return; var before = Atividade_ComposicaoCarteira_PainelClienteVisivel; _composicaoCarteiraPainelClienteVisivel = value; var after = Atividade_ComposicaoCarteira_PainelClienteVisivel; OnPropertyChanged(nameof(Atividade_ComposicaoCarteira_PainelClienteVisivel), before, after); } }

        bool _composicaoCarteiraExibirPercentuais; public bool Atividade_ComposicaoCarteira_ExibirPercentuais { get => _composicaoCarteiraExibirPercentuais; set { if (_composicaoCarteiraExibirPercentuais == value) return; var before = Atividade_ComposicaoCarteira_ExibirPercentuais; _composicaoCarteiraExibirPercentuais = value; var after = Atividade_ComposicaoCarteira_ExibirPercentuais; OnPropertyChanged(nameof(Atividade_ComposicaoCarteira_ExibirPercentuais), before, after); } }

        #endregion

        #region Atividade_Historico

        /// <summary>
        /// Has no initializer, so it starts at the member whose value is 0. The settings panel on
        /// the next line starts hidden and the clients panel starts visible.
        /// </summary>
        eVisualizacaoHistoricoAtividade _historicoVisualizacao; public eVisualizacaoHistoricoAtividade Atividade_Historico_Visualizacao { get => _historicoVisualizacao; set { if (_historicoVisualizacao == value) return; var before = Atividade_Historico_Visualizacao; _historicoVisualizacao = value; var after = Atividade_Historico_Visualizacao; OnPropertyChanged(nameof(Atividade_Historico_Visualizacao), before, after); } }

        bool _historicoPainelConfiguracoesVisivel; public bool Atividade_Historico_PainelConfiguracoesVisivel { get => _historicoPainelConfiguracoesVisivel; set { if (_historicoPainelConfiguracoesVisivel == value) return; var before = Atividade_Historico_PainelConfiguracoesVisivel; _historicoPainelConfiguracoesVisivel = value; var after = Atividade_Historico_PainelConfiguracoesVisivel; OnPropertyChanged(nameof(Atividade_Historico_PainelConfiguracoesVisivel), before, after); } }

        bool _historicoPainelClientesVisivel = true; public bool Atividade_Historico_PainelClientesVisivel { get => _historicoPainelClientesVisivel; set { if (_historicoPainelClientesVisivel == value) return; var before = Atividade_Historico_PainelClientesVisivel; _historicoPainelClientesVisivel = value; var after = Atividade_Historico_PainelClientesVisivel; OnPropertyChanged(nameof(Atividade_Historico_PainelClientesVisivel), before, after); } }

        #endregion

        #region Atividade_AberturaClientes

        /// <summary>
        /// The element and period defaults are Representante and Mes. The movement period and the
        /// total-openings type below follow the same pattern with their own fields.
        /// </summary>
        eTipoSelecao _aberturaClientesElemento = eTipoSelecao.Representante; public eTipoSelecao Atividade_AberturaClientes_Elemento { get => _aberturaClientesElemento; set { if (_aberturaClientesElemento == value) return; var before = Atividade_AberturaClientes_Elemento; _aberturaClientesElemento = value; var after = Atividade_AberturaClientes_Elemento; OnPropertyChanged(nameof(Atividade_AberturaClientes_Elemento), before, after); } }

        eTipoSelecao _aberturaClientesPeriodo = eTipoSelecao.Mes; public eTipoSelecao Atividade_AberturaClientes_Periodo { get => _aberturaClientesPeriodo; set { if (_aberturaClientesPeriodo == value) return; var before = Atividade_AberturaClientes_Periodo; _aberturaClientesPeriodo = value; var after = Atividade_AberturaClientes_Periodo; OnPropertyChanged(nameof(Atividade_AberturaClientes_Periodo), before, after); } }

        eTipoSelecao _movimentacaoPeriodo = eTipoSelecao.Mes; public eTipoSelecao Atividade_Movimentacao_Periodo { get => _movimentacaoPeriodo; set { if (_movimentacaoPeriodo == value) return; var before = Atividade_Movimentacao_Periodo; _movimentacaoPeriodo = value; var after = Atividade_Movimentacao_Periodo; OnPropertyChanged(nameof(Atividade_Movimentacao_Periodo), before, after); } }

        eTipoSelecao _totalAberturasTipo = eTipoSelecao.Representante; public eTipoSelecao Atividade_TotalAberturas_Tipo { get => _totalAberturasTipo; set { if (_totalAberturasTipo == value) return; var before = Atividade_TotalAberturas_Tipo; _totalAberturasTipo = value; var after = Atividade_TotalAberturas_Tipo; OnPropertyChanged(nameof(Atividade_TotalAberturas_Tipo), before, after); } }

        /// <summary>
        /// Defaults to 2. Like the other month counts, any int is stored without range checks.
        /// </summary>
        int _totalAberturasMesesFidelizacao = 2; public int Atividade_TotalAberturas_MesesFidelizacao { get => _totalAberturasMesesFidelizacao; set { if (_totalAberturasMesesFidelizacao == value) return; var before = Atividade_TotalAberturas_MesesFidelizacao; _totalAberturasMesesFidelizacao = value; var after = Atividade_TotalAberturas_MesesFidelizacao; OnPropertyChanged(nameof(Atividade_TotalAberturas_MesesFidelizacao), before, after); } }

        #endregion

        #region Desempenho_EncerradoComSucesso

        /// <summary>
        /// Starts true, so a file without this key reads as true.
        /// </summary>
        bool _encerradoComSucesso = true; public bool Encerrado_Com_Sucesso { get => _encerradoComSucesso; set { if (_encerradoComSucesso == value) return; var before = Encerrado_Com_Sucesso; _encerradoComSucesso = value; var after = Encerrado_Com_Sucesso; OnPropertyChanged(nameof(Encerrado_Com_Sucesso), before, after); } }

        #endregion

        #region Configuração

        /// <summary>
        /// Defaults to eConfiguracaoTema.Automatico.
        /// </summary>
        eConfiguracaoTema _configuracaoTema = eConfiguracaoTema.Automatico; public eConfiguracaoTema ConfiguracaoTema { get => _configuracaoTema; set { if (_configuracaoTema == value) return; var before = ConfiguracaoTema; _configuracaoTema = value; var after = ConfiguracaoTema; OnPropertyChanged(nameof(ConfiguracaoTema), before, after); } }

        #endregion

        #region Cliente_CurvaABC

        /// <summary>
        /// One declaration creates all three fields with the defaults 20, 30 and 50, which add up
        /// to 100. Only the A property is on this line; B and C follow. Each setter checks only its
        /// own field, so setting A to 25 leaves the three summing to 105 until another one changes.
        /// </summary>
        int _curvaABCClasseAPercentual = 20, _curvaABCClasseBPercentual = 30, _curvaABCClasseCPercentual = 50; public int CurvaABC_ClasseAPercentual { get => _curvaABCClasseAPercentual; set { if (_curvaABCClasseAPercentual == value) return; var before = CurvaABC_ClasseAPercentual; _curvaABCClasseAPercentual = value; var after = CurvaABC_ClasseAPercentual; OnPropertyChanged(nameof(CurvaABC_ClasseAPercentual), before, after); } }

        public int CurvaABC_ClasseBPercentual { get => _curvaABCClasseBPercentual; set { if (_curvaABCClasseBPercentual == value) return; var before = CurvaABC_ClasseBPercentual; _curvaABCClasseBPercentual = value; var after = CurvaABC_ClasseBPercentual; OnPropertyChanged(nameof(CurvaABC_ClasseBPercentual), before, after); } }

        public int CurvaABC_ClasseCPercentual { get => _curvaABCClasseCPercentual; set { if (_curvaABCClasseCPercentual == value) return; var before = CurvaABC_ClasseCPercentual; _curvaABCClasseCPercentual = value; var after = CurvaABC_ClasseCPercentual; OnPropertyChanged(nameof(CurvaABC_ClasseCPercentual), before, after); } }

        /// <summary>
        /// Has no initializer, so it starts at the eTipoClassificacaoABC member whose value is 0.
        /// </summary>
        eTipoClassificacaoABC _curvaABCTipoClassificacao; public eTipoClassificacaoABC CurvaABC_TipoClassificacao { get => _curvaABCTipoClassificacao; set { if (_curvaABCTipoClassificacao == value) return; var before = CurvaABC_TipoClassificacao; _curvaABCTipoClassificacao = value; var after = CurvaABC_TipoClassificacao; OnPropertyChanged(nameof(CurvaABC_TipoClassificacao), before, after); } }

        #endregion

        #region Cliente_CurvaABC_Relatorio

        /// <summary>
        /// The report settings in this region have their own fields, separate from the
        /// CurvaABC_Classe* values above. Changing one set never touches the other.
        /// </summary>
        eAgrupamentoRelatorioCurvaABC _relatorioABCAgrupamento; public eAgrupamentoRelatorioCurvaABC CurvaABC_Relatorio_Agrupamento { get => _relatorioABCAgrupamento; set { if (_relatorioABCAgrupamento == value) return; var before = CurvaABC_Relatorio_Agrupamento; _relatorioABCAgrupamento = value; var after = CurvaABC_Relatorio_Agrupamento; OnPropertyChanged(nameof(CurvaABC_Relatorio_Agrupamento), before, after); } }

        bool _relatorioABCExibirPercentual; public bool CurvaABC_Relatorio_ExibirPercentual { get => _relatorioABCExibirPercentual; set { if (_relatorioABCExibirPercentual == value) return; var before = CurvaABC_Relatorio_ExibirPercentual; _relatorioABCExibirPercentual = value; var after = CurvaABC_Relatorio_ExibirPercentual; OnPropertyChanged(nameof(CurvaABC_Relatorio_ExibirPercentual), before, after); } }

        bool _relatorioABCPainelClienteVisivel = true; public bool CurvaABC_Relatorio_PainelClienteVisivel { get => _relatorioABCPainelClienteVisivel; set { if (_relatorioABCPainelClienteVisivel == value) return; var before = CurvaABC_Relatorio_PainelClienteVisivel; _relatorioABCPainelClienteVisivel = value; var after = CurvaABC_Relatorio_PainelClienteVisivel; OnPropertyChanged(nameof(CurvaABC_Relatorio_PainelClienteVisivel), before, after); } }

        eTipoSelecao _relatorioABCClassificarPor = eTipoSelecao.Valor; public eTipoSelecao CurvaABC_Relatorio_ClassificarPor { get => _relatorioABCClassificarPor; set { if (_relatorioABCClassificarPor == value) return; var before = CurvaABC_Relatorio_ClassificarPor; _relatorioABCClassificarPor = value; var after = CurvaABC_Relatorio_ClassificarPor; OnPropertyChanged(nameof(CurvaABC_Relatorio_ClassificarPor), before, after); } }

        /// <summary>
        /// The report's own copy of the 20/30/50 split, subject to the same per-field setter rule
        /// as the class percentages above.
        /// </summary>
        int _relatorioABCClasseA = 20, _relatorioABCClasseB = 30, _relatorioABCClasseC = 50; public int CurvaABC_Relatorio_ClasseA { get => _relatorioABCClasseA; set { if (_relatorioABCClasseA == value) return; var before = CurvaABC_Relatorio_ClasseA; _relatorioABCClasseA = value; var after = CurvaABC_Relatorio_ClasseA; OnPropertyChanged(nameof(CurvaABC_Relatorio_ClasseA), before, after); } }

        public int CurvaABC_Relatorio_ClasseB { get => _relatorioABCClasseB; set { if (_relatorioABCClasseB == value) return; var before = CurvaABC_Relatorio_ClasseB; _relatorioABCClasseB = value; var after = CurvaABC_Relatorio_ClasseB; OnPropertyChanged(nameof(CurvaABC_Relatorio_ClasseB), before, after); } }

        public int CurvaABC_Relatorio_ClasseC { get => _relatorioABCClasseC; set { if (_relatorioABCClasseC == value) return; var before = CurvaABC_Relatorio_ClasseC; _relatorioABCClasseC = value; var after = CurvaABC_Relatorio_ClasseC; OnPropertyChanged(nameof(CurvaABC_Relatorio_ClasseC), before, after); } }

        #endregion

        #region _CONTINUA

        /// <summary>
        /// Starts true. The risk-of-loss client panel below starts visible and its activity panel
        /// starts hidden.
        /// </summary>
        bool _avaliacaoPainelVisivel = true; public bool Avaliacao_PainelVisivel { get => _avaliacaoPainelVisivel; set { if (_avaliacaoPainelVisivel == value) return; var before = Avaliacao_PainelVisivel; _avaliacaoPainelVisivel = value; var after = Avaliacao_PainelVisivel; OnPropertyChanged(nameof(Avaliacao_PainelVisivel), before, after); } }

        bool _riscoDePerdaPainelClienteVisivel = true; public bool RiscoDePerda_PainelClienteVisivel { get => _riscoDePerdaPainelClienteVisivel; set { if (_riscoDePerdaPainelClienteVisivel == value) return; var before = RiscoDePerda_PainelClienteVisivel; _riscoDePerdaPainelClienteVisivel = value; var after = RiscoDePerda_PainelClienteVisivel; OnPropertyChanged(nameof(RiscoDePerda_PainelClienteVisivel), before, after); } }

        bool _riscoDePerdaPainelAtividadeVisivel; public bool RiscoDePerda_PainelAtividadeVisivel { get => _riscoDePerdaPainelAtividadeVisivel; set { if (_riscoDePerdaPainelAtividadeVisivel == value) return; var before = RiscoDePerda_PainelAtividadeVisivel; _riscoDePerdaPainelAtividadeVisivel = value; var after = RiscoDePerda_PainelAtividadeVisivel; OnPropertyChanged(nameof(RiscoDePerda_PainelAtividadeVisivel), before, after); } }

        /// <summary>
        /// The type comes from the alias declared among the usings. With no initializer, the first
        /// tab is the member whose value is 0.
        /// </summary>
        eTipoAbaCliente _clienteAbaInicial; public eTipoAbaCliente Cliente_AbaInicial { get => _clienteAbaInicial; set { if (_clienteAbaInicial == value) return; var before = Cliente_AbaInicial; _clienteAbaInicial = value; var after = Cliente_AbaInicial; OnPropertyChanged(nameof(Cliente_AbaInicial), before, after); } }

        /// <summary>
        /// MaisComprados resolves through the using static on eTipo, so this is
        /// eTipo.MaisComprados.
        /// </summary>
        eTipo _maisCompradosTipoInicial = MaisComprados; public eTipo Cliente_MaisComprados_TipoInicial { get => _maisCompradosTipoInicial; set { if (_maisCompradosTipoInicial == value) return; var before = Cliente_MaisComprados_TipoInicial; _maisCompradosTipoInicial = value; var after = Cliente_MaisComprados_TipoInicial; OnPropertyChanged(nameof(Cliente_MaisComprados_TipoInicial), before, after); } }

        bool _maisCompradosExibirItensSemCompras; public bool Cliente_MaisComprados_ExibirItensSemCompras { get => _maisCompradosExibirItensSemCompras; set { if (_maisCompradosExibirItensSemCompras == value) return; var before = Cliente_MaisComprados_ExibirItensSemCompras; _maisCompradosExibirItensSemCompras = value; var after = Cliente_MaisComprados_ExibirItensSemCompras; OnPropertyChanged(nameof(Cliente_MaisComprados_ExibirItensSemCompras), before, after); } }

        bool _recomendadosExibirProdutosJaAdquiridos = true; public bool Cliente_ProdutosRecomendados_ExibirProdutosJaAdquiridos { get => _recomendadosExibirProdutosJaAdquiridos; set { if (_recomendadosExibirProdutosJaAdquiridos == value) return; var before = Cliente_ProdutosRecomendados_ExibirProdutosJaAdquiridos; _recomendadosExibirProdutosJaAdquiridos = value; var after = Cliente_ProdutosRecomendados_ExibirProdutosJaAdquiridos; OnPropertyChanged(nameof(Cliente_ProdutosRecomendados_ExibirProdutosJaAdquiridos), before, after); } }

        /// <summary>
        /// Defaults to 5 and is stored and compared like any int.
        /// </summary>
        int _pesquisasDisponiveis = 5; public int PainelCliente_PesquisasDisponiveis { get => _pesquisasDisponiveis; set { if (_pesquisasDisponiveis == value) return; var before = PainelCliente_PesquisasDisponiveis; _pesquisasDisponiveis = value; var after = PainelCliente_PesquisasDisponiveis; OnPropertyChanged(nameof(PainelCliente_PesquisasDisponiveis), before, after); } }

        /// <summary>
        /// DateTime.MinValue marks that no query has been recorded. DateTime.Equals compares ticks
        /// only, so two values with the same clock time but a different Kind, such as Utc and
        /// Local, count as equal and do not mark a change.
        /// </summary>
        System.DateTime _ultimaConsultaRealizada = DateTime.MinValue; public System.DateTime PainelCliente_UltimaConsultaRealizada { get => _ultimaConsultaRealizada; set { if (DateTime.Equals(_ultimaConsultaRealizada, value)) return; var before = PainelCliente_UltimaConsultaRealizada; _ultimaConsultaRealizada = value; var after = PainelCliente_UltimaConsultaRealizada; OnPropertyChanged(nameof(PainelCliente_UltimaConsultaRealizada), before, after); } }

        /// <summary>
        /// The client-panel section flags from here down to ValoresTotais all start true, so each
        /// section opens expanded until the user closes it.
        /// </summary>
        bool _visaoGeralAberto = true; public bool PainelCliente_VisaoGeral_Aberto { get => _visaoGeralAberto; set { if (_visaoGeralAberto == value) return; var before = PainelCliente_VisaoGeral_Aberto; _visaoGeralAberto = value; var after = PainelCliente_VisaoGeral_Aberto; OnPropertyChanged(nameof(PainelCliente_VisaoGeral_Aberto), before, after); } }

        bool _ultimaCompraAberto = true; public bool PainelCliente_UltimaCompra_Aberto { get => _ultimaCompraAberto; set { if (_ultimaCompraAberto == value) return; var before = PainelCliente_UltimaCompra_Aberto; _ultimaCompraAberto = value; var after = PainelCliente_UltimaCompra_Aberto; OnPropertyChanged(nameof(PainelCliente_UltimaCompra_Aberto), before, after); } }

        bool _informacoesAberto = true; public bool PainelCliente_Informacoes_Aberto { get => _informacoesAberto; set { if (_informacoesAberto == value) return; var before = PainelCliente_Informacoes_Aberto; _informacoesAberto = value; var after = PainelCliente_Informacoes_Aberto; OnPropertyChanged(nameof(PainelCliente_Informacoes_Aberto), before, after); } }

        bool _contatoAberto = true; public bool PainelCliente_Contato_Aberto { get => _contatoAberto; set { if (_contatoAberto == value) return; var before = PainelCliente_Contato_Aberto; _contatoAberto = value; var after = PainelCliente_Contato_Aberto; OnPropertyChanged(nameof(PainelCliente_Contato_Aberto), before, after); } }

        bool _valoresTotaisAberto = true; public bool PainelCliente_ValoresTotais_Aberto { get => _valoresTotaisAberto; set { if (_valoresTotaisAberto == value) return; var before = PainelCliente_ValoresTotais_Aberto; _valoresTotaisAberto = value; var after = PainelCliente_ValoresTotais_Aberto; OnPropertyChanged(nameof(PainelCliente_ValoresTotais_Aberto), before, after); } }

        /// <summary>
        /// Saved filter sets. The same reference rule as the other lists applies: in-place edits do
        /// not set the dirty flag.
        /// </summary>
        List<ConjuntoFiltros> _filtrosConjuntos = new List<ConjuntoFiltros>(); public List<ConjuntoFiltros> Filtros_Conjuntos { get => _filtrosConjuntos; set { if (Equals(_filtrosConjuntos, value)) return; var before = Filtros_Conjuntos; _filtrosConjuntos = value; var after = Filtros_Conjuntos; OnPropertyChanged(nameof(Filtros_Conjuntos), before, after); } }

        /// <summary>
        /// Nullable.Equals treats two nulls as equal and a null against a value as different. When
        /// both are present it defers to TamanhoJanela's own Equals. Null means no window size has
        /// been stored yet.
        /// </summary>
        TamanhoJanela? _filtrosTamanhoJanela = null; public TamanhoJanela? Filtros_TamanhoJanela { get => _filtrosTamanhoJanela; set { if (Nullable.Equals(_filtrosTamanhoJanela, value)) return; var before = Filtros_TamanhoJanela; _filtrosTamanhoJanela = value; var after = Filtros_TamanhoJanela; OnPropertyChanged(nameof(Filtros_TamanhoJanela), before, after); } }

        /// <summary>
        /// The day, week and month comparisons default to SemanaAnterior, the eTipoComparacaoSemana
        /// member whose value is 0, and MesAnteriorParcial.
        /// </summary>
        eTipoComparacaoDia _resumoDiaTipoComparacao = eTipoComparacaoDia.SemanaAnterior; public eTipoComparacaoDia ResumoDia_TipoComparacao { get => _resumoDiaTipoComparacao; set { if (_resumoDiaTipoComparacao == value) return; var before = ResumoDia_TipoComparacao; _resumoDiaTipoComparacao = value; var after = ResumoDia_TipoComparacao; OnPropertyChanged(nameof(ResumoDia_TipoComparacao), before, after); } }

        eTipoComparacaoSemana _resumoSemanaTipoComparacao; public eTipoComparacaoSemana ResumoSemana_TipoComparacao { get => _resumoSemanaTipoComparacao; set { if (_resumoSemanaTipoComparacao == value) return; var before = ResumoSemana_TipoComparacao; _resumoSemanaTipoComparacao = value; var after = ResumoSemana_TipoComparacao; OnPropertyChanged(nameof(ResumoSemana_TipoComparacao), before, after); } }

        eTipoComparacaoMes _resumoMesTipoComparacao = eTipoComparacaoMes.MesAnteriorParcial; public eTipoComparacaoMes ResumoMes_TipoComparacao { get => _resumoMesTipoComparacao; set { if (_resumoMesTipoComparacao == value) return; var before = ResumoMes_TipoComparacao; _resumoMesTipoComparacao = value; var after = ResumoMes_TipoComparacao; OnPropertyChanged(nameof(ResumoMes_TipoComparacao), before, after); } }

        /// <summary>
        /// Has no initializer, so it starts at the member whose value is 0. Meta_Exibir below
        /// behaves the same.
        /// </summary>
        eVisualizacaoMeta _metaVisualizacao; public eVisualizacaoMeta Meta_Visualizacao { get => _metaVisualizacao; set { if (_metaVisualizacao == value) return; var before = Meta_Visualizacao; _metaVisualizacao = value; var after = Meta_Visualizacao; OnPropertyChanged(nameof(Meta_Visualizacao), before, after); } }

        eExibirMeta _metaExibir; public eExibirMeta Meta_Exibir { get => _metaExibir; set { if (_metaExibir == value) return; var before = Meta_Exibir; _metaExibir = value; var after = Meta_Exibir; OnPropertyChanged(nameof(Meta_Exibir), before, after); } }

        /// <summary>
        /// Defaults to 0.
        /// </summary>
        int _bannerAvisoVersaoOculta = 0; public int BannerAviso_Versao_Oculta { get => _bannerAvisoVersaoOculta; set { if (_bannerAvisoVersaoOculta == value) return; var before = BannerAviso_Versao_Oculta; _bannerAvisoVersaoOculta = value; var after = BannerAviso_Versao_Oculta; OnPropertyChanged(nameof(BannerAviso_Versao_Oculta), before, after); } }

        /// <summary>
        /// The map keeps a third, independent set of ABC settings: classify by Valor, with classes
        /// 20, 30 and 50 on the lines below.
        /// </summary>
        eTipoSelecao _mapaABCClassificarPor = eTipoSelecao.Valor; public eTipoSelecao CurvaABC_Mapa_ClassificarPor { get => _mapaABCClassificarPor; set { if (_mapaABCClassificarPor == value) return; var before = CurvaABC_Mapa_ClassificarPor; _mapaABCClassificarPor = value; var after = CurvaABC_Mapa_ClassificarPor; OnPropertyChanged(nameof(CurvaABC_Mapa_ClassificarPor), before, after); } }

        int _mapaABCClasseA = 20, _mapaABCClasseB = 30, _mapaABCClasseC = 50; public int CurvaABC_Mapa_ClasseA { get => _mapaABCClasseA; set { if (_mapaABCClasseA == value) return; var before = CurvaABC_Mapa_ClasseA; _mapaABCClasseA = value; var after = CurvaABC_Mapa_ClasseA; OnPropertyChanged(nameof(CurvaABC_Mapa_ClasseA), before, after); } }

        public int CurvaABC_Mapa_ClasseB { get => _mapaABCClasseB; set { if (_mapaABCClasseB == value) return; var before = CurvaABC_Mapa_ClasseB; _mapaABCClasseB = value; var after = CurvaABC_Mapa_ClasseB; OnPropertyChanged(nameof(CurvaABC_Mapa_ClasseB), before, after); } }

        public int CurvaABC_Mapa_ClasseC { get => _mapaABCClasseC; set { if (_mapaABCClasseC == value) return; var before = CurvaABC_Mapa_ClasseC; _mapaABCClasseC = value; var after = CurvaABC_Mapa_ClasseC; OnPropertyChanged(nameof(CurvaABC_Mapa_ClasseC), before, after); } }

        /// <summary>
        /// The funnel starts at Estado and measures Valor by default.
        /// </summary>
        eTipoSelecao _funilTipoSelecaoInicial = eTipoSelecao.Estado; public eTipoSelecao Funil_TipoSelecaoInicial { get => _funilTipoSelecaoInicial; set { if (_funilTipoSelecaoInicial == value) return; var before = Funil_TipoSelecaoInicial; _funilTipoSelecaoInicial = value; var after = Funil_TipoSelecaoInicial; OnPropertyChanged(nameof(Funil_TipoSelecaoInicial), before, after); } }

        eTipoSelecao _funilValorSelecao = eTipoSelecao.Valor; public eTipoSelecao Funil_ValorSelecao { get => _funilValorSelecao; set { if (_funilValorSelecao == value) return; var before = Funil_ValorSelecao; _funilValorSelecao = value; var after = Funil_ValorSelecao; OnPropertyChanged(nameof(Funil_ValorSelecao), before, after); } }

        /// <summary>
        /// Prefilled with three links: Estado to Cidade, Cliente to Pedido, Pedido to ItemDePedido.
        /// Any other key has no next step here. Json.NET's default ObjectCreationHandling.Auto
        /// reuses this existing dictionary when reading. Entries from the file therefore overwrite
        /// or add to these three, and a default key absent from the file keeps its value.
        /// </summary>
        Dictionary<eTipoSelecao, eTipoSelecao> _funilProximoTipoSelecao = new Dictionary<eTipoSelecao, eTipoSelecao>
        {
            [eTipoSelecao.Estado] = eTipoSelecao.Cidade,
            [eTipoSelecao.Cliente] = eTipoSelecao.Pedido,
            [eTipoSelecao.Pedido] = eTipoSelecao.ItemDePedido
        };
        /// <summary>
        /// Equals compares dictionary references, so editing an entry of the current dictionary
        /// does not mark a change. Only assigning another instance does.
        /// </summary>
        public Dictionary<eTipoSelecao, eTipoSelecao> Funil_ProximoTipoSelecao { get => _funilProximoTipoSelecao; set { if (Equals(_funilProximoTipoSelecao, value)) return; var before = Funil_ProximoTipoSelecao; _funilProximoTipoSelecao = value; var after = Funil_ProximoTipoSelecao; OnPropertyChanged(nameof(Funil_ProximoTipoSelecao), before, after); } }

        /// <summary>
        /// Defaults to 5 orders.
        /// </summary>
        int _frequenciaMinimoPedidos = 5; public int FrequenciaDeCompras_MinimoPedidos { get => _frequenciaMinimoPedidos; set { if (_frequenciaMinimoPedidos == value) return; var before = FrequenciaDeCompras_MinimoPedidos; _frequenciaMinimoPedidos = value; var after = FrequenciaDeCompras_MinimoPedidos; OnPropertyChanged(nameof(FrequenciaDeCompras_MinimoPedidos), before, after); } }

        /// <summary>
        /// Defaults to 10. decimal equality compares value regardless of scale, so assigning 10.00m
        /// over 10 is treated as no change.
        /// </summary>
        decimal _frequenciaValorMinimoDia = 10; public decimal FrequenciaDeCompras_ValorMinimoDia { get => _frequenciaValorMinimoDia; set { if (_frequenciaValorMinimoDia == value) return; var before = FrequenciaDeCompras_ValorMinimoDia; _frequenciaValorMinimoDia = value; var after = FrequenciaDeCompras_ValorMinimoDia; OnPropertyChanged(nameof(FrequenciaDeCompras_ValorMinimoDia), before, after); } }

        /// <summary>
        /// The client panel starts hidden and the settings panel below starts visible.
        /// </summary>
        bool _frequenciaPainelClienteVisivel = false; public bool FrequenciaDeCompras_PainelClienteVisivel { get => _frequenciaPainelClienteVisivel; set { if (_frequenciaPainelClienteVisivel == value) return; var before = FrequenciaDeCompras_PainelClienteVisivel; _frequenciaPainelClienteVisivel = value; var after = FrequenciaDeCompras_PainelClienteVisivel; OnPropertyChanged(nameof(FrequenciaDeCompras_PainelClienteVisivel), before, after); } }

        bool _frequenciaPainelConfiguracoesVisivel = true; public bool FrequenciaDeCompras_PainelConfiguracoesVisivel { get => _frequenciaPainelConfiguracoesVisivel; set { if (_frequenciaPainelConfiguracoesVisivel == value) return; var before = FrequenciaDeCompras_PainelConfiguracoesVisivel; _frequenciaPainelConfiguracoesVisivel = value; var after = FrequenciaDeCompras_PainelConfiguracoesVisivel; OnPropertyChanged(nameof(FrequenciaDeCompras_PainelConfiguracoesVisivel), before, after); } }

        /// <summary>
        /// Starts as string.Empty rather than null, so an instance built without this key holds an
        /// empty string. Assigning null afterwards differs from "" under string.Equals and marks a
        /// change.
        /// </summary>
        string _ultimoRepresentanteSelecionado = string.Empty; public string Representantes_UltimoRepresentanteSelecionado { get => _ultimoRepresentanteSelecionado; set { if (string.Equals(_ultimoRepresentanteSelecionado, value)) return; var before = Representantes_UltimoRepresentanteSelecionado; _ultimoRepresentanteSelecionado = value; var after = Representantes_UltimoRepresentanteSelecionado; OnPropertyChanged(nameof(Representantes_UltimoRepresentanteSelecionado), before, after); } }

        /// <summary>
        /// Starts true, so the information panel is shown until the user hides it.
        /// </summary>
        bool _atendimentosPainelInformacoesVisivel = true; public bool Atendimentos_PainelInformacoesVisivel { get => _atendimentosPainelInformacoesVisivel; set { if (_atendimentosPainelInformacoesVisivel == value) return; var before = Atendimentos_PainelInformacoesVisivel; _atendimentosPainelInformacoesVisivel = value; var after = Atendimentos_PainelInformacoesVisivel; OnPropertyChanged(nameof(Atendimentos_PainelInformacoesVisivel), before, after); } }

        #endregion

        #region Salvar

        /// <summary>
        /// The only path in this class that returns a ready instance. It reads the whole file and
        /// lets Json.NET fill a new object: field defaults first, then the file's values through
        /// the setters. It then sets _iniciado so later changes are tracked. Exceptions from
        /// reading the file or from malformed JSON are not caught here and reach the caller.
        /// </summary>
        public static Preferencias LoadPreferencias()
        {
            // With no file yet, the method falls through to a default instance.
            if (File.Exists(_caminhoPreferencias))
            {
                // Json.NET maps JSON keys to properties by name. Keys with no matching property
                // are skipped, and properties missing from the file keep their field defaults.
                var preferencias = JsonConvert.DeserializeObject<Preferencias>(File.ReadAllText(_caminhoPreferencias));
                // DeserializeObject returns null for empty text and for the literal null, so such
                // a file also produces a default instance.
                if (preferencias is null)
                    return new Preferencias { _iniciado = true };

                // Set after deserialization, not before, so the setter calls made while reading
                // did not mark the instance modified. A password that failed to decrypt has
                // already set _modificado directly, and that flag survives this step.
                preferencias._iniciado = true;
                return preferencias;
            }

            // The new instance holds only the field initializers. _modificado stays false, so
            // starting up does not create the file; Salvar writes nothing until some property
            // actually changes.
            var novasPreferencias = new Preferencias();
            novasPreferencias._iniciado = true;
            return novasPreferencias;
        }

        /// <summary>
        /// Writes the full current state over the file, but only after a change made once loading
        /// finished. Calls with nothing changed return at once, so callers can invoke it often.
        /// </summary>
        public void Salvar()
        {
            // Two checks: _modificado skips state that has not changed, and _iniciado keeps an
            // instance that never went through LoadPreferencias from being written.
            if (!_modificado || !_iniciado)
                return;

            // Everything inside the try, serialization included, is covered by an empty catch, so
            // Salvar never throws to its caller and a failure leaves no log entry.
            try
            {
                // Cleared before serializing. A property set while the JSON is being built sets
                // the flag again, so that change is written by the next call.
                _modificado = false;

                // Formatting.None writes compact JSON with no indentation or line breaks.
                Formatting formatting = Formatting.None;
                // Serializes the public properties plus SenhaProtegida, whose getter encrypts the
                // password at this moment. Senha itself is skipped because of [JsonIgnore].
                var json = JsonConvert.SerializeObject(this, formatting);

                // The lock covers only the write, so two Salvar calls on this instance cannot
                // write the file at the same time. Serialization runs outside the lock.
                lock (this)
                {
                    // Replaces the whole file. The Cyreren\Mapas folder under AppData must
                    // already exist, because nothing here creates it. Any exception thrown here is
                    // swallowed by the catch below.
                    File.WriteAllText(_caminhoPreferencias, json);
                }

                // Logged only after the write returns. Any exception skips this line.
                Serilog.Log.Information("[Salvar preferências]: Sucesso");
            }
            catch { }
        }

        #endregion
    }
}
