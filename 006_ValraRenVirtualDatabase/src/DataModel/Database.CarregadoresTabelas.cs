/*
 * Loads the lookup tables of the partial Database class as hash sets. Each loader finds the first
 * entry in Tipos whose TipoColuna equals one eTipo value and passes it, with the default
 * permission filters, to GetHashset. It then stores the awaited set in its matching field and also
 * returns it. These fields are state shared with the rest of the class, so calling a loader again
 * replaces the earlier set. Tipos must hold an entry for every eTipo used here, because First
 * throws InvalidOperationException when nothing matches.
 */
using Dapper;
using Cyreren.Helpers;
using Cyreren.Services.Model;
using static Cyreren.Services.Model.Tipo;

using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Threading.Tasks;

namespace ValraRen.VirtualDatabase.DataModel
{
    public partial class Database : IDisposable
    {
        /// <summary>
        /// The assignment expression yields the value just stored, so the caller and _filiais
        /// receive the same set reference.
        /// </summary>
        private async Task<HashSet<Filial>> GetFiliais(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _filiais = await GetHashset<Filial>(Tipos.First(t => t.TipoColuna == eTipo.Filial), filtrosPadrao);
        }

        /// <summary>
        /// Gerentes are selected by eTipo.RepresentanteGerente, a different value from the
        /// eTipo.Representante that GetRepresentantes uses below.
        /// </summary>
        private async Task<HashSet<Gerente>> GetGerentes(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _gerentes = await GetHashset<Gerente>(Tipos.First(t => t.TipoColuna == eTipo.RepresentanteGerente), filtrosPadrao);
        }

        private async Task<HashSet<Grupo>> GetGrupos(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            // Grupo, Subgrupo, Linha and Marca each map to their own Produto eTipo value, and each
            // fills only its own field.
            return _grupos = await GetHashset<Grupo>(Tipos.First(t => t.TipoColuna == eTipo.ProdutoGrupo), filtrosPadrao);
        }

        private async Task<HashSet<Subgrupo>> GetSubgrupos(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _subgrupos = await GetHashset<Subgrupo>(Tipos.First(t => t.TipoColuna == eTipo.ProdutoSubgrupo), filtrosPadrao);
        }

        private async Task<HashSet<Linha>> GetLinhas(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _linhas = await GetHashset<Linha>(Tipos.First(t => t.TipoColuna == eTipo.ProdutoLinha), filtrosPadrao);
        }

        private async Task<HashSet<Marca>> GetMarcas(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _marcas = await GetHashset<Marca>(Tipos.First(t => t.TipoColuna == eTipo.ProdutoMarca), filtrosPadrao);
        }

        private async Task<HashSet<Regiao>> GetRegioes(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _regioes = await GetHashset<Regiao>(Tipos.First(t => t.TipoColuna == eTipo.Regiao), filtrosPadrao);
        }

        private async Task<HashSet<Representante>> GetRepresentantes(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _representantes = await GetHashset<Representante>(Tipos.First(t => t.TipoColuna == eTipo.Representante), filtrosPadrao);
        }

        private async Task<HashSet<Segmento>> GetSegmentos(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            // If Tipos held several entries with the same TipoColuna, only the first would be
            // used.
            return _segmentos = await GetHashset<Segmento>(Tipos.First(t => t.TipoColuna == eTipo.Segmento), filtrosPadrao);
        }

        /// <summary>
        /// The four ClienteCampo loaders differ only in the eTipo value and the field they fill.
        /// Adding another one needs both a matching field and a Tipos entry for it.
        /// </summary>
        private async Task<HashSet<ClienteCampo1>> GetClientesCampos1(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _clientesCampos1 = await GetHashset<ClienteCampo1>(Tipos.First(t => t.TipoColuna == eTipo.ClienteCampo1), filtrosPadrao);
        }

        private async Task<HashSet<ClienteCampo2>> GetClientesCampos2(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _clientesCampos2 = await GetHashset<ClienteCampo2>(Tipos.First(t => t.TipoColuna == eTipo.ClienteCampo2), filtrosPadrao);
        }

        private async Task<HashSet<ClienteCampo3>> GetClientesCampos3(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            return _clientesCampos3 = await GetHashset<ClienteCampo3>(Tipos.First(t => t.TipoColuna == eTipo.ClienteCampo3), filtrosPadrao);
        }

        private async Task<HashSet<ClienteCampo4>> GetClientesCampos4(IEnumerable<ConjuntoPermissao> filtrosPadrao)
        {
            // filtrosPadrao is passed through untouched here, and any filtering by it happens
            // inside GetHashset.
            return _clientesCampos4 = await GetHashset<ClienteCampo4>(Tipos.First(t => t.TipoColuna == eTipo.ClienteCampo4), filtrosPadrao);
        }
    }
}
