/*
 * Read-only state model with an ID and name, settable only inside the class.
 */
namespace Cyreren.Analises.Model
{
    public class Estado
    {
        public int ID { get; private set; }
        public string Nome { get; private set; }
    }
}
