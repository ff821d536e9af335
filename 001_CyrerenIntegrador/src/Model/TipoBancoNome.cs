/*
 * Pairs an eTipoDatabase value with a display name; both can be changed after construction.
 */
namespace Cyreren.Integrador.Model
{
    public class TipoBancoNome
    {
        public TipoBancoNome(eTipoDatabase tipoBanco, string nome)
        {
            TipoBanco = tipoBanco;
            Nome = nome;
        }

        public eTipoDatabase TipoBanco { get; set; }

        public string Nome { get; set; }
    }
}
