/*
 * Holds one cached record that pairs a CNPJ with its DadosReceita and the date the record was last
 * updated.
 */
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato;

namespace ValraRen.Services.Receita
{
    public class ReceitaCacheItem
    {
        public required string Cnpj { get; set; }
        public required DadosReceita DadosReceita { get; set; }
        public required DateOnly DataAtualizacao { get; set; }
    }
}
