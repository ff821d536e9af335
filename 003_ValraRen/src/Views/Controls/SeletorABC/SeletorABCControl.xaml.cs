/*
 * Lets the user edit the A/B/C percentages in a popup and reports them once the popup closes.
 * Opening copies the current values into ControleSelecaoRelatorio. Each ConfiguracaoAlterada from
 * the editor mirrors its values into this control's notifying properties and records whether
 * anything differed. Closing the popup with that record set raises PercentuaisAlterados with the
 * final values, and every open or close clears the record.
 */
using ValraRen.Model;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using INotifyPropertyChanged = System.ComponentModel.INotifyPropertyChanged;

namespace ValraRen.Views.Controls.SeletorABC;

/// <summary>
/// Interaction logic for SeletorABCControl.xaml
/// </summary>
public partial class SeletorABCControl : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// Stays true for the rest of one popup session once any edit differs, and is cleared when the
    /// popup opens or closes.
    /// </summary>
    private bool _houveAlteracao = false;
    private bool _popupAberto;
    private int _classeA;
    private int _classeB;
    private int _classeC;

    public bool PopupAberto
    {
        get => _popupAberto;
        set
        {
            if (_popupAberto == value)
                return;

            _popupAberto = value;
            OnPopupAbertoChanged();
            OnPropertyChanged(nameof(PopupAberto));
        }
    }

    public int ClasseA
    {
        get => _classeA;
        set
        {
            if (_classeA == value)
                return;

            _classeA = value;
            this.OnPropertyChanged(nameof(ClasseA));
        }
    }

    /// <summary>
    /// Gets or sets the classe b.
    /// </summary>
    /// <value>The classe b.</value>
    public int ClasseB
    {
        get => _classeB;
        set
        {
            if (_classeB == value)
                return;

            _classeB = value;
            this.OnPropertyChanged(nameof(ClasseB));
        }
    }

    /// <summary>
    /// Gets or sets the classe C.
    /// </summary>
    /// <value>The classe C.</value>
    public int ClasseC
    {
        get => _classeC;
        set
        {
            if (_classeC == value)
                return;

            _classeC = value;
            this.OnPropertyChanged(nameof(ClasseC));
        }
    }

    public void OnPopupAbertoChanged()
    {
        // Example: opening at 20/30/50 and closing after the editor reached 60/1/39 raises one
        // event carrying 60/1/39. Closing with no differing edit raises nothing.
        if (!PopupAberto && _houveAlteracao)
        {
            TipoSelecaoAlterado();
        }
        _houveAlteracao = false;
    }

    public event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler<PercentuaisAlteradosEventArgs>? PercentuaisAlterados;

    public SeletorABCControl()
    {
        InitializeComponent();
    }

    private void TipoSelecaoAlterado()
    {
        PercentuaisAlterados?.Invoke(this, new PercentuaisAlteradosEventArgs(ClasseA, ClasseB, ClasseC));
    }

    private void Botao_Click(object sender, RoutedEventArgs e)
    {
        // Ignored while the popup is open, so the editor's in-progress values are not overwritten.
        if (PopupAberto)
            return;

        ControleSelecaoRelatorio.ClasseA = ClasseA;
        ControleSelecaoRelatorio.ClasseB = ClasseB;
        ControleSelecaoRelatorio.ClasseC = ClasseC;

        PopupAberto = true;
    }

    private void ControleSelecaoRelatorio_ConfiguracaoAlterada(object sender, EventArgs e)
    {
        if (sender is not ConfiguracoesABC seletorABC)
            return;

        // Compared before the copy below, because afterwards the values would always match. Once
        // true it is not recomputed, so editing back to the starting values still counts as a
        // change.
        if (_houveAlteracao is not true)
            _houveAlteracao = (ClasseA != seletorABC.ClasseA || ClasseB != seletorABC.ClasseB || ClasseC != seletorABC.ClasseC);

        ClasseA = seletorABC.ClasseA;
        ClasseB = seletorABC.ClasseB;
        ClasseC = seletorABC.ClasseC;
    }

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
