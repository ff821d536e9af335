/*
 * Keeps three class percentages A, B and C summing to 100 while the user edits one of them. Each
 * setter stores the value and calls its OnClasseXChanged handler. That handler restores the last
 * accepted value when the new one is outside 1 to 99; otherwise, after the control has loaded, it
 * runs AjustaPercentuais to rebalance the other two. Rebalancing assigns through the same setters,
 * so one edit can cascade through the other handlers. ConfiguracaoAlterada is raised when the
 * values differ from the last accepted ones.
 */
using ValraRen.Model;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using INotifyPropertyChanged = System.ComponentModel.INotifyPropertyChanged;

namespace ValraRen.Views.Controls.SeletorABC;

/// <summary>
/// Interação lógica para ConfiguracoesABC.xaml
/// </summary>
public partial class ConfiguracoesABC : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// Set true on Loaded. Until then, edits are only recorded and never rebalanced.
    /// </summary>
    private bool _iniciado = false;
    /// <summary>
    /// Last accepted value per class; the public properties use the _valorClasse fields. These lag
    /// behind until the handler finishes, which is what HouveMudancas compares against.
    /// </summary>
    private int _classeA;
    private int _classeB;
    private int _classeC;
    private int _valorClasseA;
    private int _valorClasseB;
    private int _valorClasseC;

    public int ClasseA
    {
        get => _valorClasseA;
        set
        {
            if (_valorClasseA == value)
                return;

            _valorClasseA = value;
            OnClasseAChanged();
            this.OnPropertyChanged(nameof(ClasseA));
        }
    }

    /// <summary>
    /// Gets or sets the classe b.
    /// </summary>
    /// <value>The classe b.</value>
    public int ClasseB
    {
        get => _valorClasseB;
        set
        {
            if (_valorClasseB == value)
                return;

            _valorClasseB = value;
            OnClasseBChanged();
            this.OnPropertyChanged(nameof(ClasseB));
        }
    }

    /// <summary>
    /// Gets or sets the classe C.
    /// </summary>
    /// <value>The classe C.</value>
    public int ClasseC
    {
        get => _valorClasseC;
        set
        {
            if (_valorClasseC == value)
                return;

            _valorClasseC = value;
            OnClasseCChanged();
            this.OnPropertyChanged(nameof(ClasseC));
        }
    }

    public void OnClasseAChanged()
    {
        if (!EhNumeroValido(ClasseA))
        {
            // Restores the previous value through the setter, which runs this handler again. For
            // example, typing 150 after 40 puts 40 back.
            ClasseA = _classeA;
            return;
        }

        // A _classeA of 0 means nothing was accepted yet, so the first valid value is only
        // recorded.
        if (_classeA != 0 && _classeA != ClasseA && _iniciado)
        {
            AjustaPercentuais(eClassificacaoABC.ClasseA);
        }
        _classeA = ClasseA;
    }

    public void OnClasseBChanged()
    {

        if (!EhNumeroValido(ClasseB))
        {
            ClasseB = _classeB;
            return;
        }

        if (_classeB != 0 && _classeB != ClasseB && _iniciado)
            AjustaPercentuais(eClassificacaoABC.ClasseB);

        _classeB = ClasseB;
    }

    public void OnClasseCChanged()
    {
        if (!EhNumeroValido(ClasseC))
        {
            ClasseC = _classeC;
            return;
        }

        if (_classeC != 0 && _classeC != ClasseC && _iniciado)
            AjustaPercentuais(eClassificacaoABC.ClasseC);

        _classeC = ClasseC;
    }

    /// <summary>
    /// Accepts 1 through 99, so every class keeps at least one percent.
    /// </summary>
    private bool EhNumeroValido(int numero) => numero > 0 && numero < 100;

    public event EventHandler? ConfiguracaoAlterada;
    public event PropertyChangedEventHandler? PropertyChanged;

    public ConfiguracoesABC()
    {
        InitializeComponent();
    }

    private void AjustaPercentuais(eClassificacaoABC classificacaoDigitada)
    {
        CorrigeForasDeLimite();
        AjustaValores();

        if (HouveMudancas())
            ConfiguracaoAlterada?.Invoke(this, EventArgs.Empty);

        return;

        // Replaces any class outside 1 to 99 with whatever the other two leave of 100.
        void CorrigeForasDeLimite()
        {
            if (ClasseA is <= 0 or >= 100)
                ClasseA = 100 - ClasseB - ClasseC;

            if (ClasseB is <= 0 or >= 100)
                ClasseB = 100 - ClasseA - ClasseC;

            if (ClasseC is <= 0 or >= 100)
                ClasseC = 100 - ClasseB - ClasseA;
        }

        void AjustaValores()
        {
            // If the typed class plus its partner would reach 100, the partner is cut to 99 minus
            // the typed value, so the third class still gets at least 1. For example, A = 60 with
            // C = 50 sets C to 39.
            switch (classificacaoDigitada)
            {
                case eClassificacaoABC.ClasseA when ClasseA + ClasseC >= 100:
                    ClasseC = 99 - ClasseA;
                    break;
                case eClassificacaoABC.ClasseB when ClasseB + ClasseA >= 100:
                    // Clearing _iniciado keeps the ClasseA assignment from starting its own
                    // rebalancing, which would recompute B and overwrite the value just typed.
                    _iniciado = false;
                    ClasseA = 99 - ClasseB;
                    _iniciado = true;
                    break;
                case eClassificacaoABC.ClasseC when ClasseC + ClasseA >= 100:
                    ClasseA = 99 - ClasseC;
                    break;
            }

            // The remaining class then takes the remainder. Continuing the example, B becomes 100
            // − 60 − 39 = 1, giving 60/1/39.
            switch (classificacaoDigitada)
            {
                case eClassificacaoABC.ClasseA:
                    ClasseB = 100 - ClasseA - ClasseC;
                    break;
                case eClassificacaoABC.ClasseB:
                    ClasseC = 100 - ClasseB - ClasseA;
                    break;
                case eClassificacaoABC.ClasseC:
                    ClasseB = 100 - ClasseA - ClasseC;
                    break;
                default:
                    throw new Exception("Tipo de classificação incorreto");
            }
        }

        bool HouveMudancas() =>
            _classeA != ClasseA
            || _classeB != ClasseB
            || _classeC != ClasseC;
    }

    private void Controle_Loaded(object sender, RoutedEventArgs e)
    {
        _iniciado = true;
    }

    private void Redefinir_Click(object sender, RoutedEventArgs e)
    {
        ClasseA = 20;
        ClasseB = 30;
        ClasseC = 50;
    }

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
