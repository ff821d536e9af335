/*
 * Row model for selectable lists. It pairs an id and display text with a check flag and an
 * optional CNPJ, sales total and item count. The constructor overloads differ only in which
 * optional fields they set, and fields left out keep their defaults (null or 0).
 */
namespace Cyreren.Analises.Model
{
    public class ItemLista
    {
        public int Id { get; set; }
        public string Valor { get; set; }
        public bool Check { get; set; }
        public string Cnpj { get; set; }
        public decimal Vendas { get; set; }
        public int Itens { get; set; }

        public ItemLista()
        {

        }

        public ItemLista(int id, string valor, bool check)
        {
            Id = id;
            Valor = valor;
            Check = check;
        }

        public ItemLista(int id, string valor, bool check, string cnpj)
        {
            Id = id;
            Valor = valor;
            Check = check;
            Cnpj = cnpj;
        }

        /// <summary>
        /// This overload and the one taking a string cnpj are told apart only by the type of the
        /// fourth argument.
        /// </summary>
        public ItemLista(int id, string valor, bool check, decimal vendas)
        {
            Id = id;
            Valor = valor;
            Check = check;
            Vendas = vendas;
        }

        public ItemLista(int id, string valor, bool check, string cnpj, decimal vendas)
        {
            Id = id;
            Valor = valor;
            Check = check;
            Cnpj = cnpj;
            Vendas = vendas;
        }

        public ItemLista(int id, string valor, bool check, decimal vendas, int itens)
        {
            Id = id;
            Valor = valor;
            Check = check;
            Vendas = vendas;
            Itens = itens;
        }

        public ItemLista(int id, string valor, bool check, string cnpj, decimal vendas, int itens)
        {
            Id = id;
            Valor = valor;
            Check = check;
            Cnpj = cnpj;
            Vendas = vendas;
            Itens = itens;
        }
    }
}
