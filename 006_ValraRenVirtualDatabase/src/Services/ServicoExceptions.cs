/*
 * Five parameterless exception types, each marking a distinct failure by its type alone. None
 * carries a custom message or inner exception, so handlers must catch the specific type to tell
 * them apart.
 */
namespace ValraRen.VirtualDatabase.Services
{
    public class UsuarioSemPermissaoException : Exception
    {
        public UsuarioSemPermissaoException() : base()
        {
        }
    }

    public class BancoNaoEncontradoException : Exception
    {
        public BancoNaoEncontradoException() : base()
        {
        }
    }

    public class BancoCorrompidoException : Exception
    {
        public BancoCorrompidoException() : base()
        {
        }
    }

    public class BancoNaoLicenciadoException : Exception
    {
        public BancoNaoLicenciadoException() : base()
        {
        }
    }

    public class BancoDemonstracaoCorrompidoException : Exception
    {
        public BancoDemonstracaoCorrompidoException() : base()
        {
        }
    }
}
