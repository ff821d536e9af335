/*
 * Converts strings with Windows DPAPI and with SHA-256. The DPAPI pair are inverses: UTF-16 bytes
 * are protected at machine scope and carried as Base64, so any account on the same machine can
 * reverse them. CriptografarSemVolta gives a digest that cannot be reversed.
 */
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace SQLiteWrapper.Criptografia
{
    public class Criptografia
    {
        public static string EncriptarParaUsuarioAtual(string valor)
        {
            byte[] bytes = Encoding.Unicode.GetBytes(valor);
            byte[] protectedBytes = ProtectedData.Protect(bytes, null, DataProtectionScope.LocalMachine);
            return System.Convert.ToBase64String(protectedBytes);
        }

        public static string DesencriptarParaComputadorAtual(string valorEncriptado)
        {
            byte[] protectedBytes = System.Convert.FromBase64String(valorEncriptado);
            byte[] bytes = ProtectedData.Unprotect(protectedBytes, null, DataProtectionScope.LocalMachine);
            return Encoding.Unicode.GetString(bytes);
        }

        public static string CriptografarSemVolta(string valor)
        {
            using (var sha256 = SHA256.Create())
            {
                // Convert the input string to a byte array and compute the hash.  
                byte[] data = sha256.ComputeHash(Encoding.UTF8.GetBytes(valor));
                // Each of the 32 hash bytes becomes two lowercase hex digits, so 0x0A becomes "0a"
                // and the result has 64 characters.
                return string.Concat(data.Select(item => item.ToString("x2")));
            }
        }
    }
}
