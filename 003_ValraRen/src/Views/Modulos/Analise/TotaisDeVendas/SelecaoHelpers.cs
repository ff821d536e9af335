/*
 * Converts between the selection kinds from the selection popup (eTipoSelecao) and the data
 * model's column kinds (eTipo). It also classifies the measure kinds (Valor, Rentabilidade,
 * ValorAdicional1 to 5, Quantidade, Quilos, Litros, Metros) for styling, format strings, CLR types
 * and reading values. The style, format-string and format-value methods agree with each other on
 * these kinds. For example, Quilos gives Numerico, "N2", DecimalDuasCasas and double, while Valor
 * gives Dinheiro, "C", Dinheiro and decimal. Every method is static, no state is shared, and calls
 * need no particular order.
 */
using System;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas
{
    public static class SelecaoHelpers
    {
        /// <summary>
        /// Maps each listed selection kind to the column kind of the same name, except Grupo, which
        /// becomes eTipo.GrupoProduto. Unlisted kinds throw ArgumentException for parameter
        /// tipoSelecao. These include Valor, Rentabilidade, Margem and TipoOperacao.
        /// </summary>
        public static eTipo GetTipoColunaFromTipoRelatorio(eTipoSelecao tipoSelecao)
        {
            // A new eTipoSelecao member reaches the throwing default arm until a line is added
            // here. It also needs a line in the reverse mapping below, or round trips through both
            // methods break.
            return tipoSelecao switch
            {
                eTipoSelecao.Canal => eTipo.Canal,
                eTipoSelecao.Cidade => eTipo.Cidade,
                eTipoSelecao.Cliente => eTipo.Cliente,
                eTipoSelecao.ClienteFiliaisAgrupadas => eTipo.ClienteFiliaisAgrupadas,
                eTipoSelecao.ClienteCampo1 => eTipo.ClienteCampo1,
                eTipoSelecao.ClienteCampo2 => eTipo.ClienteCampo2,
                eTipoSelecao.ClienteCampo3 => eTipo.ClienteCampo3,
                eTipoSelecao.ClienteCampo4 => eTipo.ClienteCampo4,
                eTipoSelecao.ClienteCampo5 => eTipo.ClienteCampo5,
                eTipoSelecao.Coringa => eTipo.Coringa,
                eTipoSelecao.Estado => eTipo.Estado,
                eTipoSelecao.Filial => eTipo.Filial,
                eTipoSelecao.Gerente => eTipo.Gerente,
                eTipoSelecao.Grupo => eTipo.GrupoProduto,
                eTipoSelecao.Linha => eTipo.Linha,
                eTipoSelecao.Marca => eTipo.Marca,
                eTipoSelecao.Pedido => eTipo.Pedido,
                eTipoSelecao.Produto => eTipo.Produto,
                eTipoSelecao.ProdutoCampo1 => eTipo.ProdutoCampo1,
                eTipoSelecao.ProdutoCampo2 => eTipo.ProdutoCampo2,
                eTipoSelecao.ProdutoCampo3 => eTipo.ProdutoCampo3,
                eTipoSelecao.ProdutoCampo4 => eTipo.ProdutoCampo4,
                eTipoSelecao.ProdutoCampo5 => eTipo.ProdutoCampo5,
                eTipoSelecao.Regiao => eTipo.Regiao,
                eTipoSelecao.Representante => eTipo.Representante,
                eTipoSelecao.Segmento => eTipo.Segmento,
                eTipoSelecao.Subgrupo => eTipo.Subgrupo,
                eTipoSelecao.VendaCampo1 => eTipo.VendaCampo1,
                eTipoSelecao.VendaCampo2 => eTipo.VendaCampo2,
                eTipoSelecao.VendaCampo3 => eTipo.VendaCampo3,
                eTipoSelecao.VendaCampo4 => eTipo.VendaCampo4,
                eTipoSelecao.VendaCampo5 => eTipo.VendaCampo5,
                eTipoSelecao.ItemDePedido => eTipo.ItemDePedido,
                eTipoSelecao.ValorAdicional1 => eTipo.ValorAdicional1,
                eTipoSelecao.ValorAdicional2 => eTipo.ValorAdicional2,
                eTipoSelecao.ValorAdicional3 => eTipo.ValorAdicional3,
                eTipoSelecao.ValorAdicional4 => eTipo.ValorAdicional4,
                eTipoSelecao.ValorAdicional5 => eTipo.ValorAdicional5,
                eTipoSelecao.Quantidade => eTipo.Quantidade,
                eTipoSelecao.Quilos => eTipo.Quilos,
                eTipoSelecao.Litros => eTipo.Litros,
                eTipoSelecao.Metros => eTipo.Metros,
                _ => throw new System.ArgumentException("Tipo não reconhecido", "tipoSelecao"),
            };
        }
        /// <summary>
        /// Inverse of GetTipoColunaFromTipoRelatorio: GrupoProduto goes back to Grupo, and every
        /// pair listed in both methods round-trips. It also maps TipoOperacao, which the forward
        /// method rejects. So
        /// GetTipoColunaFromTipoRelatorio(GetTipoRelatorioFromTipoColuna(eTipo.TipoOperacao))
        /// throws.
        /// </summary>
        public static eTipoSelecao GetTipoRelatorioFromTipoColuna(eTipo tipo)
        {
            return tipo switch
            {
                eTipo.Canal => eTipoSelecao.Canal,
                eTipo.Cidade => eTipoSelecao.Cidade,
                eTipo.Cliente => eTipoSelecao.Cliente,
                eTipo.ClienteFiliaisAgrupadas => eTipoSelecao.ClienteFiliaisAgrupadas,
                eTipo.ClienteCampo1 => eTipoSelecao.ClienteCampo1,
                eTipo.ClienteCampo2 => eTipoSelecao.ClienteCampo2,
                eTipo.ClienteCampo3 => eTipoSelecao.ClienteCampo3,
                eTipo.ClienteCampo4 => eTipoSelecao.ClienteCampo4,
                eTipo.ClienteCampo5 => eTipoSelecao.ClienteCampo5,
                eTipo.Coringa => eTipoSelecao.Coringa,
                eTipo.Estado => eTipoSelecao.Estado,
                eTipo.Filial => eTipoSelecao.Filial,
                eTipo.Gerente => eTipoSelecao.Gerente,
                eTipo.GrupoProduto => eTipoSelecao.Grupo,
                eTipo.Linha => eTipoSelecao.Linha,
                eTipo.Marca => eTipoSelecao.Marca,
                eTipo.Pedido => eTipoSelecao.Pedido,
                eTipo.Produto => eTipoSelecao.Produto,
                eTipo.ProdutoCampo1 => eTipoSelecao.ProdutoCampo1,
                eTipo.ProdutoCampo2 => eTipoSelecao.ProdutoCampo2,
                eTipo.ProdutoCampo3 => eTipoSelecao.ProdutoCampo3,
                eTipo.ProdutoCampo4 => eTipoSelecao.ProdutoCampo4,
                eTipo.ProdutoCampo5 => eTipoSelecao.ProdutoCampo5,
                eTipo.Regiao => eTipoSelecao.Regiao,
                eTipo.Representante => eTipoSelecao.Representante,
                eTipo.Segmento => eTipoSelecao.Segmento,
                eTipo.Subgrupo => eTipoSelecao.Subgrupo,
                eTipo.VendaCampo1 => eTipoSelecao.VendaCampo1,
                eTipo.VendaCampo2 => eTipoSelecao.VendaCampo2,
                eTipo.VendaCampo3 => eTipoSelecao.VendaCampo3,
                eTipo.VendaCampo4 => eTipoSelecao.VendaCampo4,
                eTipo.VendaCampo5 => eTipoSelecao.VendaCampo5,
                eTipo.ItemDePedido => eTipoSelecao.ItemDePedido,
                eTipo.ValorAdicional1 => eTipoSelecao.ValorAdicional1,
                eTipo.ValorAdicional2 => eTipoSelecao.ValorAdicional2,
                eTipo.ValorAdicional3 => eTipoSelecao.ValorAdicional3,
                eTipo.ValorAdicional4 => eTipoSelecao.ValorAdicional4,
                eTipo.ValorAdicional5 => eTipoSelecao.ValorAdicional5,
                eTipo.Quantidade => eTipoSelecao.Quantidade,
                eTipo.Quilos => eTipoSelecao.Quilos,
                eTipo.Litros => eTipoSelecao.Litros,
                eTipo.Metros => eTipoSelecao.Metros,
                eTipo.TipoOperacao => eTipoSelecao.TipoOperacao,
                _ => throw new System.ArgumentException("Tipo não reconhecido", "tipo"),
            };
        }
        /// <summary>
        /// Styles a total column. Currency measures (Valor, Rentabilidade, ValorAdicional1 to 5)
        /// give Dinheiro, and Quantidade, Quilos, Litros and Metros give Numerico. Every other
        /// kind, such as Cliente or Margem, falls back to Texto instead of throwing.
        /// </summary>
        public static eEstiloTotalColuna GetEstiloTotalColuna(eTipoSelecao tipoRelatorio)
        {
            // The table is rebuilt on every call. Its keys must stay in step with the measures
            // that GetFormatoString, GetFormatoValor and GetType classify.
            var estilos = new System.Collections.Generic.Dictionary<eTipoSelecao, eEstiloTotalColuna>()
            {
                {  eTipoSelecao.Valor, eEstiloTotalColuna.Dinheiro },
                {  eTipoSelecao.Rentabilidade, eEstiloTotalColuna.Dinheiro },
                {  eTipoSelecao.ValorAdicional1, eEstiloTotalColuna.Dinheiro },
                {  eTipoSelecao.ValorAdicional2, eEstiloTotalColuna.Dinheiro },
                {  eTipoSelecao.ValorAdicional3, eEstiloTotalColuna.Dinheiro },
                {  eTipoSelecao.ValorAdicional4, eEstiloTotalColuna.Dinheiro },
                {  eTipoSelecao.ValorAdicional5, eEstiloTotalColuna.Dinheiro },
                {  eTipoSelecao.Quantidade, eEstiloTotalColuna.Numerico },
                {  eTipoSelecao.Quilos, eEstiloTotalColuna.Numerico },
                {  eTipoSelecao.Litros, eEstiloTotalColuna.Numerico },
                {  eTipoSelecao.Metros, eEstiloTotalColuna.Numerico }
            };

            // A missing key is the usual case for dimension kinds, so it is checked first; the
            // indexer alone would throw KeyNotFoundException.
            if (estilos.ContainsKey(tipoRelatorio))
                return estilos[tipoRelatorio];
            else
                return eEstiloTotalColuna.Texto;
        }

        /// <summary>
        /// Returns a standard .NET numeric format string. "C" is for currency measures. "N0" is for
        /// Quantidade: grouped digits and no decimals, so 1234 shows as 1,234 in an English
        /// culture. "N2" is for Quilos, Litros and Metros, so 12.5 shows as 12.50. Any other kind
        /// yields an empty string, which numeric ToString treats as the general format.
        /// </summary>
        public static string GetFormatoString(eTipoSelecao tipoSelecao)
        {
            // Quantidade uses N0 while the other three quantities use N2, which matches its int
            // type in GetType.
            return tipoSelecao switch
            {
                eTipoSelecao.Valor => "C",
                eTipoSelecao.Rentabilidade => "C",
                eTipoSelecao.Quantidade => "N0",
                eTipoSelecao.Quilos => "N2",
                eTipoSelecao.Litros => "N2",
                eTipoSelecao.Metros => "N2",
                eTipoSelecao.ValorAdicional1 => "C",
                eTipoSelecao.ValorAdicional2 => "C",
                eTipoSelecao.ValorAdicional3 => "C",
                eTipoSelecao.ValorAdicional4 => "C",
                eTipoSelecao.ValorAdicional5 => "C",
                _ => "",
            }
   ;
        }
        /// <summary>
        /// Gives the same classification as an enum. Currency measures give Dinheiro, and Quilos,
        /// Litros and Metros give DecimalDuasCasas. Everything else gives Numerico, both Quantidade
        /// and non-measure kinds.
        /// </summary>
        public static eFormatoValor GetFormatoValor(eTipoSelecao tipoRelatorio)
        {
            // The monetary array is checked first, so a kind placed in both arrays would come back
            // as Dinheiro.
            eTipoSelecao[] tiposMonetarios = new eTipoSelecao[] { eTipoSelecao.Valor, eTipoSelecao.Rentabilidade, eTipoSelecao.ValorAdicional1, eTipoSelecao.ValorAdicional2, eTipoSelecao.ValorAdicional3, eTipoSelecao.ValorAdicional4, eTipoSelecao.ValorAdicional5 };
            eTipoSelecao[] tiposDecimais = new eTipoSelecao[] { eTipoSelecao.Quilos, eTipoSelecao.Litros, eTipoSelecao.Metros };

            if (System.Linq.Enumerable.Contains(tiposMonetarios, tipoRelatorio))
                return eFormatoValor.Dinheiro;
            else if (System.Linq.Enumerable.Contains(tiposDecimais, tipoRelatorio))
                return eFormatoValor.DecimalDuasCasas;
            else
                return eFormatoValor.Numerico;
        }
        /// <summary>
        /// Gives the CLR type each measure holds: decimal for money, int for Quantidade, double for
        /// Quilos, Litros and Metros, and float for Margem. Margem is absent from the other measure
        /// methods, so it styles as Texto, formats with "" and reads as 0. Any kind not listed
        /// throws ArgumentException for tipoValor.
        /// </summary>
        public static Type GetType(eTipoSelecao tipoValor)
        {
            return tipoValor switch
            {
                eTipoSelecao.Valor => typeof(decimal),
                eTipoSelecao.Rentabilidade => typeof(decimal),
                eTipoSelecao.Quantidade => typeof(int),
                eTipoSelecao.Quilos => typeof(double),
                eTipoSelecao.Litros => typeof(double),
                eTipoSelecao.Metros => typeof(double),
                eTipoSelecao.ValorAdicional1 => typeof(decimal),
                eTipoSelecao.ValorAdicional2 => typeof(decimal),
                eTipoSelecao.ValorAdicional3 => typeof(decimal),
                eTipoSelecao.ValorAdicional4 => typeof(decimal),
                eTipoSelecao.ValorAdicional5 => typeof(decimal),
                eTipoSelecao.Margem => typeof(float),
                _ => throw new ArgumentException("Tipo inválido", "tipoValor"),
            };
        }
        /// <summary>
        /// Reads the measure picked by tipoValor from a VendaProduto. ValorAdicional1 to 5 read the
        /// properties Valor1 to Valor5. The result is boxed as object so one method serves all
        /// measure types.
        /// </summary>
        public static object GetValor(eTipoSelecao tipoValor, VendaProduto vendaProduto)
        {
            // A null row reads as zero. This 0, like the fallback arm below, is a boxed int
            // whatever type GetType reports for the kind. Unboxing it straight to decimal or
            // double throws InvalidCastException, so Convert is needed.
            if(vendaProduto == null)
                return 0;
            
            // Unlike GetType, kinds that are not listed, such as Margem, return 0 here instead of
            // throwing.
            return tipoValor switch
            {
                eTipoSelecao.Valor => vendaProduto.Valor,
                eTipoSelecao.Rentabilidade => vendaProduto.Rentabilidade,
                eTipoSelecao.Quantidade => vendaProduto.Quantidade,
                eTipoSelecao.Quilos => vendaProduto.Quilos,
                eTipoSelecao.Litros => vendaProduto.Litros,
                eTipoSelecao.Metros => vendaProduto.Metros,
                eTipoSelecao.ValorAdicional1 => vendaProduto.Valor1,
                eTipoSelecao.ValorAdicional2 => vendaProduto.Valor2,
                eTipoSelecao.ValorAdicional3 => vendaProduto.Valor3,
                eTipoSelecao.ValorAdicional4 => vendaProduto.Valor4,
                eTipoSelecao.ValorAdicional5 => vendaProduto.Valor5,
                _ => 0,
            };
        }
    }
}
