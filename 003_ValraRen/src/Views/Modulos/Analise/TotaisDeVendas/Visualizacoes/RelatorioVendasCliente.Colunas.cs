namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes;

public partial class RelatorioVendasCliente
{
    /// <summary>Names of the total columns whose header text is the column name.</summary>
    private enum Colunas { Valor, Rentabilidade, Quantidade, Produto }
}
