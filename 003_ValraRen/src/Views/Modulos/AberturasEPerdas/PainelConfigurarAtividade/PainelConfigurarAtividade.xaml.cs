/*
 * Lets the user pick three month thresholds (new, almost inactive, inactive) from combo lists
 * built in the constructor. Values are loaded from the shared preferences when the control loads
 * and again after the configuration dialog closes. Once the first load has finished, each change
 * is written back to preferences and ParametrosAtualizados is raised. The almost-inactive and
 * inactive setters keep almost-inactive strictly below inactive by moving the other value, and
 * preferences keep almost-inactive as a gap before inactive rather than as an absolute month.
 */
using PropertyChanged;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Configuracoes.Atividade;
using Cyreren.Helpers;
using Serilog;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace ValraRen.Views.Modulos.AberturasEPerdas.PainelConfigurarAtividade
{
    public partial class PainelConfigurarAtividade : Painel, INotifyPropertyChanged
    {
        private readonly IPreferencias _preferencias;
        /// <summary>
        /// Stays false until the first load finishes, so the setters neither cascade nor save while
        /// CarregaCombos fills in the initial values; if that load throws, it stays false for the
        /// panel's whole life.
        /// </summary>
        private bool _iniciado;
        private int _mesQuaseInativo;
        private int _mesInativo;
        private int _mesNovo;

        public PainelConfigurarAtividade()
        {
            InitializeComponent();

            _preferencias = Preferencias.GetPreferencias();

            // Enumerable.Range takes a start and a count, so these three lists hold months 1 to
            // 36, 2 to 37 and 1 to 35.
            MesesNovos = new(GetMeses(1, 36));
            MesesInativos = new(GetMeses(2, 36));
            MesesQuaseInativos = new(GetMeses(1, 35));
        }

        //--------AQUI COMEÇA O CÓDIGO DOS FILTROS---------
        [SuppressPropertyChangedWarnings]
        public ObservableCollection<ItemMes> MesesNovos { get; private set; }
        [SuppressPropertyChangedWarnings]
        public ObservableCollection<ItemMes> MesesInativos { get; private set; }
        [SuppressPropertyChangedWarnings]
        public ObservableCollection<ItemMes> MesesQuaseInativos { get; private set; }

        [SuppressPropertyChangedWarnings]
        public int MesQuaseInativo
        {
            get => _mesQuaseInativo;
            set
            {
                // The equality guard also ends the back-and-forth between this setter and the
                // MesInativo setter when a cascade lands on a value that is already set.
                if (_mesQuaseInativo == value) return;
                _mesQuaseInativo = value;

                // The description notice is raised here because DescricaoMesesQuaseInativos has no
                // setter of its own to raise it.
                OnPropertyChanged(nameof(DescricaoMesesQuaseInativos));
                OnMesQuaseInativoChanged();
                OnPropertyChanged(nameof(MesQuaseInativo));
            }
        }
        [SuppressPropertyChangedWarnings]
        public int MesInativo
        {
            get => _mesInativo;
            set
            {
                if (_mesInativo == value) return;
                _mesInativo = value;
                OnMesInativoChanged();
                OnPropertyChanged(nameof(MesInativo));
            }
        }
        [SuppressPropertyChangedWarnings]
        public int MesNovo
        {
            get => _mesNovo;
            set
            {
                if (_mesNovo == value) return;
                _mesNovo = value;

                OnPropertyChanged(nameof(DescricaoMesesNovos));
                OnMesNovoChanged();
                OnPropertyChanged(nameof(MesNovo));
            }
        }

        public void OnMesQuaseInativoChanged()
        {
            if (!_iniciado) return;

            // Moves the inactive month one past this one: with inactive at 6, raising
            // almost-inactive to 7 sets inactive to 8, and that setter's handler does the saving,
            // so preferences are written once, in the nested call.
            if (MesQuaseInativo >= MesInativo)
            {
                MesInativo = MesQuaseInativo + 1;
            }
            else
            {
                MesesAlterados();
            }
        }

        public void OnMesInativoChanged()
        {
            if (!_iniciado) return;

            if (MesQuaseInativo >= MesInativo)
            {
                // Mirror case: lowering inactive to 3 while almost-inactive is 5 sets
                // almost-inactive to 2, and that setter's handler then saves.
                MesQuaseInativo = MesInativo - 1;
            }
            else
            {
                MesesAlterados();
            }
        }

        public void OnMesNovoChanged()
        {
            // This value is not tied to the other two; MesesAlterados checks _iniciado itself.
            MesesAlterados();
        }

        public string DescricaoMesesNovos
        {
            get => MesNovo != 1 ? $"{MesNovo} meses" : "1 mês";
        }

        public string DescricaoMesesQuaseInativos
        {
            get => MesQuaseInativo != 1 ? $"{MesQuaseInativo} meses" : "1 mês";
        }

        public override event EventHandler? BotaoFecharClicado;
        public event EventHandler? ParametrosAtualizados;
        public event PropertyChangedEventHandler? PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        private void MesesAlterados()
        {
            if (!_iniciado) return;

            _preferencias.Atividade_MesesInativo = MesInativo;
            // Stored as the gap before the inactive month: inactive 12 with almost-inactive 9
            // saves 3, which CarregaCombos turns back into 12 - 3 = 9.
            _preferencias.Atividade_MesesQuaseInativo = MesInativo - MesQuaseInativo;
            _preferencias.Atividade_MesesNovo = MesNovo;

            ParametrosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        private static IEnumerable<ItemMes> GetMeses(int mesInicial, int mesFinal)
        {
            return Enumerable.Range(mesInicial, mesFinal).Select(x => new ItemMes
            {
                Quantidade = x,
                Nome = x == 1 ? "1 mês" : $"{x} meses",
            });
        }

        #region Controle ações
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                CarregaCombos();
                // Set only after the combos are filled, so the initial assignments neither write
                // preferences back nor raise ParametrosAtualizados.
                _iniciado = true;
                Log.Information("Painel de atividade");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao carregar painel de atividade");
                TelemetriaStorage.RegistrarErro($"Erro ao painel de atividade");
            }
        }

        private void btnFechar_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Forwards the original sender and mouse arguments rather than this panel.
            BotaoFecharClicado?.Invoke(sender, e);
        }
        #endregion

        private void CarregaCombos()
        {
            // All three preferences are read into locals before any assignment, because once
            // _iniciado is true each setter may overwrite the preferences through MesesAlterados.
            var mesesInativo = _preferencias.Atividade_MesesInativo;
            var mesesQuaseInativo = _preferencias.Atividade_MesesQuaseInativo;
            var mesesNovo = _preferencias.Atividade_MesesNovo;
            // MesInativo must be set first, since the almost-inactive month is derived from it.
            MesInativo = mesesInativo;
            MesQuaseInativo = MesInativo - mesesQuaseInativo;
            MesNovo = mesesNovo;
        }

        private void ConfigurarAtividade_Click(object sender, RoutedEventArgs e)
        {
            var configurarAtividadeView = new ConfigurarAtividadeView();
            configurarAtividadeView.ShowDialog();
            // ShowDialog blocks until the dialog closes. The reload then runs with _iniciado true,
            // so any value that differs is saved again and announced through
            // ParametrosAtualizados.
            CarregaCombos();
        }
    }
}
