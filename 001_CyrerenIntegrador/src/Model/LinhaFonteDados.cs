/*
 * Holds one imported sales record split into three groups: fact data (document, date parts, sales
 * dimensions and numeric measures), customer data and product data. Instances start empty and are
 * filled one property at a time. Normaliza is then called to put placeholder values into the
 * dimension fields that must not be empty. CNPJTotal is derived from the two CNPJ parts each time
 * it is read and is never stored.
 */
namespace Cyreren.Integrador.Model
{
    public class LinhaFonteDados
    {
        #region Fato

        public string Nota { set; get; }
        /// <summary>
        /// The date is kept as separate day, month and year integers with no validation, so a value
        /// such as month 13 is accepted.
        /// </summary>
        public int Dia { set; get; }
        public int Mes { set; get; }
        public int Ano { set; get; }
        public string Filial { set; get; }
        public string Representante { set; get; }
        public string Regiao { set; get; }
        public string Gerente { set; get; }
        public string Canal { set; get; }
        public string Segmento { set; get; }
        public string CampoVenda1 { set; get; }
        public string CampoVenda2 { set; get; }
        public string CampoVenda3 { set; get; }
        public string CampoVenda4 { set; get; }
        public string CampoVenda5 { set; get; }
        public string Coringa { set; get; }
        /// <summary>
        /// Monetary measures use decimal, while Quantidade, Quilos, Litros and Metros use double.
        /// </summary>
        public decimal Valor { set; get; }
        public double Quantidade { set; get; }
        public decimal Rentabilidade { set; get; }
        public double Quilos { set; get; }
        public double Litros { set; get; }
        public double Metros { set; get; }
        public decimal Valor1 { set; get; }
        public decimal Valor2 { set; get; }
        public decimal Valor3 { set; get; }
        public decimal Valor4 { set; get; }
        public decimal Valor5 { set; get; }

        #endregion

        #region Cliente

        public string Cliente { set; get; }
        public string Estado { set; get; }
        public string Cidade { set; get; }
        public string CNPJInicial { set; get; }
        public string CNPJFinal { set; get; }
        public string Endereco { set; get; }
        public string CEP { set; get; }
        public string Telefone { set; get; }
        public string Email { set; get; }
        public string Observacoes { set; get; }
        public string CampoCliente1 { set; get; }
        public string CampoCliente2 { set; get; }
        public string CampoCliente3 { set; get; }
        public string CampoCliente4 { set; get; }
        public string CampoCliente5 { set; get; }

        #endregion

        #region Produto

        public string Produto { set; get; }
        public string Marca { set; get; }
        public string Linha { set; get; }
        public string Grupo { set; get; }
        public string Subgrupo { set; get; }
        public string CampoProduto1 { set; get; }
        public string CampoProduto2 { set; get; }
        public string CampoProduto3 { set; get; }
        public string CampoProduto4 { set; get; }
        public string CampoProduto5 { set; get; }

        #endregion

        #region ReadOnly

        /// <summary>
        /// String concatenation treats a null part as empty. CNPJInicial "12345678" with CNPJFinal
        /// null gives "12345678", and after Normaliza it gives "123456789999".
        /// </summary>
        public string CNPJTotal
        {
            get { return CNPJInicial + CNPJFinal; }
        }

        #endregion

        #region Construtor

        public LinhaFonteDados()
        {
        }

        #endregion

        #region Métodos

        /// <summary>
        /// Replaces null or empty values of Filial, Regiao, Gerente, Representante, Canal,
        /// Segmento, Marca, Linha, Grupo, Subgrupo and Coringa with "ND". Whitespace-only strings
        /// are kept as they are. Nota, Cliente, Produto, CNPJInicial and the numbered Campo fields
        /// are not touched.
        /// </summary>
        public void Normaliza()
        {
            if (string.IsNullOrEmpty(this.Filial))
            {
                this.Filial = "ND";
            }

            if (string.IsNullOrEmpty(this.Regiao))
            {
                this.Regiao = "ND";
            }

            if (string.IsNullOrEmpty(this.Gerente))
            {
                this.Gerente = "ND";
            }

            if (string.IsNullOrEmpty(this.Representante))
            {
                this.Representante = "ND";
            }

            if (string.IsNullOrEmpty(this.Canal))
            {
                this.Canal = "ND";
            }

            if (string.IsNullOrEmpty(this.Segmento))
            {
                this.Segmento = "ND";
            }

            if (string.IsNullOrEmpty(this.Marca))
            {
                this.Marca = "ND";
            }

            if (string.IsNullOrEmpty(this.Linha))
            {
                this.Linha = "ND";
            }

            if (string.IsNullOrEmpty(this.Grupo))
            {
                this.Grupo = "ND";
            }

            if (string.IsNullOrEmpty(this.Subgrupo))
            {
                this.Subgrupo = "ND";
            }
            if (string.IsNullOrEmpty(this.Coringa))
            {
                this.Coringa = "ND";
            }

            // Unlike the text dimensions, a missing CNPJFinal gets the placeholder "9999", so
            // CNPJTotal always carries a four-character suffix in that case.
            if (string.IsNullOrEmpty(this.CNPJFinal))
            {
                this.CNPJFinal = "9999";
            }
        }
        #endregion
    }
}
