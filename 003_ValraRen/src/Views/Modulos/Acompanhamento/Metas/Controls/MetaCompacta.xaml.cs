using System;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Controls
{
    /// <summary>
    /// Controle em formato de botão para exibição compacta de uma meta
    /// </summary>
    public partial class MetaCompacta : System.Windows.Controls.Button
    {
        /// <summary>
        /// Evento disparado quando uma meta é excluída
        /// </summary>
        public event EventHandler<MetaExcluidaEventArgs> MetaExcluida;

        /// <summary>
        /// Parameterless so XAML and designers can create the control.
        /// </summary>
        public MetaCompacta()
        {
            // Loads the paired XAML, whose root is a Button with this x:Class; the markup's root
            // type must match this base class.
            InitializeComponent();
        }
    }
}
