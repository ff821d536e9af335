/*
 * Three string transforms: Base64 text of a value protected with DPAPI at machine scope, its
 * reverse, and a one-way SHA-256 digest written as lowercase hex.
 */
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Cyreren.Core.Criptografia
{
    public class Criptografia
    {
        public static string EncriptarParaUsuarioAtual(string valor)
        {
            // UTF-16 bytes are protected at LocalMachine scope, so the text is restored on the
            // same computer; the decoder must also use Encoding.Unicode.
            return Convert.ToBase64String(ProtectedData.Protect(Encoding.Unicode.GetBytes(valor), null, DataProtectionScope.LocalMachine));
        }
        public static string DesencriptarParaComputadorAtual(string valorEncriptado)
        {
            byte[] dataUnprotected = ProtectedData.Unprotect(Convert.FromBase64String(valorEncriptado), null, DataProtectionScope.LocalMachine);
            return Encoding.Unicode.GetString(dataUnprotected);
        }

        public static string CriptografarSemVolta(string valor)
        {
            // 32 hash bytes become 64 hex characters, two per byte, e.g. 0x0f gives 0f.
            using (SHA256 sha256Hash = SHA256.Create())
            {
                // ComputeHash - returns byte array
                byte[] bytes = sha256Hash.ComputeHash(Encoding.UTF8.GetBytes(valor));

                // Convert byte array to a string
                return string.Concat(bytes.Select(item => item.ToString("x2")));
            }
        }
    }
}
