/*
 * Describes the user's remembered choices, one settable property for each choice plus Salvar.
 * Regions group the properties by the program's modules. Most values are enum selections, open or
 * visible flags for panels and menus, numeric limits, and a few lists and a dictionary. Several
 * property types come from view namespaces, so those view enums are part of this contract. Nothing
 * here orders calls, so a value changed through a setter and the disk write done by Salvar are
 * separate steps.
 */
using Cyreren.Services.Model;
using ValraRen.Model;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Services;

/// <summary>
/// Interface para acesso às preferências do usuário
/// </summary>
public interface IPreferencias
{
    /// <summary>
    /// Salva as preferências em disco
    /// </summary>
    void Salvar();

    /// <summary>
    /// Obter ou definir o módulo principal selecionado pelo usuário
    /// </summary>
    eModulo ModuloPrincipal { get; set; }
    /// <summary>
    /// Última versão que se tem acesso em documentação e que foi aberta pelo usuário
    /// </summary>
    string UltimaVersaoAberta { get; set; }
    /// <summary>
    /// Indica se deve considerar participar dos testes do programa
    /// </summary>
    bool ProgramaBeta { get; set; }
    /// <summary>
    /// This flag has no summary, and its effect lies entirely in the code that reads it.
    /// </summary>
    bool DesconsiderarDevolucoes { get; set; }

    /// <summary>
    /// Indica se a última execução do programa foi encerrada com sucesso
    /// </summary>
    bool Encerrado_Com_Sucesso { get; set; }

    /// <summary>
    /// Indica se o programa deve usar o tema Claro, escuro ou deixar o Windows escolher
    /// </summary>
    eConfiguracaoTema ConfiguracaoTema { get; set; }

    #region Login

    /// <summary>
    /// Obter ou definir o login da licença
    /// </summary>
    string Login { get; set; }
    /// <summary>
    /// Obter ou definir a senha da licença
    /// </summary>
    string Senha { get; set; }
    /// <summary>
    /// Indica se deve persistir a senha do usuário
    /// </summary>
    bool SalvarSenha { get; set; }

    #endregion

    #region Emails

    /// <summary>
    /// Obter ou definir o nome do remetente de upload de dados 
    /// </summary>
    string? Email_NomeRemetente { get; set; }
    /// <summary>
    /// Obter ou definir o e-mail remetente do upload de dados
    /// </summary>
    string? Email_EmailRemetente { get; set; }

    #endregion

    #region Menus

    /// <summary>
    /// Indica se o menu lateral está fixado na tela
    /// </summary>
    bool MenuFixado { get; set; }
    /// <summary>
    /// Each of these flags records whether one side-menu group is open, independent of MenuFixado
    /// above.
    /// </summary>
    bool MenuResumoDeVendasAberto { get; set; }
    bool MenuDesempenhoAberto { get; set; }
    bool MenuEvolucaoAberto { get; set; }
    bool MenuMapasAberto { get; set; }
    bool MenuRepresentantesAberto { get; set; }
    bool MenuVendasHistoricoAberto { get; set; }
    bool MenuVendasAnaliseAberto { get; set; }
    bool MenuClientesAnaliseAberto { get; set; }
    bool MenuClientesAberturasEPerdasAberto { get; set; }
    bool MenuClientesComportamentoAberto { get; set; }

    #endregion

    #region Módulos de vendas

    #region Histórico e KPIs

    /// <summary>
    /// Obter ou definir o tipo de gráfico do módulo de Histórico e KPIs
    /// </summary>
    eTipoSelecao Desempenho_HistoricoEKPIs_TipoGrafico { get; set; }
    /// <summary>
    /// Obter ou definir os códigos dos tipos de tempo mais usados
    /// </summary>
    List<TipoTempo> Desempenho_HistoricoEKPIs_TiposMaisUsados { get; set; }

    #endregion

    #region Relatório de vendas

    /// <summary>
    /// Sales report choices: the search type, plus flags for showing percentages and the details
    /// panel.
    /// </summary>
    eTipoSelecao Desempenho_RelatorioDeVendas_TipoPesquisa { get; set; }
    bool Desempenho_RelatorioDeVendas_ExibePercentuais { get; set; }
    bool Desempenho_RelatorioDeVendas_ExibePainelDetalhes { get; set; }
    #endregion

    #region Ranking
    /// <summary>
    /// Ranking settings: search and value selection types, an int item count for the chart, and a
    /// legend style taken from the ranking chart view.
    /// </summary>
    eTipoSelecao Desempenho_Ranking_TipoPesquisa { get; set; }
    eTipoSelecao Desempenho_Ranking_TipoValor { get; set; }
    int Desempenho_Ranking_Quantidade_Itens_Grafico { get; set; }
    Views.Modulos.Desempenho.Ranking.Grafico.eLegendaGrafico Desempenho_Ranking_Legenda_Grafico { get; set; }

    #endregion

    #region Tabela dinâmica
    /// <summary>
    /// Pivot table settings: row, column and value are each a separate selection type, plus a flag
    /// for panel visibility.
    /// </summary>
    eTipoSelecao Desempenho_TabelaDinamica_TipoLinha { get; set; }
    eTipoSelecao Desempenho_TabelaDinamica_TipoColuna { get; set; }
    eTipoSelecao Desempenho_TabelaDinamica_TipoValor { get; set; }
    bool Desempenho_TabelaDinamica_PainelVisivel { get; set; }
    #endregion
    #endregion

    #region Evolução

    #region Evolução no tempo
    /// <summary>
    /// Evolução no tempo settings: search and value selections, and a chart type from the evolution
    /// view. They also include a double chart proportion with no stated range, and a most-used
    /// time-type list kept apart from the Histórico e KPIs list.
    /// </summary>
    eTipoSelecao Evolucao_RelatorioPeriodo_TipoPesquisa { get; set; }
    eTipoSelecao Evolucao_RelatorioPeriodo_ValorPesquisa { get; set; }
    Views.Modulos.Historico.EvolucaoVendas.eTipoGrafico Evolucao_RelatorioPeriodo_TipoGrafico { get; set; }
    double Evolucao_RelatorioPeriodo_ProporcaoGrafico { get; set; }
    List<TipoTempo> Evolucao_RelatorioPeriodo_TiposMaisUsados { get; set; }
    #endregion

    #region Linha do tempo
    /// <summary>
    /// Linha do tempo settings: what to show, the period and the total as selection types, the
    /// comparison mode from eTipoEvolucao, and an int item count for the chart.
    /// </summary>
    eTipoSelecao Evolucao_LinhaDoTempo_Exibir { get; set; }
    eTipoSelecao Evolucao_LinhaDoTempo_Periodo { get; set; }
    eTipoSelecao Evolucao_LinhaDoTempo_Total { get; set; }
    eTipoEvolucao Evolucao_LinhaDoTempo_TipoEvolucao { get; set; }
    bool Evolucao_LinhaDoTempo_TotaisSempreVisiveis { get; set; }
    int Evolucao_LinhaDoTempo_QuantidadeItensGrafico { get; set; }
    #endregion

    #region Comparação de período
    /// <summary>
    /// Comparação de período keeps its own type and value selections, separate from the other
    /// evolution modules.
    /// </summary>
    eTipoSelecao Evolucao_ComparacaoPeriodos_Tipo { get; set; }
    eTipoSelecao Evolucao_ComparacaoPeriodos_Valor { get; set; }
    #endregion
    
    #endregion

    #region Atividade

    /// <summary>
    /// Month counts for the inativo, quase inativo and novo activity classes. Each has its own
    /// setter, so any relation between the three is kept by the code that sets them.
    /// </summary>
    int Atividade_MesesInativo { get; set; }
    int Atividade_MesesQuaseInativo { get; set; }
    int Atividade_MesesNovo { get; set; }

    /// <summary>
    /// Element shown by the activity map. eElementoAtividade starts at 1, so 0 matches neither
    /// Cliente nor Cidade.
    /// </summary>
    eElementoAtividade Atividade_Mapa_Tipo { get; set; }

    #region Mapa de calor

    eTipoSelecao Desempenho_Mapa_Calor_Tipo { get; set; }

    #endregion

    #region Curva ABC

    /// <summary>
    /// Map ABC settings: the classification measure and three class values. The report keeps its
    /// own separate set below, so changing one set leaves the other as it is.
    /// </summary>
    eTipoSelecao CurvaABC_Mapa_ClassificarPor { get; set; }
    int CurvaABC_Mapa_ClasseA { get; set; }
    int CurvaABC_Mapa_ClasseB { get; set; }
    int CurvaABC_Mapa_ClasseC { get; set; }

    #endregion

    #region Funil de clientes
    /// <summary>
    /// Funnel settings: the starting selection type, the value type, and a map from each selection
    /// type to the one after it.
    /// </summary>
    eTipoSelecao Funil_TipoSelecaoInicial { get; set; }
    eTipoSelecao Funil_ValorSelecao { get; set; }
    Dictionary<eTipoSelecao, eTipoSelecao> Funil_ProximoTipoSelecao { get; set; }
    #endregion

    #region Frequência de Compras
    /// <summary>
    /// Purchase frequency settings: a minimum order count as an int, a minimum daily value as a
    /// decimal, and two panel flags.
    /// </summary>
    int FrequenciaDeCompras_MinimoPedidos { get; set; }
    decimal FrequenciaDeCompras_ValorMinimoDia { get; set; }
    bool FrequenciaDeCompras_PainelClienteVisivel { get; set; }
    bool FrequenciaDeCompras_PainelConfiguracoesVisivel { get; set; }
    #endregion

    #region Representantes

    /// <summary>
    /// Last selected representative, kept as a string.
    /// </summary>
    string Representantes_UltimoRepresentanteSelecionado { get; set; }
    #endregion

    #region Lista de atendimentos

    bool Atendimentos_PainelInformacoesVisivel { get; set; }

    #endregion

    #region Módulo de Atividade

    #region Composição da Carteira

    /// <summary>
    /// Composição da Carteira settings: a report type from the activity view, plus flags for the
    /// client panel and percentages.
    /// </summary>
    Views.Modulos.Clientes.Atividade.eTipoRelatorio Atividade_ComposicaoCarteira_TipoRelatorio { get; set; }
    bool Atividade_ComposicaoCarteira_PainelClienteVisivel { get; set; }
    bool Atividade_ComposicaoCarteira_ExibirPercentuais { get; set; }
    #endregion

    #region Histórico de Atividades

    /// <summary>
    /// Histórico de Atividades settings: a view mode from its own view enum and two panel flags.
    /// </summary>
    Views.Modulos.AberturasEPerdas.HistoricoAtividade.eVisualizacaoHistoricoAtividade Atividade_Historico_Visualizacao { get; set; }
    bool Atividade_Historico_PainelConfiguracoesVisivel { get; set; }
    bool Atividade_Historico_PainelClientesVisivel { get; set; }
    #endregion

    #region Aberturas de Clientes
    /// <summary>
    /// Aberturas de Clientes settings: the element and the period, each as a selection type.
    /// </summary>
    eTipoSelecao Atividade_AberturaClientes_Elemento { get; set; }
    eTipoSelecao Atividade_AberturaClientes_Periodo { get; set; }
    #endregion

    #region Movimentação

    #region Total de Aberturas

    /// <summary>
    /// Total de Aberturas settings: a selection type plus an int month count for fidelização.
    /// </summary>
    eTipoSelecao Atividade_TotalAberturas_Tipo { get; set; }
    int Atividade_TotalAberturas_MesesFidelizacao { get; set; }

    #endregion

    #region Aberturas e Perdas

    eTipoSelecao Atividade_Movimentacao_Periodo { get; set; }

    #endregion

    #endregion

    #endregion

    #region Módulo de Curva ABC

    /// <summary>
    /// Curva ABC report settings: a grouping from the report view, display flags, a classification
    /// measure, and three class values independent of the CurvaABC_Mapa_ set.
    /// </summary>
    Views.Modulos.Clientes.CurvaABC.eAgrupamentoRelatorioCurvaABC CurvaABC_Relatorio_Agrupamento { get; set; }
    bool CurvaABC_Relatorio_ExibirPercentual { get; set; }
    bool CurvaABC_Relatorio_PainelClienteVisivel { get; set; }
    eTipoSelecao CurvaABC_Relatorio_ClassificarPor { get; set; }
    int CurvaABC_Relatorio_ClasseA { get; set; }
    int CurvaABC_Relatorio_ClasseB { get; set; }
    int CurvaABC_Relatorio_ClasseC { get; set; }
    #endregion

    #region Módulo de Avaliação

    bool Avaliacao_PainelVisivel { get; set; }
    #endregion

    #region Módulo de Clientes

    /// <summary>
    /// The global:: qualifier resolves this from the root Views namespace. Without it, Views would
    /// resolve to ValraRen.Views, as it does for the other members here.
    /// </summary>
    global::Views.Modulos.Clientes.Clientes.eTipoAbaCliente Cliente_AbaInicial { get; set; }
    /// <summary>
    /// This uses eTipo, the type of IElemento.TipoBanco, rather than eTipoSelecao.
    /// </summary>
    eTipo Cliente_MaisComprados_TipoInicial { get; set; }
    bool Cliente_ProdutosRecomendados_ExibirProdutosJaAdquiridos { get; set; }
    bool Cliente_MaisComprados_ExibirItensSemCompras { get; set; }

    #endregion

    #region Risco De Perda

    /// <summary>
    /// The two Risco de Perda panel flags are independent, so either panel can be shown alone.
    /// </summary>
    bool RiscoDePerda_PainelClienteVisivel { get; set; }

    bool RiscoDePerda_PainelAtividadeVisivel { get; set; }

    #endregion

    #region Painéis de clientes

    #region Lateral
    /// <summary>
    /// Side panel search bookkeeping: an int count and the DateTime of the last query. How the two
    /// relate is left to the code that sets them.
    /// </summary>
    int PainelCliente_PesquisasDisponiveis { get; set; }
    DateTime PainelCliente_UltimaConsultaRealizada { get; set; }

    #endregion

    #region Painel de pesquisa
    /// <summary>
    /// Each flag records whether one section of the client search panel is open.
    /// </summary>
    bool PainelCliente_VisaoGeral_Aberto { get; set; }
    bool PainelCliente_UltimaCompra_Aberto { get; set; }
    bool PainelCliente_Informacoes_Aberto { get; set; }
    bool PainelCliente_Contato_Aberto { get; set; }
    bool PainelCliente_ValoresTotais_Aberto { get; set; }

    #endregion

    #endregion

    #region Painel de Filtro

    /// <summary>
    /// Saved filter sets, plus an optional window size. Filtros_TamanhoJanela is nullable, so
    /// readers must handle a missing size.
    /// </summary>
    List<ConjuntoFiltros> Filtros_Conjuntos { get; set; }
    TamanhoJanela? Filtros_TamanhoJanela { get; set; }
    #endregion


    #endregion

    #region Módulos de acompanhamento

    /// <summary>
    /// Comparison modes for the day, week and month summaries. Each comes from its own view enum,
    /// so the three can differ.
    /// </summary>
    Views.Modulos.Acompanhamento.Dia.TipoComparacao.eTipoComparacaoDia ResumoDia_TipoComparacao { get; set; }
    Views.Modulos.Acompanhamento.Semana.TipoComparacao.eTipoComparacaoSemana ResumoSemana_TipoComparacao { get; set; }
    Views.Modulos.Acompanhamento.Mes.TipoComparacao.eTipoComparacaoMes ResumoMes_TipoComparacao { get; set; }

    /// <summary>
    /// Display mode for the Metas module, and which goals it shows.
    /// </summary>
    Views.Modulos.Acompanhamento.Metas.eVisualizacaoMeta Meta_Visualizacao { get; set; }
    Views.Modulos.Acompanhamento.Metas.eExibirMeta Meta_Exibir { get; set; }

    #endregion

    /// <summary>
    /// Banner notice version, kept as an int so comparisons with it are numeric.
    /// </summary>
    int BannerAviso_Versao_Oculta { get; set; }
}
