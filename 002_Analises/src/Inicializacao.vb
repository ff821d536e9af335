Imports System.IO
Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Services
Imports Cyreren.Core.Data
Imports Cyreren.Core.Helpers
Imports Cyreren.Core.Licenciamento

''' <summary>
''' The start-up that the globals of ModuloGlobal wait for: folders and files, settings, licence,
''' sales database, types, security and the default period. Run once, before the main window.
''' </summary>
Public Module Inicializacao

    ''' <summary>
    ''' Returns False, after telling the user why, when the program cannot go on.
    ''' </summary>
    Public Async Function IniciaAsync() As Task(Of Boolean)
        ' Pastas padrão e arquivos da instalação (copiados da pasta comum quando a versão muda)
        pastaPadraoCyreren = PastasPadrao.GetPastaCyreren()
        pastaPadrao = PastasPadrao.GetPastaAnalises()
        Dim caminhoConfiguracao As String = Path.Combine(pastaPadrao, "config.db")
        Dim versaoInstalada As New Version(0, 0, 0, 0)
        If File.Exists(caminhoConfiguracao) Then versaoInstalada = New Configuracao(caminhoConfiguracao).Versao
        Cyreren.Core.Instalacao.Instalacao.CopiaArquivosPrimeiraUtilizacao(versaoInstalada, GetType(Inicializacao).Assembly.GetName().Version)
        Directory.CreateDirectory(Path.Combine(pastaPadrao, "html"))
        Directory.CreateDirectory(Path.Combine(pastaPadrao, "help"))

        objConfiguracao = New Configuracao(caminhoConfiguracao)

        ' Licença: sem chave (idCliente.lcs) o programa roda em demonstração
        Dim licenca As Licenca = Await LicencaStorage.GetLicencaAsync()
        If licenca.StatusLicenca = eStatusLicenca.LicencaBloqueada Then
            MsgBox("A licença de uso do Cyreren Análises não está habilitada.", MsgBoxStyle.Exclamation)
            Return False
        End If
        Dim demonstracao As Boolean = licenca.StatusLicenca = eStatusLicenca.Demonstracao
        If demonstracao Then
            objConfiguracao.SetaBancoDemonstracao()
            objConfiguracao.SalvaPropriedades()
        End If

        ' Banco de vendas
        Dim status As eStatusBanco = ConexaoSQLite.ValidaBanco(objConfiguracao.CaminhoBanco, licenca.Chave, demonstracao)
        If status <> eStatusBanco.DemonstracaoValido AndAlso status <> eStatusBanco.CompletoValido Then
            MsgBox("Não foi possível abrir o banco de vendas " & objConfiguracao.CaminhoBanco & " (" & status.ToString() & ").", MsgBoxStyle.Exclamation)
            Return False
        End If
        CaminhoBanco = objConfiguracao.CaminhoBanco
        Dim conexao As New ConexaoSQLite(CaminhoBanco, licenca.Chave)
        Banco = conexao
        StringConexao = conexao.StringConexao

        Tipos = Cyreren.Core.Model.Tipo.RetornaTipos(StringConexao).ToList()

        ' Segurança: não há tela de login de usuário neste programa, então com ela habilitada não segue
        Seguranca = New Cyreren.Core.Seguranca.Seguranca(StringConexao)
        If Seguranca.SegurancaHabilitada Then
            MsgBox("A segurança por usuário está habilitada neste banco e o Cyreren Análises não tem login de usuário.", MsgBoxStyle.Exclamation)
            Return False
        End If

        ' Período padrão das análises: da primeira à última venda
        Using leitor As IDataReader = Banco.RetornarLeitor("SELECT MIN(Emissao), MAX(Emissao) FROM Venda")
            If leitor.Read() AndAlso Not leitor.IsDBNull(0) Then
                xDataInicio = CDate(leitor(0))
                xDataFim = CDate(leitor(1))
            Else
                xDataInicio = Today.AddYears(-1)
                xDataFim = Today
            End If
        End Using
        xNomeUsuario = Environment.UserName

        objConfiguracao.Aberturas += 1
        objConfiguracao.SalvaPropriedades()
        Await TelemetriaStorage.RegistrarAberturaAsync()
        Return True
    End Function

End Module
