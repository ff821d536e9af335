using System.Collections.Generic;
using System.Linq;
using Cyreren.Core.Model;
using Cyreren.Integrador.Model.ColunaDestino;

namespace Cyreren.Integrador.Model
{
    /// <summary>
    /// Import layout: source column position (0-based) to the destination it is mapped to. Saved
    /// in preferencias.json.
    /// </summary>
    public class LayoutImportacao : Dictionary<int, LayoutImportacaoItem>
    {
        /// <summary>
        /// Appends at the next position, so a collection initializer lists the columns in order.
        /// </summary>
        public void Add(LayoutImportacaoItem item)
        {
            Add(Count, item);
        }

        public int NumeroColunas => Count;

        /// <summary>
        /// Position of the enabled column mapped to the destination, or null when none is.
        /// </summary>
        public int? GetPosicaoHabilitada(eTipoColunaImportacao tipoColuna)
        {
            return this.Where(x => x.Value.Habilitado && x.Value.TipoColuna == tipoColuna)
                       .Select(x => (int?)x.Key)
                       .FirstOrDefault();
        }
    }

    public class LayoutImportacaoItem
    {
        public eTipoColunaImportacao TipoColuna { get; set; }
        public bool Habilitado { get; set; }
        /// <summary>
        /// Field width, used by fixed-width (TXT) sources.
        /// </summary>
        public int? Tamanho { get; set; }
        /// <summary>
        /// Display name of the destination in the database (X_TIPOS), when the layout gives one.
        /// </summary>
        public ColunaNome Nome { get; set; }

        public LayoutImportacaoItem() { }

        public LayoutImportacaoItem(eTipoColunaImportacao tipoColuna) : this(tipoColuna, null, null) { }

        public LayoutImportacaoItem(eTipoColunaImportacao tipoColuna, int tamanho) : this(tipoColuna, tamanho, null) { }

        public LayoutImportacaoItem(eTipoColunaImportacao tipoColuna, ColunaNome nome) : this(tipoColuna, null, nome) { }

        public LayoutImportacaoItem(eTipoColunaImportacao tipoColuna, int? tamanho, ColunaNome nome)
        {
            TipoColuna = tipoColuna;
            Habilitado = true;
            Tamanho = tamanho;
            Nome = nome;
        }
    }

    public class ColunaNome
    {
        public string NomeSingular { get; set; }
        public string NomePlural { get; set; }
        public eGenero Genero { get; set; }

        public ColunaNome() { }

        public ColunaNome(string nomeSingular, string nomePlural, eGenero genero)
        {
            NomeSingular = nomeSingular;
            NomePlural = nomePlural;
            Genero = genero;
        }
    }
}
