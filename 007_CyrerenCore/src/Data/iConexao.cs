using System.Data;

namespace Cyreren.Core.Data
{
    /// <summary>
    /// A connection to the sales or configuration database, as the programs use it (ConexaoSQLite).
    /// </summary>
    public interface iConexao
    {
        string StringConexao { get; }
        void FecharConexao();
        void ExecutarComando(string strComando);
        IDataReader RetornarLeitor(string strComando);
    }
}
