using System.Security.Cryptography;
using System.Text;

namespace Cyreren.Services.Helpers;

/// <summary>
/// DPAPI with LocalMachine scope: what one computer encrypts only that computer decrypts (Windows
/// only). CriptografarSemVolta is a one-way SHA-256.
/// </summary>
public static class CriptografiaHelpers
{
    public static string EncriptarParaComputadorAtual(string valor)
    {
        byte[] bytes = Encoding.Unicode.GetBytes(valor);
        byte[] protectedBytes = ProtectedData.Protect(bytes, null, DataProtectionScope.LocalMachine);
        return Convert.ToBase64String(protectedBytes);
    }

    public static string DesencriptarParaComputadorAtual(string valorEncriptado)
    {
        byte[] protectedBytes = Convert.FromBase64String(valorEncriptado);
        byte[] bytes = ProtectedData.Unprotect(protectedBytes, null, DataProtectionScope.LocalMachine);
        return Encoding.Unicode.GetString(bytes);
    }

    /// <summary>
    /// 64 lowercase hex characters of the SHA-256 of the UTF-8 text.
    /// </summary>
    public static string CriptografarSemVolta(string valor)
    {
        byte[] data = SHA256.HashData(Encoding.UTF8.GetBytes(valor));
        return Convert.ToHexStringLower(data);
    }
}
