/*
 * Holds one field of a fixed-width record layout: a 1-based start position, a length, and the
 * slice of a sample file line that those two values select. Changing Posicao, Tamanho or
 * Informacao recomputes the slice, and each property change raises PropertyChanged for binding
 * listeners. Two static helpers convert between these editable entries and ElementoPosicao values.
 */
using Cyreren.Core.Model;
using Cyreren.Integrador;
using Cyreren.Integrador.Model;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Cyreren.Integrador.Model
{
    public class ElementoLayout : INotifyPropertyChanged
    {
        /// <summary>
        /// The sample line that slices are cut from. It is set once in the constructor and read
        /// whenever Posicao or Tamanho change, so it must not be null by then.
        /// </summary>
        private string _linhaArquivo;
        private eTipoColuna elemento;
        private string nomeCampo;
        private int posicao;
        private int tamanho;
        private string informacao;
        private bool habilitado;

        public eTipoColuna Elemento
        {
            get { return elemento; }
            set
            {
                if (elemento != value) { elemento = value; OnPropertyChanged(nameof(Elemento)); }
            }
        }

        public string NomeCampo
        {
            get { return nomeCampo; }
            set
            {
                if (nomeCampo != value) { nomeCampo = value; OnPropertyChanged(nameof(NomeCampo)); }
            }
        }

        public int Posicao
        {
            get { return posicao; }
            set
            {
                if (posicao != value) { posicao = value; OnPosicaoChanged(); OnPropertyChanged(nameof(Posicao)); }
            }
        }

        public int Tamanho
        {
            get { return tamanho; }
            set
            {
                if (tamanho != value) { tamanho = value; OnTamanhoChanged(); OnPropertyChanged(nameof(Tamanho)); }
            }
        }

        public string Informacao
        {
            get { return informacao; }
            set
            {
                // An assigned value does not stay: AtualizaInformacao assigns the computed slice,
                // and the nested assignment computes the same slice, sees no change and stops.
                if (informacao != value) { informacao = value; OnInformacaoChanged(); OnPropertyChanged(nameof(Informacao)); }
            }
        }

        public bool Habilitado
        {
            get { return habilitado; }
            set
            {
                if (habilitado != value) { habilitado = value; OnPropertyChanged(nameof(Habilitado)); }
            }
        }

        public void OnPosicaoChanged()
        {
            this.AtualizaInformacao();
        }

        public void OnTamanhoChanged()
        {
            this.AtualizaInformacao();
        }

        public void OnInformacaoChanged()
        {
            this.AtualizaInformacao();
        }

        /// <summary>
        /// Posicao is 1-based. With a 10-character line, Posicao 11 or Tamanho 0 gives an empty
        /// string. Posicao 8 with Tamanho 5 would run past the end (7 + 5 &gt; 10), so it is cut to
        /// Substring(7, 3). Posicao 3 with Tamanho 4 gives Substring(2, 4).
        /// </summary>
        private void AtualizaInformacao()
        {
            int tamanhoLinha = this._linhaArquivo.Length;
            if (this.Posicao > tamanhoLinha)
            {
                this.Informacao = "";
            }
            else
            {
                if (this.Tamanho == 0)
                {
                    this.Informacao = "";
                }
                else
                {
                    if ((this.Posicao) - 1 + this.Tamanho > tamanhoLinha)
                    {
                        this.Informacao = this._linhaArquivo.Substring((this.Posicao) - 1, tamanhoLinha - this.Posicao + 1);
                    }
                    else
                    {
                        this.Informacao = this._linhaArquivo.Substring((this.Posicao) - 1, this.Tamanho);
                    }
                }
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public ElementoLayout(string linhaArquivo, eTipoColuna elemento, string nomeCampo, int posicao, int tamanho, string informacao, bool habilitado)
        {
            // The line is stored first because the Posicao and Tamanho setters read it. Tamanho is
            // still 0 when Posicao is set, so the slice first appears when Tamanho is assigned.
            // The informacao argument is then replaced by that slice.
            this._linhaArquivo = linhaArquivo;
            this.Elemento = elemento;
            this.NomeCampo = nomeCampo;
            this.Posicao = posicao;
            this.Tamanho = tamanho;
            this.Informacao = informacao;
            this.Habilitado = habilitado;
        }

        /// <summary>
        /// Lazily yields one entry per default element, in default-list order, so each enumeration
        /// builds new objects. A saved position for the element gives an enabled entry with that
        /// position and length; if there are several, the first one is used. With no saved
        /// position, the default values are used and the entry is disabled. Saved elements that are
        /// missing from the default list are dropped.
        /// </summary>
        public static IEnumerable<ElementoLayout> GetLayoutFromPosicoes(IEnumerable<ElementoPosicao> posicoes, string primeiraLinhaArquivo)
        {
            var listaDefaults = ElementoPosicao.GetDefaultList();
            foreach (var item in listaDefaults)
            {
                var posicao = posicoes.FirstOrDefault(x => x.Elemento == item.Elemento);
                if (posicao == null)
                    yield return new ElementoLayout(primeiraLinhaArquivo, item.Elemento, item.Elemento.ToString(), item.PosicaoInicial, item.Tamanho, "", false);
                else
                    yield return new ElementoLayout(primeiraLinhaArquivo, item.Elemento, posicao.Elemento.ToString(), posicao.PosicaoInicial, posicao.Tamanho, "", true);
            }
        }

        public static IEnumerable<ElementoPosicao> GetPosicoesFromLayout(IEnumerable<ElementoLayout> layout)
        {
            // Only enabled entries are converted; Habilitado and NomeCampo are not
            // kept.
            return layout.Where(x => x.Habilitado).Select(x => new ElementoPosicao(x.Elemento, x.Posicao, x.Tamanho));
        }

        /// <summary>
        /// The handler is copied first, so a listener removed between the null check and the call
        /// cannot leave a null delegate to invoke.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
