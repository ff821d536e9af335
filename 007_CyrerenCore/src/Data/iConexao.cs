using System.Data;
using System.Threading.Tasks;

namespace Cyreren.Core.Data
{
    /// <summary>
    /// A connection to the sales or configuration database, as the programs use it (ConexaoSQLite).
    /// </summary>
    public interface iConexao
    {
        string StringConexao { get; }
        void AbrirConexao();
        void FecharConexao();
        void IniciarTransacao();
        void ComitarTransacao();
        void RollbackTransacao();
        void ExecutarComando(string strComando);
        void ExecutarComando(string strComando, int TempoMaximoResposta);
        DataTable RetornarDataTable(string strComando);
        Task<DataTable> RetornarDataTableAsync(string strComando);
        IDataReader RetornarLeitor(string strComando);
        Task<IDataReader> RetornarLeitorAsync(string strComando);
        object RetornarValor(string strComando);
        Task RestringePermissoesUsuarioAsync(Seguranca.Usuario usuario);
    }
}
