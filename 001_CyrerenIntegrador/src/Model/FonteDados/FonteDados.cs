/*
 * Turns raw rows from a data source into LinhaFonteDados records for import, and checks those rows
 * beforehand. Subclasses supply the rows through GetValues as string arrays. GetLinhas maps each
 * row through the layout's enabled column positions into typed fields. Validar walks the same rows
 * one by one, collecting ErroImportacao entries and the range of dates seen. Both methods
 * enumerate GetValues again, so each call reads the source anew. When the first-part CNPJ column
 * is blank, GetLinhas splits a full CNPJ column into its parts, and Validar accepts such a row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Cyreren.Integrador.Helpers;
using Cyreren.Integrador.Helpers.Extensions;

namespace Cyreren.Integrador.Model.FonteDados
{
    public abstract class FonteDados
    {
        /// <summary>
        /// PLINQ parses the rows in parallel and no AsOrdered is applied, so results need not come
        /// back in file order. The index passed to Select still counts rows from 0 in source order,
        /// and the header check and error messages rely on it. The sequence is lazy, so parsing and
        /// any exception happen only when it is enumerated, where PLINQ surfaces the exception
        /// wrapped in an AggregateException.
        /// </summary>
        public IEnumerable<LinhaFonteDados> GetLinhas(LayoutImportacao layout, bool possuiCabecalho, eSeparadorDecimal separadorDecimal, bool normaliza)
        {
            // A column that is disabled or beyond the end of this row yields "". The text is
            // trimmed; with normaliza set, its accents are removed too.
            string GetString(string[] linha, int colunasNaLinha, ColunaDestino.eTipoColunaImportacao tipoColunaImportacao)
            {
                var posicao = layout.GetPosicaoHabilitada(tipoColunaImportacao);
                if (!PossuiColuna(posicao, colunasNaLinha))
                {
                    return "";
                }
                var texto = linha[posicao.Value];
                return normaliza ? texto.RemoveAcentos() : texto.Trim();
            }

            // Convert.ToInt32 rejects text that is not a plain integer, such as a decimal, quoted
            // or blank value, with a FormatException; the row's catch turns it into a
            // line-numbered error. A disabled or missing column gives 0.
            int GetIntValue(string[] linha, int colunasNaLinha, ColunaDestino.eTipoColunaImportacao tipoColunaImportacao)
            {
                var posicao = layout.GetPosicaoHabilitada(tipoColunaImportacao);
                if (!PossuiColuna(posicao, colunasNaLinha))
                {
                    return 0;
                }
                return Convert.ToInt32(linha[posicao.Value]);
            }

            // A disabled or missing column gives 0; otherwise the text goes through GetDouble with
            // the file's decimal separator.
            double GetDoubleValue(string[] linha, int colunasNaLinha, ColunaDestino.eTipoColunaImportacao tipoColunaImportacao)
            {
                var posicao = layout.GetPosicaoHabilitada(tipoColunaImportacao);
                if (!PossuiColuna(posicao, colunasNaLinha))
                {
                    return 0;
                }
                return GetDouble(linha[posicao.Value]);
            }

            // Same as GetDoubleValue, but parsed by GetValor as decimal.
            decimal GetDecimal(string[] linha, int colunasNaLinha, ColunaDestino.eTipoColunaImportacao tipoColunaImportacao)
            {
                var posicao = layout.GetPosicaoHabilitada(tipoColunaImportacao);
                if (!PossuiColuna(posicao, colunasNaLinha))
                {
                    return 0;
                }
                return GetValor(linha[posicao.Value]);
            }

            // Rewrites the number into en-US form before parsing. With eSeparadorDecimal.Ponto,
            // commas are thousands separators and are dropped, so "1,234.5" becomes "1234.5". With
            // the other separator, dots are dropped and the comma becomes the point, so "1.234,5"
            // also becomes "1234.5". Double quotes are removed in either case, and blank text
            // gives 0.
            double GetDouble(string valor)
            {
                if (String.IsNullOrWhiteSpace(valor))
                {
                    return 0;
                }
                var valorString = (separadorDecimal == eSeparadorDecimal.Ponto ? valor.Replace(",", "") : valor.Replace(".", "").Replace(",", "."))
                                    .Replace("\"", "");
                // NumberStyles.Any also accepts signs, parentheses, exponents and the en-US
                // currency symbol. Text that still fails throws FormatException into the row's
                // catch.
                return Double.Parse(valorString, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("en-US"));
            }

            // Uses the same rewriting as GetDouble, but the result is parsed as decimal;
            // magnitudes beyond decimal's range throw OverflowException.
            decimal GetValor(string valor)
            {
                if (String.IsNullOrWhiteSpace(valor))
                {
                    return 0;
                }
                var valorString = (separadorDecimal == eSeparadorDecimal.Ponto ? valor.Replace(",", "") : valor.Replace(".", "").Replace(",", "."))
                                    .Replace("\"", "");
                return Decimal.Parse(valorString, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("en-US"));
            }

            return GetValues(layout).AsParallel().Select((linha, numeroLinha) =>
            {
                try
                {
                    // The header is recognised only by its index 0. It becomes null and is dropped
                    // by the final Where instead of being skipped at the source.
                    if (possuiCabecalho && numeroLinha == 0)
                    {
                        return null;
                    }

                    // Each row is bounded by its own length, not by the layout's column count, so
                    // a short row just yields empty or zero values for the columns it lacks.
                    var colunasNaLinha = linha.Length;

                    var posicaoCNPJParte1 = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.CNPJParte1);
                    var posicaoCNPJParte2 = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.CNPJParte2);
                    var posicaoCNPJ = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.CNPJ);

                    // CNPJ values are taken raw here, without the trimming or accent removal that
                    // GetString applies.
                    var cnpj1 = PossuiColuna(posicaoCNPJParte1, colunasNaLinha) ? linha[posicaoCNPJParte1.Value] : "";
                    var cnpj2 = PossuiColuna(posicaoCNPJParte2, colunasNaLinha) ? linha[posicaoCNPJParte2.Value] : "";
                    var cnpjCompleto = PossuiColuna(posicaoCNPJ, colunasNaLinha) ? linha[posicaoCNPJ.Value] : "";

                    // The full CNPJ replaces both parts only when part 1 is blank. A row with part
                    // 1 filled keeps its own part 2, even if a full CNPJ is also present.
                    if (!String.IsNullOrWhiteSpace(cnpjCompleto) && String.IsNullOrWhiteSpace(cnpj1))
                    {
                        var (parte1, parte2) = SepararCNPJCompleto(cnpjCompleto);
                        cnpj1 = parte1;
                        cnpj2 = parte2;
                    }

                    // Each field maps one destination column type. Text fields fall back to "" and
                    // numeric fields to 0 when the column is disabled or lies past the row's end.
                    var result = new LinhaFonteDados
                    {
                        Nota = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.NF),
                        Filial = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Filial),
                        Estado = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Estado),
                        Cidade = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Cidade),
                        Regiao = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Regiao),
                        Gerente = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Gerente),
                        Representante = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Representante),
                        Canal = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Canal),
                        Segmento = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Segmento),
                        Marca = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Marca),
                        Linha = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Linha),
                        Grupo = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Grupo),
                        Subgrupo = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Subgrupo),
                        Produto = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Produto),
                        Cliente = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Cliente),
                        Coringa = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Coringa),
                        Dia = GetIntValue(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Dia),
                        Mes = GetIntValue(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Mes),
                        Ano = GetIntValue(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Ano),
                        Valor = GetDecimal(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Valor),
                        Rentabilidade = GetDecimal(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Rentabilidade),
                        Quantidade = GetDoubleValue(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Quantidade),
                        Quilos = GetDoubleValue(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Quilos),
                        Litros = GetDoubleValue(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Litros),
                        Metros = GetDoubleValue(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Metros),
                        CNPJInicial = cnpj1,
                        CNPJFinal = cnpj2,
                        Endereco = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Endereco),
                        CEP = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.CEP),
                        Telefone = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Telefone),
                        Email = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Email),
                        Observacoes = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.Observacoes),
                        Valor1 = GetDecimal(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra1),
                        Valor2 = GetDecimal(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra2),
                        Valor3 = GetDecimal(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra3),
                        Valor4 = GetDecimal(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra4),
                        Valor5 = GetDecimal(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra5),
                        CampoVenda1 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.PedidoCampoExtra1),
                        CampoVenda2 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.PedidoCampoExtra2),
                        CampoVenda3 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.PedidoCampoExtra3),
                        CampoVenda4 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.PedidoCampoExtra4),
                        CampoVenda5 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.PedidoCampoExtra5),
                        CampoProduto1 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ProdutoCampoExtra1),
                        CampoProduto2 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ProdutoCampoExtra2),
                        CampoProduto3 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ProdutoCampoExtra3),
                        CampoProduto4 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ProdutoCampoExtra4),
                        CampoProduto5 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ProdutoCampoExtra5),
                        CampoCliente1 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ClienteCampoExtra1),
                        CampoCliente2 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ClienteCampoExtra2),
                        CampoCliente3 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ClienteCampoExtra3),
                        CampoCliente4 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ClienteCampoExtra4),
                        CampoCliente5 = GetString(linha, colunasNaLinha, ColunaDestino.eTipoColunaImportacao.ClienteCampoExtra5),
                    };
                    result.Normaliza();
                    return result;
                }
                catch (Exception e)
                {
                    // numeroLinha + 1 is a 1-based count over everything GetValues yields, header
                    // included, so it matches the row counter i that Validar reports.
                    Serilog.Log.Error(e, $"[Retorno de linhas]: Erro ao extrair valores do arquivo. Linha {numeroLinha + 1}");
                    // The new exception carries the row number and the original message, but not
                    // the original exception as its inner exception; the full detail is only in
                    // the log entry above.
                    throw new Exception($"Erro na linha {numeroLinha + 1}: {e.Message}");
                }
            }).Where(x => x != null);
        }

        /// <summary>
        /// The comparison is lifted over int?, so a null position (a column disabled in the layout)
        /// compares false and counts as absent. A position equal to the row length is absent too,
        /// for example position 5 in a 5-field row.
        /// </summary>
        private bool PossuiColuna(int? numeroColuna, int colunasNaLinha)
        {
            return numeroColuna < colunasNaLinha;
        }

        /// <summary>
        /// Splits the result of NumbersOnly into the two stored CNPJ parts. From "12345678000190",
        /// cnpj1 gets "12345678" and cnpj2 "0001", and the last two characters are dropped. A
        /// 6-character result gives all 6 to cnpj1 and "" to cnpj2, and a 10-character one gives
        /// cnpj2 only 2. Math.Min keeps Substring within bounds for short input.
        /// </summary>
        internal static (string cnpj1, string cnpj2) SepararCNPJCompleto(string cnpjCompleto)
        {
            var cnpjDigits = cnpjCompleto.NumbersOnly();
            var tamanho = cnpjDigits.Length;
            var cnpj1 = cnpjDigits.Substring(0, Math.Min(8, tamanho));
            var cnpj2 = tamanho > 8 ? cnpjDigits.Substring(8, Math.Min(4, tamanho - 8)) : "";
            return (cnpj1, cnpj2);
        }

        /// <summary>
        /// Reads every row in sequence, not in parallel, and does not throw for bad data. Each
        /// problem becomes an ErroImportacao tagged with the row counter i, which starts at 1 and
        /// includes the header. Cancelling the token raises OperationCanceledException, checked
        /// once every 100 rows.
        /// </summary>
        public ValidacaoResult Validar(DateTime[] datas, bool completa, bool adicionaDataExistente, LayoutImportacao layout, bool possuiCabecalho, CancellationToken cancellationToken)
        {
            var erros = new List<ErroImportacao>();
            var i = 0;
            // Positions are resolved once, before the loop; null means the column is disabled,
            // which PossuiColuna treats as absent.
            var posicaoNF = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.NF);
            var posicaoProduto = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Produto);
            var posicaoCliente = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Cliente);
            var posicaoDia = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Dia);
            var posicaoMes = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Mes);
            var posicaoAno = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Ano);
            var posicaoValor = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Valor);
            var posicaoRentabilidade = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Rentabilidade);
            var posicaoQuantidade = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Quantidade);
            var posicaoQuilos = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Quilos);
            var posicaoLitros = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Litros);
            var posicaoMetros = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.Metros);
            var posicaoCNPJParte1 = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.CNPJParte1);
            var posicaoCNPJCompleto = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.CNPJ);
            var posicaoValor1 = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra1);
            var posicaoValor2 = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra2);
            var posicaoValor3 = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra3);
            var posicaoValor4 = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra4);
            var posicaoValor5 = layout.GetPosicaoHabilitada(ColunaDestino.eTipoColunaImportacao.ItemPedidoValorExtra5);

            // The bounds start inverted so the first date seen sets both ends. With no data rows,
            // the returned Periodo keeps MaxValue as its start and MinValue as its end.
            var dataInicial = DateTime.MaxValue;
            var dataFinal = DateTime.MinValue;
            var numeroColunas = layout.NumeroColunas;
            foreach (var linha in GetValues(layout))
            {
                // The check runs before i++, so cancellation is tested at rows 1, 101, 201 and so
                // on.
                if (i % 100 == 0)
                {
                    cancellationToken.ThrowIfCancellationRequested();
                }
                i++;
                if (i == 1 && possuiCabecalho)
                {
                    continue;
                }
                // Unlike GetLinhas, fields past the layout's NumeroColunas count as absent even
                // when the row is longer.
                var colunasNaLinha = Math.Min(numeroColunas, linha.Length);
                for (int c = 0; c < colunasNaLinha; c++)
                {
                    // Accent removal overwrites the array in place, touching only the fields
                    // within colunasNaLinha. No trimming is done, so surrounding spaces reach the
                    // checks below.
                    linha[c] = linha[c].RemoveAcentos();
                }
                var valorNF = PossuiColuna(posicaoNF, colunasNaLinha) ? linha[posicaoNF.Value] : "";
                var valorProduto = PossuiColuna(posicaoProduto, colunasNaLinha) ? linha[posicaoProduto.Value] : "";
                var valorCliente = PossuiColuna(posicaoCliente, colunasNaLinha) ? linha[posicaoCliente.Value] : "";
                var valorDia = PossuiColuna(posicaoDia, colunasNaLinha) ? linha[posicaoDia.Value] : "";
                var valorMes = PossuiColuna(posicaoMes, colunasNaLinha) ? linha[posicaoMes.Value] : "";
                var valorAno = PossuiColuna(posicaoAno, colunasNaLinha) ? linha[posicaoAno.Value] : "";
                var valor = PossuiColuna(posicaoValor, colunasNaLinha) ? linha[posicaoValor.Value] : "";
                var rentabilidade = PossuiColuna(posicaoRentabilidade, colunasNaLinha) ? linha[posicaoRentabilidade.Value] : "";
                var quantidade = PossuiColuna(posicaoQuantidade, colunasNaLinha) ? linha[posicaoQuantidade.Value] : "";
                var quilos = PossuiColuna(posicaoQuilos, colunasNaLinha) ? linha[posicaoQuilos.Value] : "";
                var litros = PossuiColuna(posicaoLitros, colunasNaLinha) ? linha[posicaoLitros.Value] : "";
                var metros = PossuiColuna(posicaoMetros, colunasNaLinha) ? linha[posicaoMetros.Value] : "";
                var cnpj1 = PossuiColuna(posicaoCNPJParte1, colunasNaLinha) ? linha[posicaoCNPJParte1.Value] : "";
                // Below, the full CNPJ only serves to accept a row whose part 1 is blank.
                var cnpjCompleto = PossuiColuna(posicaoCNPJCompleto, colunasNaLinha) ? linha[posicaoCNPJCompleto.Value] : "";
                var valor1 = PossuiColuna(posicaoValor1, colunasNaLinha) ? linha[posicaoValor1.Value] : "";
                var valor2 = PossuiColuna(posicaoValor2, colunasNaLinha) ? linha[posicaoValor2.Value] : "";
                var valor3 = PossuiColuna(posicaoValor3, colunasNaLinha) ? linha[posicaoValor3.Value] : "";
                var valor4 = PossuiColuna(posicaoValor4, colunasNaLinha) ? linha[posicaoValor4.Value] : "";
                var valor5 = PossuiColuna(posicaoValor5, colunasNaLinha) ? linha[posicaoValor5.Value] : "";

                // The date is built as year-month-day joined with hyphens and read by
                // DateTime.TryParse in the current culture. If all three parts are missing, the
                // text is "--" and fails.
                if (DateTime.TryParse(valorAno + "-" + valorMes + "-" + valorDia, out DateTime data))
                {
                    // An existing date is an error only for a partial import that does not allow
                    // adding to existing dates.
                    if (!completa && !adicionaDataExistente && datas.Contains(data))
                    {
                        erros.Add(new ErroImportacao(i, eTipoErro.DataJaExistente, data.ToShortDateString()));
                    }
                }
                else
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.DataInvalida, valorDia + "/" + valorMes + "/" + valorAno));
                }
                // When parsing failed, data holds DateTime.MinValue, the value TryParse leaves. It
                // still goes through the range update and sets dataInicial to MinValue.
                if (data < dataInicial)
                {
                    dataInicial = data;
                }
                if (data > dataFinal)
                {
                    dataFinal = data;
                }
                // These checks use TryParse with the current culture and default styles,
                // independently of the eSeparadorDecimal that GetLinhas uses later. Valor and
                // Rentabilidade are checked as decimal; the measures and extra values are checked
                // as double.
                if (!String.IsNullOrEmpty(valor) && !Decimal.TryParse(valor, out decimal resultado))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.ValorNaoNumerico, valor));
                }
                if (!String.IsNullOrEmpty(rentabilidade) && !Decimal.TryParse(rentabilidade, out resultado))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.RentabilidadeNaoNumerica, rentabilidade));
                }
                if (!String.IsNullOrEmpty(quantidade) && !Double.TryParse(quantidade, out double numero))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.QuantidadeNaoNumerica, quantidade));
                }
                if (!String.IsNullOrEmpty(litros) && !Double.TryParse(litros, out numero))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.LitrosNaoNumerico, litros));
                }
                if (!String.IsNullOrEmpty(quilos) && !Double.TryParse(quilos, out numero))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.QuilosNaoNumerico, quilos));
                }
                if (!String.IsNullOrEmpty(metros) && !Double.TryParse(metros, out numero))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.MetrosNaoNumerico, metros));
                }
                // The extra values skip whitespace-only text through IsNullOrWhiteSpace, while the
                // fields above use IsNullOrEmpty, so a field of spaces there is reported as
                // non-numeric.
                if (!String.IsNullOrWhiteSpace(valor1) && !Double.TryParse(valor1, out numero))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.Valor1NaoNumerico, valor1));
                }
                if (!String.IsNullOrWhiteSpace(valor2) && !Double.TryParse(valor2, out numero))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.Valor2NaoNumerico, valor2));
                }
                if (!String.IsNullOrWhiteSpace(valor3) && !Double.TryParse(valor3, out numero))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.Valor3NaoNumerico, valor3));
                }
                if (!String.IsNullOrWhiteSpace(valor4) && !Double.TryParse(valor4, out numero))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.Valor4NaoNumerico, valor4));
                }
                if (!String.IsNullOrWhiteSpace(valor5) && !Double.TryParse(valor5, out numero))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.Valor5NaoNumerico, valor5));
                }
                // NF, Produto and Cliente are required; a disabled or missing column counts as
                // blank and is reported as well.
                if (String.IsNullOrWhiteSpace(valorNF))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.NotaObrigatoria, valorNF));
                }
                if (String.IsNullOrWhiteSpace(valorProduto))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.ProdutoObrigatorio, valorProduto));
                }
                if (String.IsNullOrWhiteSpace(valorCliente))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.ClienteObrigatorio, valorCliente));
                }
                // Either CNPJ part 1 or a full CNPJ satisfies the requirement. The error records
                // cnpj1 even though it is empty.
                if (String.IsNullOrWhiteSpace(cnpj1) && String.IsNullOrWhiteSpace(cnpjCompleto))
                {
                    erros.Add(new ErroImportacao(i, eTipoErro.CNPJInicialObrigatorio, cnpj1));
                }
            }
            return new ValidacaoResult()
            {
                Erros = erros,
                PeriodoAnalisado = new Periodo(dataInicial, dataFinal)
            };
        }

        /// <summary>
        /// Erros holds the problems in row order; PeriodoAnalisado spans the smallest and largest
        /// dates seen.
        /// </summary>
        public struct ValidacaoResult
        {
            public List<ErroImportacao> Erros;
            public Periodo PeriodoAnalisado;
        }

        /// <summary>
        /// Yields each source row split into fields, which GetLinhas and Validar index by layout
        /// position.
        /// </summary>
        public abstract IEnumerable<string[]> GetValues(LayoutImportacao layout);
        public abstract int GetNumeroColunas();
        public abstract bool ColunasTemTamanhoFixo { get; }
        public abstract string Caminho { get; }
    }
}
