/*
 * Enumerations shared across the integrator: highlight kinds and total styles for display, the
 * decimal separator, and cloud and mobile sync outcomes. It also covers the stages of an
 * integration run, supported database engines, per-row validation errors, the kind of operation
 * performed, and whether a database schema is current or can be upgraded.
 */
using System.ComponentModel;

namespace Cyreren.Integrador.Model
{
    public enum eCorDestaque
    {
        Neutro,
        Valor,
        KPI,
        Informacao
    }
    public enum eEstiloTotalColuna
    {
        Dinheiro,
        Texto,
        Numerico,
        Percentual,
        Evolucao    
    }
    public enum eSeparadorDecimal
    {
        Virgula, 
        Ponto
    }

    /// <summary>
    /// Outcome of a sync with one target; ImportarVendasResultado holds one for cloud and one for
    /// mobile.
    /// </summary>
    public enum eSincronizacaoBanco
    {
        Sincronizado,
        NaoSincronizado,
        Erro,
        Falha
    }

    /// <summary>
    /// Stages are in declaration order, so values run from 0 for Iniciando to 7 for Finalizado.
    /// Each Description holds the Portuguese status text shown for that stage.
    /// </summary>
    public enum eStatusIntegracao
    {
        [Description("Iniciando")]
        Iniciando,

        [Description("Validando arquivo")]
        Validando,

        [Description("Importando vendas")]
        Importando,

        [Description("Geolocalizando clientes")]
        Geolocalizando,

        [Description("Compactando dados")]
        Compactando,

        [Description("Atualizando nuvem")]
        EnviandoParaNuvem,

        [Description("Atualizando mobile")]
        EnviandoParaMobile,

        [Description("Finalizado")]
        Finalizado
    }

    /// <summary>
    /// Values are explicit and contiguous from 0 to 8, so each engine keeps its number even if
    /// members are reordered.
    /// </summary>
    public enum eTipoDatabase
    {
        SQLServer=0,
        Sqlite=1,
        Firebird=2,
        Oracle=3,
        MySql=4,
        Access=5,
        DB2=6,
        PostgreSql=7,
        ODBC=8

    }

    /// <summary>
    /// Kinds of per-row validation failure, each with its user-facing message in Description. The
    /// numeric checks have one member per value column and one for each extra value field 1 to 5.
    /// The four required-field members cover Nota, Produto, Cliente and CNPJ.
    /// </summary>
    public enum eTipoErro
    {
        [Description("Data já existente")]
        DataJaExistente,

        [Description("Data inválida")]
        DataInvalida,

        [Description("Nota deve ser numérica")]
        NotaNaoNumerica,

        [Description("Valor deve ser numérico")]
        ValorNaoNumerico,

        [Description("Rentabilidade deve ser numérica")]
        RentabilidadeNaoNumerica,

        [Description("Quantidade deve ser numérica")]
        QuantidadeNaoNumerica,

        [Description("Litro deve ser numérico")]
        LitrosNaoNumerico,

        [Description("Quilo deve ser numérico")]
        QuilosNaoNumerico,

        [Description("Metro deve ser numérico")]
        MetrosNaoNumerico,

        [Description("Campo adicional 1 de valor deve ser numérico")]
        Valor1NaoNumerico,

        [Description("Campo adicional 2 de valor deve ser numérico")]
        Valor2NaoNumerico,

        [Description("Campo adicional 3 de valor deve ser numérico")]
        Valor3NaoNumerico,

        [Description("Campo adicional 4 de valor deve ser numérico")]
        Valor4NaoNumerico,

        [Description("Campo adicional 5 de valor deve ser numérico")]
        Valor5NaoNumerico,

        [Description("O número de Nota é obrigatório")]
        NotaObrigatoria,

        [Description("O Produto é obrigatório")]
        ProdutoObrigatorio,

        [Description("O nome do Cliente é obrigatório")]
        ClienteObrigatorio,

        [Description("O CNPJ do cliente é obrigatório")]
        CNPJInicialObrigatorio


    }
    public enum eTipoOperacao
    {
        ImportacaoArquivo,
        ImportacaoQuery,
        Exclusao
    }
    
    public enum eVersaoBanco
    {
        Atualizado,
        RequerAtualizacao,
        NaoPermiteAtualizacao
    }

}
