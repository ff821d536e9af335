using Cyreren.Core.Helpers;
using Xunit;

namespace Cyreren.Core.Tests;

public class CriptografiaTests
{
    [Fact]
    public void DatabasePasswordIsTheSha256HexOfTheKey()
    {
        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", Criptografia.Criptografia.CriptografarSemVolta("abc"));
        Assert.Equal(Criptografia.Criptografia.CriptografarSemVolta("CHAVE-Ç"), DatabaseHelpers.GetSenhaBanco("CHAVE-Ç"));
#if NETFRAMEWORK
        var cifrado = Criptografia.Criptografia.EncriptarParaUsuarioAtual("licença ✓");
        Assert.DoesNotContain("licen", cifrado);
        Assert.Equal("licença ✓", Criptografia.Criptografia.DesencriptarParaComputadorAtual(cifrado));
#endif
    }
}
