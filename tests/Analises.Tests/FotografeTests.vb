Imports System.Reflection
Imports Cyreren.Core.Model

''' <summary>
''' Fotografe's Gerar on the demo database, run as its button runs it. The test run needs an X
''' display, which test.sh gives through xvfb-run.
''' </summary>
Public Class FotografeTests

    ''' <summary>
    ''' A second run whose Período A has no sales (the year before the demo's first sale) gives every
    ''' region a Período A of zero: nothing is carried over from the first run.
    ''' </summary>
    <Fact>
    Public Async Function NovaGeracaoNaoHerdaOPeriodoADaAnterior() As Task
        Await ListasDosFiltrosTests.IniciaAsync()
        Environment.SetEnvironmentVariable("AppData", Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"))
        Dim tela As New Analises.frmFotografeFiltro With {.Filtros = New List(Of Filtro)}
        Analises.FotografeTipo = eTipoColuna.Regiao

        Gera(tela, New Date(2026, 11, 1), New Date(2026, 11, 30))
        Assert.Equal(4, Analises.yDetecta_Contador)
        Assert.All(Analises.Fto_Valor_Atu.Skip(1), Sub(v) Assert.True(v > 0))

        Gera(tela, New Date(2024, 11, 1), New Date(2024, 11, 30))
        Assert.Equal(4, Analises.yDetecta_Contador)
        Assert.All(Analises.Fto_Valor_Atu.Skip(1), Sub(v) Assert.Equal(0.0, v))
        Assert.All(Analises.Fto_Valor_Ant.Skip(1), Sub(v) Assert.True(v > 0))
    End Function

    ''' <summary>
    ''' The Produtos and Clientes buttons, like the other dimensions' buttons, show the names the
    ''' types carry.
    ''' </summary>
    <Fact>
    Public Async Function BotoesDeProdutoEClienteLevamONomeDoTipo() As Task
        Await ListasDosFiltrosTests.IniciaAsync()
        Analises.Tipos.First(Function(t) t.TipoColuna = eTipoColuna.Produto).DescricaoPlural = "Itens"
        Analises.Tipos.First(Function(t) t.TipoColuna = eTipoColuna.Cliente).DescricaoPlural = "Pacientes"
        Dim tela As New Analises.frmFotografeFiltro
        GetType(Analises.frmFotografeFiltro).GetMethod("carregaBotoes", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(tela, Nothing)
        Assert.Equal({"Itens", "Itens", "Pacientes", "Pacientes"}, {tela.btnProduto.Text, tela.btnProduto2.Text, tela.btnCliente.Text, tela.btnCliente2.Text})
    End Function

    Private Shared Sub Gera(tela As Analises.frmFotografeFiltro, inicioA As Date, fimA As Date)
        Dim datas As New Dictionary(Of String, Date) From {{"dtPeriodoAInicial", inicioA}, {"dtPeriodoAFinal", fimA},
            {"dtPeriodoBInicial", New Date(2025, 10, 1)}, {"dtPeriodoBFinal", New Date(2025, 10, 31)}}
        For Each campo In datas
            CType(tela.Controls.Find(campo.Key, True).Single(), System.Windows.Forms.DateTimePicker).Value = campo.Value
        Next
        GetType(Analises.frmFotografeFiltro).GetMethod("botaoGerar_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(tela, {tela.botaoGerar, EventArgs.Empty})
    End Sub

End Class
