/*
 * Wraps an IndicadoresVM in a WPF user control. The host binds the Indicadores and
 * DescricaoPeriodoAnterior dependency properties, and their change callbacks pass each new value
 * on to the view model. The control re-raises the view model's IndicadorClicado event. The view
 * model is created once in the constructor and set as the DataContext of the inner grid only, so
 * the control's own DataContext is still inherited from the host and bindings the host places on
 * these properties resolve there.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Acompanhamento;

namespace Controls.Indicadores
{
    public partial class IndicadoresControl : UserControl
    {
        public IndicadoresVM VM { get; private set; }

        public static readonly DependencyProperty IndicadoresProperty =
            DependencyProperty.Register(nameof(Indicadores), typeof(IEnumerable<Indicador>), typeof(IndicadoresControl),
                    new FrameworkPropertyMetadata(null, OnIndicadoresChanged));

        public IEnumerable<Indicador> Indicadores
        {
            get { return (IEnumerable<Indicador>)GetValue(IndicadoresProperty); }
            set { SetValue(IndicadoresProperty, value); }
        }

        /// <summary>
        /// Runs only when the property value is replaced. Adding to or removing from the same
        /// collection instance does not call it, so the view model is not refreshed in that case.
        /// </summary>
        static void OnIndicadoresChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            (dependencyObject as IndicadoresControl)?.OnIndicadoresChanged();
        }

        public static readonly DependencyProperty DescricaoPeriodoAnteriorProperty =
            DependencyProperty.Register(nameof(DescricaoPeriodoAnterior), typeof(string), typeof(IndicadoresControl),
                    new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnDescricaoPeriodoAnteriorChanged));

        public string DescricaoPeriodoAnterior
        {
            get { return (string)GetValue(DescricaoPeriodoAnteriorProperty); }
            set { SetValue(DescricaoPeriodoAnteriorProperty, value); }
        }

        static void OnDescricaoPeriodoAnteriorChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            (dependencyObject as IndicadoresControl)?.OnDescricaoPeriodoAnteriorChanged();
        }

        public IndicadoresControl()
        {
            InitializeComponent();
            VM = new IndicadoresVM();
            VM.IndicadorClicado += VM_IndicadorClicado;
            GridPrincipal.DataContext = VM;
        }

        private void VM_IndicadorClicado(object sender, IndicadorClicadoEventArgs e)
        {
            // Re-raised with the view model's own sender, so handlers receive that sender rather
            // than this control.
            IndicadorClicado?.Invoke(sender, e);
        }

        public event EventHandler<IndicadorClicadoEventArgs> IndicadorClicado;

        void OnIndicadoresChanged()
        {
            // Also runs when the property is cleared, so Atualiza can receive null.
            VM.Atualiza(this.Indicadores);
        }

        void OnDescricaoPeriodoAnteriorChanged()
        {
            VM.DescricaoPeriodoAnterior = DescricaoPeriodoAnterior;
        }
    }
}
