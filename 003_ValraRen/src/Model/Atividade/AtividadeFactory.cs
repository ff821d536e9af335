/*
 * Maps each handled eTipoAtividade value to a new instance of its IAtividade class, so callers can
 * get labels and brushes from an enum value alone.
 */
using System;

namespace ValraRen.Model.Atividade
{
    public static class AtividadeFactory
    {
        public static IAtividade GetAtividade(eTipoAtividade tipoAtividade)
        {
            // Every call allocates a fresh object. Any value without a case below throws
            // IndexOutOfRangeException rather than returning null.
            switch (tipoAtividade)
            {
                case eTipoAtividade.Ativo:
                    return new AtividadeAtivo();
                case eTipoAtividade.Novo:
                    return new AtividadeNovo();
                case eTipoAtividade.Recuperado:
                    return new AtividadeRecuperado();
                case eTipoAtividade.QuaseInativo:
                    return new AtividadeQuaseInativo();
                case eTipoAtividade.Inativo:
                    return new AtividadeInativo();
                default:
                    throw new IndexOutOfRangeException("Tipo de atividade não encontrado");
            }
        }

    }
}
