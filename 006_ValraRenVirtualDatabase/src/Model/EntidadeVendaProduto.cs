/*
 * Pairs an optional Entidade with an optional VendaProduto; both start null and are set
 * independently.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.VirtualDatabase.Model
{
    public class EntidadeVendaProduto
    {
        public Entidade? Entidade { get; set; }
        public VendaProduto? VendaProduto { get; set; }
    }
}
