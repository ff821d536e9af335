Imports Cyreren.Core.Seguranca


''' <summary>
''' Every Public member of a Module is one process-wide copy that any form can read or overwrite
''' without qualifying it. A value left by one analysis screen is what the next screen sees until
''' something resets it. Nothing here is synchronized, so access from a background thread races with
''' the UI thread.
''' </summary>
Module ModuloGlobal
    'CONTROLE DE FUNCIONALIDADES DO SOFTWARE
    Public PermiteVisualizarValor As Boolean = True
    ''' <summary>
    ''' These permission flags start as True, so a feature stays available unless code clears its
    ''' flag after startup.
    ''' </summary>
    Public PermiteVisualizarRentabilidade As Boolean = True
    Public PermiteVisualizarValor1 As Boolean = True
    Public PermiteVisualizarValor2 As Boolean = True
    Public PermiteVisualizarValor3 As Boolean = True
    Public PermiteVisualizarValor4 As Boolean = True
    Public PermiteVisualizarValor5 As Boolean = True
    Public PermiteExportar As Boolean = True

    ''' <summary>
    ''' Public Const values are copied into every assembly that references them when it is compiled,
    ''' so changing one needs those assemblies rebuilt as well.
    ''' </summary>
    Public Const REGISTROS_BANCO_DEMONSTRACAO As Integer = 21094
    Public Const VERSAO_BANCO = 3

    'REsso não deveria ser publico por que deve ser acessado através da classe ModoDemonstração, pois tem uma regra ai
    Public objConfiguracao As Cyreren.Analises.Model.Configuracao
    Public pastaPadrao As String
    Public pastaPadraoCyreren As String
    Public Usuario As Cyreren.Core.Seguranca.Usuario
    Public Seguranca As Cyreren.Core.Seguranca.Seguranca

    'FONTE PADRAO PARA OS GRAFICOS
    Public Const TAMANHO_FONTE_GRAFICO = 9

    'VARIAVEL PUBLICA PARA MANIPULAR CONSULTAS AO BANCO
    Public Tipos As List(Of Cyreren.Core.Model.Tipo)
    Public FormularioAtual As String
    Public CaminhoBanco As String
    Public StringConexao As String
    ''' <summary>
    ''' One SQL text buffer shared by every screen. Whatever sets it should run the query before
    ''' calling any other code that may also set it.
    ''' </summary>
    Public strSql As String
    Public Contando As Integer
    Public R3Contando As Integer
    Public Modulo As Short
    Public Tipo As String
    ''' <summary>
    ''' A single shared connection reference, Nothing until assigned.
    ''' </summary>
    Public Banco As Cyreren.Core.Data.iConexao

    'Declarando variaveis para datas
    Public DataInicial As String   'Armazena a data inicial da consulta de dados - Formato Normal - 1 / 1 / 1000
    ''' <summary>
    ''' This and the other period fields here are text, so comparing two of them compares strings,
    ''' not dates. Converting them with CDate or Date.Parse follows the current culture's day and
    ''' month order.
    ''' </summary>
    Public DataFinal As String   'Armazena a data final da consulta de dados - Formato Normal - 1 / 1 / 1000
    Public DataAnteriorInicial As String 'Armazena a data inicial do período anterior
    Public DataAnteriorFinal As String 'Armazena a data final do período anterior

    'VARIÁVEL UTILIZADA PARA ATRIBUIR A STRING DO HELP DOS CMAPOS
    Public ListHelpDescr As String

    Public RgrdAtivo As Integer

    'VARIAVEIS UTILIZADAS PARA BUSCAR ESTATISTICAS ESPECIFICAS
    Public R3Elemento() As String
    ''' <summary>
    ''' Arrays declared with empty parentheses, here and throughout the module, are Nothing until
    ''' ReDim gives them a size. Reading Length or an element before that throws
    ''' NullReferenceException, and UBound throws ArgumentNullException.
    ''' </summary>
    Public R3Valor() As Double
    Public R3Rentab() As Double
    Public R3Quant() As Double
    Public R3Litros() As Double
    Public R3Quilos() As Double
    Public R3Metros() As Double
    ''' <summary>
    ''' A Date field that was never assigned holds DateTime.MinValue, not Nothing, so an unset
    ''' period cannot be detected with an Is Nothing test.
    ''' </summary>
    Public xDataInicio As Date '28/08/2001
    Public xDataFim As Date '29/08/2001
    Public cLinha As Integer

    ''' <summary>
    ''' ToArgb packs alpha, red, green and blue into one Integer, with alpha in the top byte. With
    ''' alpha 0 the result equals the bare RGB value, for example red is &amp;H00FF0000 = 16711680.
    ''' Each _TRANSPARENTE twin differs only in that top byte, 80 = &amp;H50, giving &amp;H50FF0000
    ''' = 1358888960 for red. These are fields rather than Const because Color.FromArgb is not a
    ''' constant expression, which also means they can be reassigned at run time.
    ''' </summary>
    Public COR_GRAFICO_VERMELHO As Integer = Color.FromArgb(0, 255, 0, 0).ToArgb()
    Public COR_GRAFICO_VERMELHO_TRANSPARENTE As Integer = Color.FromArgb(80, 255, 0, 0).ToArgb()
    Public COR_GRAFICO_AZUL As Integer = Color.FromArgb(0, 52, 152, 219).ToArgb()
    Public COR_GRAFICO_AZUL_TRANSPARENTE As Integer = Color.FromArgb(80, 52, 152, 219).ToArgb()
    Public COR_GRAFICO_AMARELO As Integer = Color.FromArgb(0, 210, 210, 0).ToArgb()
    Public COR_GRAFICO_AMARELO_TRANSPARENTE As Integer = Color.FromArgb(80, 210, 210, 0).ToArgb()
    Public COR_GRAFICO_VERDE As Integer = Color.FromArgb(0, 0, 255, 0).ToArgb()
    Public COR_GRAFICO_VERDE_TRANSPARENTE As Integer = Color.FromArgb(80, 0, 255, 0).ToArgb()

    ''' <summary>
    ''' Numpoints is declared further down with no initializer, so it is 0 when this runs. Values
    ''' therefore starts as one row of three columns, (0 To 0, 0 To 2). Later changes to Numpoints
    ''' do not resize it; it has to be ReDim'd.
    ''' </summary>
    Public Values(Numpoints, 2) As String
    ''' <summary>
    ''' Each of these starts as one row by four columns. ReDim Preserve can only change the last
    ''' dimension, so adding rows while keeping the contents means copying into a new array, and
    ''' ReDim without Preserve clears everything. The same limit applies to Conq_Grafico, one row by
    ''' 23 columns, and Conq_SimNao, 2 × 241 = 482 Short values.
    ''' </summary>
    Public ValuesV(0, 3) As String
    Public ValuesVI(0, 3) As Double
    Public ValuesR(0, 3) As String
    Public ValuesRI(0, 3) As Double

    'Declarando Matrizes com Grande Numero de Registros!
    Public Conq_Grafico(0, 22) As Double

    'Matriz para armazenar os dados de SIM ou NÃO das datas de compras do cliente.
    'Utilizada As Strings que transformem as datas em numero.
    Public Conq_SimNao(1, 240) As Short

    Public CMesI As Integer
    Public CMesF As Integer
    Public CAnoI As Integer
    Public CAnoF As Integer

    'Matriz Conquista
    Public Conq_ESCALA() As String
    Public Conq_ESCALA2() As String
    Public Conq_DESCR() As String
    Public Conq_Valor() As Double
    Public Conq_Rentab() As Double
    Public Conq_Quant() As Double
    Public Conq_QuantLT() As Double
    Public Conq_QuantKG() As Double
    Public Conq_QuantMT() As Double

    Public Conq_DatasTodas() As String
    Public yConquista_ContaDatasTodas As Integer
    Public yConquista_ContaDatasPeriodo As Integer
    Public Conq_DatasPeriodo() As String
    Public Conq_DatasPeriodoAlfa() As String
    Public Conq_Quebra() As String
    Public Conq_QuebraDescr() As String
    Public Conq_QuebraStatusFoco() As Short
    Public Conq_QuebraStatusFocoValor() As Double
    Public Conq_QuebraStatusFocoRentab() As Double
    Public Conq_QuebraStatusFocoQuant() As Double
    Public Conq_QuebraStatusFocoQuantLT() As Double
    Public Conq_QuebraStatusFocoQuantKG() As Double
    Public Conq_QuebraStatusFocoQuantMT() As Double

    'Matriz Frequencia
    Public Frq3_EscalaEle() As String
    Public Frq3_PadraoIntervaloDias() As Integer
    Public Frq3_NumCompras() As Integer
    Public Frq3_PadraoIntervaloValor() As Double
    Public Frq3_PadraoIntervaloRentab() As Double
    Public Frq3_PadraoIntervaloQuant() As Double
    Public Frq3_PadraoIntervaloLitros() As Double
    Public Frq3_PadraoIntervaloQuilos() As Double
    Public Frq3_PadraoIntervaloMetros() As Double
    Public Frq3_UltimaVendaNumDias() As Integer
    ''' <summary>
    ''' After ReDim every element here is DateTime.MinValue until it is filled.
    ''' </summary>
    Public Frq3_UltimaData() As Date
    ''' <summary>
    ''' Decimal, unlike the Double arrays beside it. In an expression that mixes the two, the
    ''' Decimal is converted to Double, so the result carries Double rounding.
    ''' </summary>
    Public Frq3_UltimaVendaValor() As Decimal
    Public Frq3_UltimaVendaRentab() As Decimal
    Public Frq3_UltimaVendaQuant() As Double
    Public Frq3_UltimaVendaLitros() As Double
    Public Frq3_UltimaVendaQuilos() As Double
    Public Frq3_UltimaVendaMetros() As Double

    'Matriz Frequencia
    Public TendenciaValores() As Double
    Public TendenciaRentabilidades() As Double
    ''' <summary>
    ''' Integer, while its neighbours are Double. A fractional quantity stored here is converted
    ''' with round-half-to-even, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Public TendenciaQuantidades() As Integer
    Public TendenciaLitros() As Double
    Public TendenciaQuilos() As Double
    Public TendenciaMetros() As Double

    'VARIAVEL UTILIZADA PARA ZERAR AS MATRIZES DA MEMORIA
    Public IndMatriz As Integer
    Public IndMatriz2 As Integer
    ''' <summary>
    ''' These counters are module-wide. A routine that loops on i, i1 or IndMatriz must not call
    ''' another routine that uses the same counter, or the outer loop's position is overwritten when
    ''' that call returns.
    ''' </summary>
    Public i As Integer
    Public i1 As Integer

    'Coleção de Comparação Descendente Descritivo
    Public ComparacaoPrimeiroDataNumerico() As Integer
    Public ComparacaoPrimeiroDataTexto() As String
    Public ComparacaoPrimeiroValorTotal() As Double
    Public ComparacaoPrimeiroRentabilidadeTotal() As Double
    Public ComparacaoPrimeiroQuantidadeTotal() As Double
    Public ComparacaoPrimeiroLitrosTotal() As Double
    Public ComparacaoPrimeiroQuilosTotal() As Double
    Public ComparacaoPrimeiroMetrosTotal() As Double

    Public ComparacaoSegundoDataNumerico() As Integer
    Public ComparacaoSegundoDataTexto() As String
    Public ComparacaoSegundoValorTotal() As Double
    Public ComparacaoSegundoRentabilidadeTotal() As Double
    Public ComparacaoSegundoQuantidadeTotal() As Double
    Public ComparacaoSegundoLitrosTotal() As Double
    Public ComparacaoSegundoQuilosTotal() As Double
    Public ComparacaoSegundoMetrosTotal() As Double

    'Participação Primeira Coleção
    Public Prt1_Escala1() As Integer
    Public Prt1_Escala2() As String
    Public Prt1_Valor() As Double
    Public Prt1_Rentab() As Double
    Public Prt1_Quant() As Double
    Public Prt1_QuantLT() As Double
    Public Prt1_QuantKG() As Double
    Public Prt1_QuantMT() As Double

    'Participação Segunda Coleção
    Public Prt2_Escala1() As Integer
    Public Prt2_Escala2() As String
    Public Prt2_Valor() As Double
    Public Prt2_Rentab() As Double
    Public Prt2_Quant() As Double
    Public Prt2_QuantLT() As Double
    Public Prt2_QuantKG() As Double
    Public Prt2_QuantMT() As Double

    'Matriz de Fotografe
    Public Fto_Valor_Atu() As Double
    Public Fto_Valor_Ant() As Double
    Public Fto_Valor_Per() As Double
    Public Fto_Valor_Var() As Double
    Public Fto_Rentab_Atu() As Double
    Public Fto_Rentab_Ant() As Double
    Public Fto_Rentab_Per() As Double
    Public Fto_Rentab_Var() As Double
    Public Fto_Quant_Atu() As Double
    Public Fto_Quant_Ant() As Double
    Public Fto_Quant_Per() As Double
    Public Fto_Quant_Var() As Double
    Public Fto_QuantLT_Atu() As Double
    Public Fto_QuantLT_Ant() As Double
    Public Fto_QuantLT_Per() As Double
    Public Fto_QuantLT_Var() As Double
    Public Fto_QuantKG_Atu() As Double
    Public Fto_QuantKG_Ant() As Double
    Public Fto_QuantKG_Per() As Double
    Public Fto_QuantKG_Var() As Double
    Public Fto_QuantMT_Atu() As Double
    Public Fto_QuantMT_Ant() As Double
    Public Fto_QuantMT_Per() As Double
    Public Fto_QuantMT_Var() As Double

    Public Fto_Descricao() As String

    ''' <summary>
    ''' Changing Numpoints resizes nothing. The Inv_ arrays below stay Nothing, or keep their old
    ''' size, until they are ReDim'd with the new count. Values above was sized while this was still
    ''' 0.
    ''' </summary>
    Public Numpoints As Integer
    'Declarando Matrizes dimensionadas pelo Numero de Pontos do Grafico
    Public Inv_Valor2() As Double
    Public Inv_Valor21() As Double
    Public Inv_Quant2() As Double
    Public Inv_Quant22() As Double
    Public Inv_QuantLT2() As Double
    Public Inv_QuantLT22() As Double
    Public Inv_QuantKG2() As Double
    Public Inv_QuantKG22() As Double
    Public Inv_QuantMT2() As Double
    Public Inv_QuantMT22() As Double
    Public Inv_Valor22() As Double
    Public Inv_Escala2() As Integer
    Public Inv_Escala21() As String
    Public Inv2_Valor2() As Double
    Public Inv2_Quant2() As Double
    Public Inv2_QuantLT2() As Double
    Public Inv2_QuantKG2() As Double
    Public Inv2_QuantMT2() As Double
    Public Inv2_Valor22() As Double
    Public Inv2_Escala2() As Integer
    Public Inv2_Escala21() As String
    Public Inv2_Elemento() As String
    Public Inv2_Descricao() As String

    'Declarando Matrizes QUANTO EQUIVALE A QUANTO
    Public QeQ_Quantidade2() As Double
    Public QeQ_Valor2() As Double
    Public QeQ_Rentab2() As Double
    Public QeQ_QuantLT2() As Double
    Public QeQ_QuantKG2() As Double
    Public QeQ_QuantMT2() As Double

    Public QeQ_QTVM() As Double
    Public QeQ_QTRM() As Double
    Public QeQ_LTVM() As Double
    Public QeQ_LTRM() As Double
    Public QeQ_QLVM() As Double
    Public QeQ_QLRM() As Double
    Public QeQ_MTVM() As Double
    Public QeQ_MTRM() As Double

    Public yInvestiga_Campo2 As Cyreren.Core.Model.eTipoColuna
    Public QeQ_Escala2() As String
    Public QeQ_Descricao2() As String
    ''' <summary>
    ''' Whole-number percentages: a value such as 12.5 is rounded half to even when stored, giving
    ''' 12.
    ''' </summary>
    Public QeQ_Porcentual2() As Integer


    'TELAS ABERTAS CONTROLE
    Public TelaResultadoEvolucaoVisivel As Boolean
    Public TelaResultadoRankingVisivel As Boolean
    Public TelaResultadoParticipacaoVisivel As Boolean
    Public TelaResultadoComparacaoVisivel As Boolean
    Public TelaResultadoInatividadeVisivel As Boolean
    Public TelaFotografeResultadoVisivel As Boolean
    Public TelaResultadoMovimentoVisivel As Boolean
    Public TelaResultadoTendenciaVisivel As Boolean

    Public xAgrupa As Boolean
    Public xDescricaoGrafico11c As String
    Public xDescricaoGrafico2a As String
    Public xDescricaoGrafico2b As String
    Public xDescricaoGrafico22a As String
    Public xDescricaoGrafico22b As String
    Public xDescricaoGrafico33b As String
    Public xDescricaoGrafico44b As String
    Public xDescricaoGrafico55 As String
    Public xDescricaoGrafico55a As String
    Public xDescricaoGrafico55b As String
    Public xDescricaoGrafico66a As String
    Public xDescricaoGrafico66b As String
    Public xDescricaoGrafico66c As String
    Public xDescricaoGrafico7a As String
    Public xDescricaoGrafico77b As String
    Public xDescricaoGrafico8a As String
    Public xDescricaoGrafico8b As String


    Public xMes As String
    Public xGrfLst1 As String
    Public RankingAbaVisivel As String 'txtVisualizacao
    Public xGrfLst3 As String
    Public xGrfLst4 As String
    Public xGrfLst5 As String
    Public xGrfLst6 As String
    Public xGrfLst7 As String
    Public xGrfLst8 As String
    'VARIÁVEL UTILIZADA PARA ARMAZENAR O NOME DO USUÁRIO ATUAL


    Public xNomeUsuario As String


    'VARIÁVEL UTILIZADA NO MODULO DE EVOLUÇÃO PARA SABER SE ELE DEVERÁ INCLUIR DETALHE OU NAO
    Public EvolucaoUltimoFiltro As Cyreren.Core.Model.eTipoColuna

    'VARIÁVEIS UTILIZADAS NO MODULO DE INVESTIGADOR
    Public yInvestiga_PeriodoInicialPrincipal As String
    Public yInvestiga_PeriodoFinalPrincipal As String
    Public yInvestiga_DiaInicial1 As String
    Public yInvestiga_MesInicial1 As String
    Public yInvestiga_AnoInicial1 As Integer
    Public yInvestiga_DiaFinal1 As String
    Public yInvestiga_MesFinal1 As String
    Public yInvestiga_AnoFinal1 As Integer
    Public yInvestiga_MesInicial2 As String
    Public yInvestiga_MesFinal2 As String
    Public yInvestiga_Prossegue As Integer

    'VARIÁVEL UTILIZADA PARA ARMAZENAR QUAL A ULTIMA COLUNA SOLICITADA PELO USUARIO NO GRID.
    Public yInvestiga_xUltimo As String

    'VARIÁVEIS UTILIZADAS PARA CONTAR QUANTIDADES ESPECíFICAS DE REGISTROS
    Public yInvestiga_Contador As Integer
    Public yInvestiga_Contador1 As Integer
    Public yInvestiga_Contador2 As Integer
    Public yInvestiga_Contador3 As Integer
    Public yInvestiga_ContadorDt As Integer

    'VARIÁVEL UTILIZADA PARA VERIFICAR SE O PERIODO SELECIONADO É DE MESES!
    Public yInvestiga_ComparaDt As String

    'MATRIZ PARA ARMAZENAR OS DADOS DE DATAS PARA FORMAR LEGENDA NO GRAFICO
    Public yInvestiga_ArrayDt() As String
    Public yInvestiga_Trabalho1Conta As Integer
    Public yInvestiga_Trabalho1Quebra As Integer

    'VARIÁVEL UTILIZADA PARA ARMAZENAR A STRING DO HELP
    Public yInvestiga_ListHelpCampo As String

    'COLUNAS DO GRID
    Public yInvestiga_List3Data As String
    Public yInvestiga_List3Periodo As Double
    Public yInvestiga_List3Anterior As Double
    Public yInvestiga_List3Rentab As Double
    Public yInvestiga_List3Porcentagem As Decimal
    Public yInvestiga_List3RentabMargem As Double
    Public yInvestiga_PrimeiroGrafico As String

    'VARIÁVEL PARA GRAVAR QUAL A PRIMEIRA POSICAO DO COMBO DE ELEMENTOS
    Public yInvestiga_PrimeiroCombo As String
    Public yInvestiga_PrimeiroGrid As String

    'VARIÁVEL PARA GRAVAR O TOTAL DO PERIODO
    Public yInvestiga_TotPeriodo As Double
    Public yInvestiga_TotAnterior As Double
    Public yInvestiga_TotRentab As Double

    'VARIÁVEL PARA GRAVAR VALOR DO GRAFICO ANTES DE DIVIDIR PELO RENDIMENTO
    Public yInvestiga_FazGrafValor As Double
    Public yInvestiga_FazGrafRentab As Double
    Public yInvestiga_FazGrafQuant As Double
    Public yInvestiga_FazGrafQuantLT As Double
    Public yInvestiga_FazGrafQuantKG As Double
    Public yInvestiga_FazGrafQuantMT As Double

    Public yInvestiga_xValor2 As Double
    Public yInvestiga_xValor22 As Double
    Public yInvestiga_xQuant2 As Double
    Public yInvestiga_xQuantLT2 As Double
    Public yInvestiga_xQuantKG2 As Double
    Public yInvestiga_xQuantMT2 As Double
    Public yInvestiga_xElemento As String
    Public yInvestiga_xDescricao As String
    Public yInvestiga_xEscala2 As String
    Public yInvestiga_xEscala21 As String

    'VARIÁVEL UTILIZADA PARA SABER QUAL O TIPO ULTIMO FILTRO (ELEMENTO OU DETALHE) A PESSOA ESCOLHEU DENTRO DO MÓDULO DE RANKING
    Public RankingUltimoFiltro As Cyreren.Core.Model.eTipoColuna?

    'VARIÁVEL UTILIZADA PARA SABER SE A PESSOA ESCOLHEU ELEMENTO OU DETALHE DENTRO DO MÓDULO DE RANKING
    Public RankingTipo As Cyreren.Core.Model.eTipoColuna?

    'VARIÁVEL UTILIZADA PARA GUARDAR O RENK DO campo3
    Public yQuemeQuem_Campo3Salva As Cyreren.Core.Model.eTipoColuna?
    ''' <summary>
    ''' Non-nullable, so before any choice it holds the enum member whose value is 0, which cannot
    ''' be told apart from an explicit choice of that member. The nullable filter and type fields
    ''' instead start as Nothing.
    ''' </summary>
    Public RankingTipoDetalhe As Cyreren.Core.Model.eTipoColuna

    'VARIÁVEIS UTILIZADAS NO MÓDULO RANKING!
    Public yQuemeQuem_Campo1List As String 'CAMPO1
    Public yQuemeQuem_Campo3List As String 'CAMPO3

    Public yQuemeQuem_DiaInicial1 As String
    Public yQuemeQuem_AnoInicial1 As Integer
    Public yQuemeQuem_DiaFinal1 As String
    Public yQuemeQuem_AnoFinal1 As Integer
    Public yQuemeQuem_MesInicial2 As String
    Public yQuemeQuem_MesFinal2 As String
    Public yQuemeQuem_ContaTotal As String
    Public yQuemeQuem_Prossegue As Integer
    Public yQuemeQuem_Prossegue5 As Integer
    Public yQuemeQuem_Repeteconta As String
    Public yQuemeQuem_SomaTrabalho22 As Integer

    'VARIÁVEL UTILIZADA PARA ARMAZENAR QUAL A ULTIMA COLUNA SOLICITADA PELO USUARIO NO GRID.
    Public yQuemeQuem_xUltimo As String
    Public yQuemeQuem_TotValorImp As Double

    'VARIÁVEL PARA PEGAR MES2 DENTRO DO PERIODO SELECIONADO
    Public yQuemeQuem_Combo1 As Integer

    'VARIÁVEL UTILIZADA PARA ARMAZENAR A STRING DO HELP
    Public yQuemeQuem_ListHelpCampo As String

    'VARIÁVEL UTILIZADA PARA ARMAZENAR O VALOR FIXO SELECIONADO
    Public yQuemeQuem_List3ValorFixo As Double
    Public yQuemeQuem_List3PorctFixo As Decimal

    'VARIÁVEL UTILIZADA PARA ARMAZENAR O VALOR FIXO SELECIONADO
    Public yQuemeQuem_List3DescrFixo As String

    'VARIAVEL PARA ARMAZENAR Quantas CASAS DECIMAIS QUE SERAO MOSTRADAS!
    Public yQuemeQuem_CasasDecimais As Short
    Public yQuemeQuem_Faixa1 As Double
    Public yQuemeQuem_Faixa2 As Double
    'VARIÁVEL PARA SABER QUAIS FAIXAS SÃO DE MILHAR OU UNIDADE
    Public yQuemeQuem_FaixaQuebra As Double
    'VARIÁVEL UTILIZADA PARA SABER SE A QUEBRA FOI UM PADRÃO
    Public yQuemeQuem_FaixaPrimeira As Short
    Public yQuemeQuem_Faixa1Alfa As String
    Public yQuemeQuem_Faixa2Alfa As String

    'DESCRIÇÕES DA BARRA DE MOSTRAGEM DE INFORMAÇÕES - RODAPÉ DA TELA DE RESULTADO
    'Cliente 2000
    Public yQuemeQuem_msDescr1 As String
    'Criterio 2000
    Public yQuemeQuem_msDescr2 As String
    'Quantidades Cliente
    Public yQuemeQuem_msDescr3 As String
    'Quantidades Criterio 2000
    Public yQuemeQuem_msDescr4 As String
    'Faixa Selecionada
    Public yQuemeQuem_msDescr5 As String
    'Descrição do último crie q enterio
    Public yQuemeQuem_msDescr6 As String
    'VARIÁVEL PARA GRAVAR QUAL A PRIMEIRA POSICAO DO COMBO DE ELEMENTOS
    Public yQuemeQuem_PrimeiroGrafico As String
    'VARIÁVEL PARA GRAVAR VALOR DO GRAFICO ANTES DE DIVIDIR PELO RENDIMENTO
    Public yQuemeQuem_FazGrafValor As Double
    Public yQuemeQuem_FazGrafRentab As Double
    Public yQuemeQuem_FazGrafQuant As Double
    Public yQuemeQuem_FazGrafQuantLT As Double
    Public yQuemeQuem_FazGrafQuantKG As Double
    Public yQuemeQuem_FazGrafQuantMT As Double
    Public yQuemeQuem_Tipo As String
    Public yQuemeQuem_Contador1 As Integer

    'VARIÁVEIS UTILIZADAS NO MODULO DE COMPARAÇÃO
    Public yCompara_DiaInicial1 As String
    Public yCompara_MesInicial2 As String
    Public yCompara_AnoInicial1 As Integer
    Public yCompara_MesFinal2 As String
    Public yCompara_DiaFinal1 As String
    Public yCompara_AnoFinal1 As Integer

    'VARIÁVEL UTILIZADA PARA SABER QUAL O ÚLTIMO FILTRO SELECIONADO PELO USUARIO (ELEMENTO OU DETALHE) NOS CAMPOS 1
    Public ComparacaoUltimoFiltro1 As Cyreren.Core.Model.eTipoColuna

    'VARIÁVEL UTILIZADA PARA SABER QUAL O ÚLTIMO FILTRO SELECIONADO PELO USUARIO (ELEMENTO OU DETALHE) NOS CAMPOS 2
    Public ComparacaoUltimoFiltro2 As Cyreren.Core.Model.eTipoColuna

    'VARIÁVEL UTILIZADA PARA ARMAZAR O ÚLTIMO CAMPO pESQUISADO PELO CLIENTE NA LISTA DE PERÍODO COMPARATIVO
    Public yCompara_xUltimo As String

    'VARIÁVEL UTILIZADA PARA ARMAZENAR O ÚLTIMO CAMPO pESQUISADO PELO CLIENTE NA LISTA DE COMPARAÇÃO DE VALORES
    Public yCompara_xUltimo1 As String

    'VARIÁVEL UTILIZADA PARA GRAVAR QUAL A PRIMEIRA POSICAO DO COMBO DE ELEMENTOS
    Public yCompara_PrimeiroGrafico As String

    'VARIÁVEL PARA GRAVAR VALOR DO GRAFICO ANTES DE DIVIDIR PELO RENDIMENTO
    Public yCompara_FazGrafValor As Double
    Public yCompara_FazGrafRentab As Double
    Public yCompara_FazGrafQuant As Double
    Public yCompara_FazGrafQuantLT As Double
    Public yCompara_FazGrafQuantKG As Double
    Public yCompara_FazGrafQuantMT As Double

    'VARIÁVEIS usadas para contar
    Public yCompara_Contador As Integer
    Public yCompara_Contador2 As Integer
    Public yCompara_Contador3 As Integer

    'VARIÁVEIS UTILIZADAS PARA SOMAR COMPRAS DO 1º E 2º CAMPOS
    Public yCompara_TotElemento1 As Double
    Public yCompara_TotElemento2 As Double

    'Variaveis que serão preenchidas nas colunas do Grid.

    Public yCompara_List3Periodo As String
    Public yCompara_List3Valor1 As Double
    Public yCompara_List3Valor2 As Double

    'VARIÁVEL UTILIZADA PARA ARMAZENAR A STRING DO HELP
    Public yCompara_ListHelpCampo As String
    Public yCompara_ListHelpCampo1 As String

    'VARIÁVEIS UTILIZADAS NO MODULO DE PARTICIPação
    'VARIÁVEL UTILIZADA PARA SABER QUAL O ÚLTIMO FILTRO SELECIONADO PELO USUARIO (ELEMENTO OU DETALHE) NOS CAMPOS 1
    Public ParticipacaoUltimoFiltro1 As Cyreren.Core.Model.eTipoColuna
    'VARIÁVEL UTILIZADA PARA SABER QUAL O ÚLTIMO FILTRO SELECIONADO PELO USUARIO (ELEMENTO OU DETALHE) NOS CAMPOS 2
    Public ParticipacaoUltimoFiltro2 As Cyreren.Core.Model.eTipoColuna
    Public yParticipa_DiaInicial1 As String
    Public yParticipa_MesInicial1 As String
    Public yParticipa_AnoInicial1 As Integer
    Public yParticipa_DiaFinal1 As String
    Public yParticipa_MesFinal1 As String
    Public yParticipa_AnoFinal1 As Integer
    Public yParticipa_MesInicial2 As String
    Public yParticipa_MesFinal2 As String
    Public yParticipa_Prossegue As Short

    'VARIÁVEL UTILIZADA PARA ARMAZENAR QUAL A ULTIMA COLUNA SOLICITADA PELO USUARIO NO GRID.
    Public yParticipa_xUltimo As String

    'VARIÁVEL UTILIZADA PARA ARMAZENAR QUAL A ULTIMA COLUNA SOLICITADA PELO USUARIO NO GRID.
    Public yParticipa_xUltimo1 As String

    'VARIÁVEL UTILIZADA PARA SABER SE O PERIODO SÉ SAZONAL OU ANTERIOR
    Public yParticipa_PeriodoAnteriorTipo As String
    Public yParticipa_FazGrafValor As Double
    Public yParticipa_FazGrafRentab As Double
    Public yParticipa_FazGrafQuant As Double
    Public yParticipa_FazGrafQuantLT As Double
    Public yParticipa_FazGrafQuantKG As Double
    Public yParticipa_FazGrafQuantMT As Double

    'Variaveis que serão preenchidas nas colunas do Grid.
    Public yParticipa_List3Periodo As String
    Public yParticipa_List3Valor1 As Double
    Public yParticipa_List3Valor2 As Double
    Public yParticipa_List3Porcentagem As Decimal
    Public yParticipa_CasasDecimais As Short

    'VARIÁVEL UTILIZADA PARA GRAVAR QUAL A PRIMEIRA POSICAO DO COMBO DE ELEMENTOS
    Public yParticipa_PrimeiroGrafico As String
    Public yParticipa_TotElemento1 As Double
    Public yParticipa_TotElemento2 As Double
    Public yParticipa_Contador As Integer
    Public yParticipa_Contador2 As Integer

    'VARIÁVEL UTILIZADA PARA ARMAZENAR A STRING DO HELP
    Public yParticipa_ListHelpCampo As String
    Public yParticipa_ListHelpCampo2 As String


    ''' <summary>
    ''' Nullable, so Nothing means no choice has been made yet on this screen. Reading .Value while
    ''' HasValue is False throws InvalidOperationException, so check HasValue first.
    ''' </summary>
    Public InativosUltimoFiltro As Cyreren.Core.Model.eTipoColuna?
    Public InativosTipo As Cyreren.Core.Model.eTipoColuna?
    Public InatividadeMesBase As String
    'VARIÁVEL UTILIZADA NO MÓDULO DE INATIVIDADE PARA ARMAZENAR QUAL A ULTIMA COLUNA SOLICITADA PELO USUARIO NO GRID!
    Public yInativos_xMesBase2 As String
    Public yInativos_xUltimo As String
    'VARIÁVEL UTILIZADA PARA MANDAR PARA O HELP AS INFORMAÇÕES DAS COLUNAS DO GRAFICO
    Public yInativos_ListHelpCampo As String
    Public InatividadeTipo As Cyreren.Core.Model.eTipoColuna
    Public yInativos_ElementoList As String
    Public InatividadeAnoBase As Integer

    'VARIÁVEL UTILIZADA PARA SABER QUAL SERÁ A PRIMEIRA COLUNA QUE IRÁ DICIDIR A QUEBRA(ELEMENTO OU DETALHE)
    Public yInativos_Quebra As Integer

    'VARIÁVEL UTILIZADA PARA MUDAR O NUMERO PARA DESCRICAO NA HORA DO GRID
    Public yInativos_QuebraDescr As String

    'VARIÁVEL UTILIZADA PARA USAR OS DADOS DO RELAT´RIO ALTERADOS
    Public AlsCnpj() As String
    Public AlsElemento() As String
    Public AlsElementoId() As String
    Public AlsDiferenca() As String
    ''' <summary>
    ''' This group keeps dates and amounts as text. Reading them back with CDate or CDbl follows the
    ''' current culture, so a value written under one culture may parse differently under another.
    ''' </summary>
    Public AlsData() As String
    Public AlsValor() As String

    'VARIÁVEIS UTILIZADAS NO MÓDULO FOTOGRAFE
    Public yDetecta_AtuDiaInicial As String
    Public yDetecta_AtuDiaFinal As String
    'VARIÁVEL DO MÊS INICIAL DO PERÍODO ATUAL
    Public yDetecta_AtuInicial1 As String
    'VARIÁVEL DO MÊS INICIAL DO PERÍODO ATUAL COM OUTRO VALOR PARA APARECER ESTIMAR DIAS P 0 -> PARA PODER
    'APARECER OS DIAS VARIÁVEIS DE ACORDO COM O MÊS!
    Public yDetecta_AtuInicial2 As String
    'VARIÁVEL DO MÊS FINAL DO PERÍODO ATUAL
    Public yDetecta_AtuFinal1 As String
    Public yDetecta_AtuFinal2 As String
    Public yDetecta_AtuAnoInicial As Integer
    Public yDetecta_AtuAnoFinal As Integer
    Public yDetecta_AntDiaInicial As String
    Public yDetecta_AntDiaFinal As String
    'VARIÁVEL DO MÊS INICIAL DO PERÍODO ANTERIOR
    Public yDetecta_AntInicial1 As String
    Public yDetecta_AntInicial2 As String
    'VARIÁVEL DO MÊS FINAL DO PERÍODO ANTERIOR
    Public yDetecta_AntFinal1 As String
    Public yDetecta_AntFinal2 As String
    Public yDetecta_AntAnoInicial As Integer
    Public yDetecta_AntAnoFinal As Integer

    'VARIÁVEL UTILIZADA PARA SABER SE O USUÁRIO PODERÁ CONTINUAR E DAR O CLICK NO GERAR RESULTADO
    Public yDetecta_Prossegue As Short

    'VARIÁVEL UTILIZADA PARA ARMAZENAR A DESCRIÇÃO DO PERÍODO ANTERIOR
    Public yDetecta_PeriodoAtuInicialPrincipal As String
    Public yDetecta_PeriodoAtuFinalPrincipal As String
    Public yDetecta_PeriodoAntInicialPrincipal As String
    Public yDetecta_PeriodoAntFinalPrincipal As String

    'VARIÁVEL UTILIZADA PARA SABER QUAL O TIPO ULTIMO FILTRO (ELEMENTO OU DETALHE) A PESSOA ESCOLHEU DENTRO DO MÓDULO DE FOTOGRAFE
    Public FotografeUltimoFiltro As Cyreren.Core.Model.eTipoColuna?
    'VARIÁVEL UTILIZADA PARA SABER SE A PESSOA ESCOLHEU ELEMENTO OU DETALHE DENTRO DO MÓDULO DE ACOMPANHA
    Public FotografeTipo As Cyreren.Core.Model.eTipoColuna?
    'VARIÁVEL PARA GRAVAR VALOR DO GRAFICO ANTES DE DIVIDIR PELO RENDIMENTO (assume valores diferentes qdo refere-se a regressão ou evolução do faturamento)
    Public yDetecta_FazGrafValor As Double
    Public yDetecta_FazGrafRentab As Double
    Public yDetecta_FazGrafQuant As Double
    Public yDetecta_FazGrafQuantLT As Double
    Public yDetecta_FazGrafQuantKG As Double
    Public yDetecta_FazGrafQuantMT As Double

    'VARIÁVEIS PARA CALCULAR ABAIXO OU ACIMA OU DENTRO
    Public yDetecta_ContaFaixaQuantidadeEvolucao As Integer
    Public yDetecta_ContaFaixaQuantidadeRegressao As Integer
    Public yDetecta_ContaFaixaValorEvolucao As Double
    Public yDetecta_ContaFaixaValorRegressao As Double
    'VARIÁVEL UTILIZADA PARA GRAVAR QUAL A PRIMEIRA POSICAO DO COMBO DE ELEMENTOS
    Public yDetecta_PrimeiroGrafico As String

    'VARIÁVEL UTILIZADA PARA SOMAR TODOS OS TOTAIS 1º VALOR FOTOGRAFADO E COMPARADO
    Public yDetecta_TotalFotografado As Double
    Public yDetecta_TotalComparado As Double
    Public yDetecta_TotalGeralFotografado As Double
    Public yDetecta_TotalGeralComparado As Double
    Public yDetecta_Contador As Integer

    'VARIÁVEL UTILIZADA PARA SABER SE HOUVE UMA QUEBRA DE ELEMENTO NO RANKING (FOTOGRAFE)
    Public yDetecta_Quebra As String
    Public aIndex As Integer

    'VARIÁVEIS UTILIZADAS NA CONQUISTA
    Public yConquista_xUltimo As String
    Public yConquista_Prossegue As Short
    Public yConquista_Prossegue5 As Short
    Public yConquista_PrimeiroGrafico As String
    'Variavel para saber qual o ultimo tipo de seleção do Elemento no grid, se foi escohilo elemnto ou detalhe
    Public MovimentosUltimoFiltro As Cyreren.Core.Model.eTipoColuna
    'VARIÁVEL UTILIZADA PARA SABER SE O GRÁFICO SE REFERE AO ELEMENTO OU DETALHE
    Public MovimentosTipo As Cyreren.Core.Model.eTipoColuna
    Public yMovimentos_PeriodoInicial As Date
    Public yMovimentos_PeriodoFinal As Date

    'VARIABEL PARA PEGAR O NOME DO MES DA DATA INICIAL DO PERIODO
    'UTILIZADO PARA FAZER PERIODO PERSONALIZADO
    Public yMovimentos_MesInicialDescricao As String
    Public yMovimentos_MesFinalDescricao As String

    Public yConquista_ListHelpCampo As String
    Public yConquista_Somando As Integer
    Public yConquista_xSomando As Integer

    Public yConquista_xxSomando As Integer
    Public yConquista_SomandoDatas As Integer
    Public yConquista_SomandoQuebra As Integer
    Public yConquista_Quebra As String
    Public yConquista_AnoMes As String
    Public yConquista_TipoGrafico As Short

    'VARIÁvel PARA SABER EM QUE ELEMENTO PEGOU O FOCO
    Public yMovimentos_FocoMes As Integer
    Public yMovimentos_FocoAno As Integer
    Public yConquista_PosicaoQuebra As Integer
    Public yConquista_PosicaoGrafico As Integer
    Public yConquista_PosicaoDatasTodasAtual As Integer
    Public yConquista_PosicaoDatasTodasAnterior As Integer
    Public yConquista_PosicaoDatasDiferenca As Integer
    Public yConquista_FazGrafNumeroDe As Double
    Public yConquista_FazGrafValores As Double
    Public yConquista_FazGrafRentabilidade As Double
    Public yConquista_FazGrafQuantidade As Double
    Public yConquista_FazGrafLitros As Double
    Public yConquista_FazGrafQuilos As Double
    Public yConquista_FazGrafMetros As Double
    ''' <summary>
    ''' A Short used as a flag. Being module state, it keeps the last value set until code resets
    ''' it, including when an exception skips that reset.
    ''' </summary>
    Public yConquista_Gerando As Short

    Public yConquista_Inativos As Integer
    Public yConquista_TotLista As Double

    'Variavel para guardar se o grafico será por elem ou detalh
    Public yMovimentos_Elemento As Cyreren.Core.Model.eTipoColuna

    'Variáveis utilizadas na FREQUÊNCIA
    Public yFrequencia_DiaInicial1 As String
    Public yFrequencia_MesInicial1 As String
    Public yFrequencia_AnoInicial1 As Integer
    Public yFrequencia_MesFinal1 As String
    Public yFrequencia_DiaFinal1 As String
    Public yFrequencia_AnoFinal1 As Integer
    Public yFrequencia_xUltimo As String

    Public yFrequencia_Prossegue As Short
    Public yFrequencia_Prossegue5 As Short

    Public TendenciasUltimoFiltro As Cyreren.Core.Model.eTipoColuna?
    Public TendenciasTipo As Cyreren.Core.Model.eTipoColuna?

    'VARIÁVEL UTILIZADA PARA ARMAZENAR A DESCRIÇÃO DO PERÍODO ATUAL
    Public yFrequencia_PeriodoInicialPrincipal As String
    Public yFrequencia_PeriodoFinalPrincipal As String

    'VARIÁVEL UTILIZADA PARA ARMAZENAR AS STRING DO HELP
    Public yFrequencia_ListHelpCampo As String
    Public yFrequencia_SomaArray1 As Integer
    Public yFrequencia_SomaArray2 As Integer

    'VARIÁVEL PARA SOMAR DIAS NA HORA DE PREECHER A COLUNA DE QUEBRA
    Public yFrequencia_Somando As Integer

    'VARIÁVEIS PARA ARMAZENAR QUEBRA DE ABAIXO, ACIMA OU DENTRO DA FAIXA
    Public yFrequencia_NumAbaixo As Integer
    Public yFrequencia_NumAcima As Integer
    Public yFrequencia_NumDentro As Integer
    Public yFrequencia_NumNaoAnalisado As Integer

    'VARIÁVEIS PARA MANIPULAÇÃO DO GRAFICO DO PRIMEIRO GRAFICO DO PRIMEIRO GRID!
    Public TendenciaTipoGrafico As Cyreren.Analises.Model.eTipoValor
    Public yFrequencia_DescrChartFX2 As String
    'Variável responsável por verificar se a função geradora de rankings está sendo executada no momento
    Public yFrequencia_Gerando As Short

    'VARIÁVEL UTILIZADA PARA SABER SE ACIMA DE QUANTOS % PODE SER ACIMA
    Public yFrequencia_ToleraMais As Integer
    Public TendenciaToleraMenos As Integer

    'VARIÁVEL QUE SERÁ UTILIZADA PARA MANIPULAR SE A AÇÕ É FEITA PELA FAIXA DE TOLERANCIA (elemento ou detalhe)
    Public yFrequencia_Elemento As Cyreren.Core.Model.eTipoColuna

    'VARIÁVEL PARA GUARDAR O ELEMENTO SETADO NO SELETOR DA TELA
    Public yFrequencia_ElementoList As String

    ''' <summary>
    ''' A click on a filter screen's value list: checks the clicked value (or unchecks it) and adds
    ''' its filter of the type tipo to filtros (or takes it out). False when no value was clicked.
    ''' </summary>
    Public Function AlternaFiltroDaLista(lista As DataGridView, linha As Integer, tipo As Cyreren.Core.Model.eTipoColuna, filtros As List(Of Cyreren.Core.Model.Filtro)) As Boolean
        If linha < 0 Then Return False
        Dim item As Cyreren.Analises.Model.ItemLista = CType(lista.Rows(linha).DataBoundItem, Cyreren.Analises.Model.ItemLista)
        If item Is Nothing Then Return False
        item.Check = Not item.Check
        lista.InvalidateRow(linha)
        Dim filtro As New Cyreren.Core.Model.Filtro(tipo, item.Id, item.Valor)
        If item.Check Then
            If Not filtros.Contains(filtro) Then filtros.Add(filtro)
        Else
            filtros.Remove(filtro)
        End If
        Return True
    End Function

    ''' <summary>
    ''' The series of a result screen for the measure chosen in its cmbTipo (Valor when none fits).
    ''' </summary>
    Public Function Medida(tipo As String, valor() As Double, rentab() As Double, quant() As Double, litros() As Double, quilos() As Double, metros() As Double) As Double()
        Select Case tipo
            Case "Rentabilidade" : Return rentab
            Case "Quantidades" : Return quant
            Case "Litros" : Return litros
            Case "Quilos" : Return quilos
            Case "Metros" : Return metros
            Case Else : Return valor
        End Select
    End Function

    ''' <summary>
    ''' Prints a chart image a quarter turn round, fitted to the page's margins with its proportions.
    ''' </summary>
    Public Sub ImprimeImagemGirada(e As Printing.PrintPageEventArgs, caminhoImagem As String)
        Using img As Image = Image.FromFile(caminhoImagem)
            img.RotateFlip(RotateFlipType.Rotate90FlipNone)
            Dim w As Integer
            Dim h As Integer
            If e.MarginBounds.Width / img.Width < e.MarginBounds.Height / img.Height Then
                w = e.MarginBounds.Width
                h = CInt(w / img.Width * img.Height)
            Else
                h = e.MarginBounds.Height
                w = CInt(h / img.Height * img.Width)
            End If
            e.Graphics.DrawImage(img, e.MarginBounds.Left, e.MarginBounds.Y, w, h)
        End Using
    End Sub

    ''' <summary>
    ''' A result screen's chart (grafico True) or its listing, with the button of the other one enabled.
    ''' </summary>
    Public Sub MostraGraficoOuLista(grafico As Boolean, chart As Control, listagem As Control, botaoGrafico As Control, botaoLista As Control)
        chart.Visible = grafico
        listagem.Visible = Not grafico
        botaoGrafico.Enabled = Not grafico
        botaoLista.Enabled = grafico
    End Sub

    ''' <summary>
    ''' The second row of a filter screen: its visible buttons share the panel's width in two lines.
    ''' </summary>
    Public Sub DistribuiBotoesEmDuasLinhas(painel As FlowLayoutPanel)
        Dim buttons = From botao As Button In painel.Controls.OfType(Of Button) Where botao.Visible = True
        Dim c As Integer = buttons.Count
        If (c Mod 2) = 1 Then c = c + 1
        If c > 0 Then
            Dim tamanhoBotao As Integer = Convert.ToInt32(painel.Width / c * 2 - 1)
            For Each botao As Button In buttons
                botao.Width = tamanhoBotao
            Next
        End If
    End Sub

    ''' <summary>
    ''' A result screen's bar chart of two series side by side over the labels, shown in the viewer and
    ''' written to the image file (the chart the screen prints).
    ''' </summary>
    Public Sub DesenhaBarrasLadoALado(viewer As ChartDirector.WinChartViewer, largura As Integer, altura As Integer, titulo As String, labels As String(),
                                      dados1 As Double(), nome1 As String, dados2 As Double(), nome2 As String, imagem As String)
        Dim grafico As New ChartDirector.XYChart(Math.Max(largura, 200), Math.Max(altura, 200))
        grafico.addTitle(titulo, "arial.ttf", TAMANHO_FONTE_GRAFICO)
        grafico.setPlotArea(70, 60, largura - 100, altura - 160)
        grafico.addLegend(0, altura - 60, False, "arial.ttf", TAMANHO_FONTE_GRAFICO).setBackground(ChartDirector.Chart.Transparent)
        grafico.xAxis().setLabels(labels)
        Dim camada As ChartDirector.BarLayer = grafico.addBarLayer2(ChartDirector.Chart.Side, 0)
        camada.addDataSet(dados1, COR_GRAFICO_AZUL, nome1)
        camada.addDataSet(dados2, COR_GRAFICO_AMARELO, nome2)
        viewer.Chart = grafico
        grafico.makeChart(imagem)
        viewer.ImageMap = grafico.getHTMLImageMap("clickable", "", "title='{dataSetName} {xLabel}: {value}'")
    End Sub

    ''' <summary>
    ''' Ends a filter screen's list load that failed: hides the wait image, unlocks the period
    ''' controls that the load had locked and shows the error.
    ''' </summary>
    Public Sub AvisaFalhaAoCarregarLista(ex As Exception, imagemAguarde As Control, ParamArray periodo As Control())
        imagemAguarde.Visible = False
        For Each controle In periodo
            controle.Enabled = True
        Next
        MessageBox.Show("Ocorreu um problema ao carregar a lista." & vbNewLine & vbNewLine & "Detalhes: " & ex.Message)
    End Sub

End Module
