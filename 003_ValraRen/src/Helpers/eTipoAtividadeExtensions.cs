/*
 * Maps each eTipoAtividade to its feminine Portuguese label. Any value outside the five listed
 * cases throws.
 */
using ValraRen.Model;
using System;

namespace ValraRen.Helpers;

public static class eTipoAtividadeExtensions
{
    public static string GetDescricaoFeminino(this eTipoAtividade tipoAtividade) =>
        tipoAtividade switch
        {
            eTipoAtividade.Ativo => "Ativa",
            eTipoAtividade.Inativo => "Inativa",
            eTipoAtividade.Novo => "Nova",
            eTipoAtividade.QuaseInativo => "Quase inativa",
            eTipoAtividade.Recuperado => "Recuperada",
            _ => throw new Exception("Tipo não reconhecido")
        };
}
