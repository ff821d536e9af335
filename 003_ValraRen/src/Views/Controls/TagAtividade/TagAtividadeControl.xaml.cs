/*
 * A tag that shows an activity type and an optional description. Atividade and Descricao are
 * dependency properties that share one change callback. That callback recomputes two read-only
 * notifying properties, the activity's name and whether a description exists, for bindings to use.
 * Estilo is an ordinary notifying property set by the host.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Model;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Controls.TagAtividade
{
    /// <summary>
    /// Lógica interna para TagAtividadeControl.xaml
    /// </summary>
    public partial class TagAtividadeControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// The default is the enum's zero value. The callback fires only on an actual change, so
        /// NomeAtividade stays null until Atividade or Descricao first changes from its default.
        /// </summary>
        public static readonly DependencyProperty AtividadeProperty =
                    DependencyProperty.Register("Atividade", typeof(eTipoAtividade), typeof(TagAtividadeControl), new FrameworkPropertyMetadata(default(eTipoAtividade), FrameworkPropertyMetadataOptions.None, OnPropriedadeChanged));

        public eTipoAtividade Atividade
        {
            get => (eTipoAtividade) GetValue(AtividadeProperty);
            set => SetValue(AtividadeProperty, value);
        }

        /// <summary>
        /// Defaults to an empty string, which keeps PossuiDescricao false at the start.
        /// </summary>
        public static readonly DependencyProperty DescricaoProperty =
            DependencyProperty.Register("Descricao", typeof(string), typeof(TagAtividadeControl), new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.None, OnPropriedadeChanged));

        private string nomeAtividade;
        public string NomeAtividade
        {
            get => nomeAtividade;
            private set
            {
                if (string.Equals(nomeAtividade, value, StringComparison.Ordinal))
                    return;

                nomeAtividade = value;

                OnPropertyChanged();
            }
        }

        public string Descricao
        {
            get => (string)GetValue(DescricaoProperty);
            set => SetValue(DescricaoProperty, value);
        }

        private bool possuiDescricao;
        public bool PossuiDescricao
        {
            get => possuiDescricao;
            private set
            {
                if (possuiDescricao == value)
                    return;

                possuiDescricao = value;

                OnPropertyChanged();
            }
        }

        private eEstiloAtividadeControl estilo;
        public eEstiloAtividadeControl Estilo
        {
            get => estilo;
            set
            {
                if (estilo == value)
                    return;

                estilo = value;

                OnPropertyChanged();
            }
        }

        #region Construtor

        public TagAtividadeControl()
        {
            InitializeComponent();
        }

        #endregion

        /// <summary>
        /// Whichever property changed, both derived values are recomputed from the current state,
        /// so the order in which the host sets the two properties does not matter.
        /// </summary>
        private static void OnPropriedadeChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            if (dependencyObject is not TagAtividadeControl tagAtividadeControl)
                return;

            // The name is whatever GetDescription returns for the current Atividade.
            tagAtividadeControl.NomeAtividade = tagAtividadeControl.Atividade.GetDescription();
            // Whitespace counts as empty: a Descricao of "  " gives false and "x" gives true. The
            // private setter notifies only when the flag actually flips.
            tagAtividadeControl.PossuiDescricao = !string.IsNullOrWhiteSpace(tagAtividadeControl.Descricao);
        }

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
