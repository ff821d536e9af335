/*
 * Pairs a client ID with an ABC classification and a ranking position.
 */
using ValraRen.Model;

namespace ValraRen.Services;

public class ClienteClassificacaoABC
{
    public int ClienteID { get; set; }
    public eClassificacaoABC Classificacao { get; set; }
    public int Posicao { get; set; }

}
