/*
 * Offers machine-scoped DPAPI protection with Base64 text output, and a one-way SHA-256 hash
 * returned as lowercase hex. Unprotecting only works on the machine that protected the value. The
 * hash is what DatabaseHelpers uses to turn a license key into a database password.
 */
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace SQLiteWrapper.Helpers
{
    public static class CriptografiaHelpers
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
                // Thirty-two hash bytes each become two lowercase hex digits, so the output always
                // has 64 characters; for example, 0xFF becomes "ff".
                return string.Concat(data.Select(item => item.ToString("x2")));
            }
        }
    }
}
