/*
 * Mutable name/value pair holding one configuration setting as text.
 */
namespace Cyreren.Analises.Model
{
    public class Propriedade
    {
        public string Nome { get; set; }
        public string Valor { get; set; }

        public Propriedade(string Nome, string Valor)
        {
            this.Nome = Nome;
            this.Valor = Valor;
        }
    }
}
