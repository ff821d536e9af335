/*
 * Edits three activity thresholds in months (new, almost inactive and inactive), read from and
 * written to IPreferencias. The combo lists come from GetMeses. On Loaded, CarregaCombos copies
 * the stored values first and only then sets _iniciado. That order keeps MesQuaseInativo and
 * MesInativo from adjusting each other while the values load. The almost-inactive value is stored
 * as a count of months before inactive but edited as an absolute month. CarregaCombos and
 * Salvar_Clicked convert between the two forms. Failures are logged and reported to
 * TelemetriaStorage.
 */
using ValraRen.Services;
using ValraRen.Storages;
using Serilog;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Configuracoes.Atividade
{
    /// <summary>
    /// Interação lógica para ConfigurarAtividadeView.xam
    /// </summary>
    public partial class ConfigurarAtividadeView : Window, INotifyPropertyChanged
    {
        private readonly IPreferencias _preferencias;

        /// <summary>
        /// Stays false until CarregaCombos has finished in UserControl_Loaded. Until then, the two
        /// change handlers do nothing.
        /// </summary>
        private bool _iniciado = false;

        public ConfigurarAtividadeView()
        {
            InitializeComponent();

            _preferencias = Preferencias.GetPreferencias();
            // Month lists run from 1 to 36 for new, 2 to 37 for inactive, and 1 to 35 for almost
            // inactive.
            MesesNovos = new ObservableCollection<ItemMes>(GetMeses(1, 36));
            MesesInativos = new ObservableCollection<ItemMes>(GetMeses(2, 36));
            MesesQuaseInativos = new ObservableCollection<ItemMes>(GetMeses(1, 35));
        }

        private static IEnumerable<ItemMes> GetMeses(int mesInicial, int mesFinal)
        {
            // The second argument of Enumerable.Range is a count, so GetMeses(2, 36) yields 2
            // through 37. The ObservableCollection constructor enumerates the deferred Select
            // once. Names read "1 mês" for 1 and "5 meses" for 5.
            return Enumerable.Range(mesInicial, mesFinal).Select(x => new ItemMes
            {
                Quantidade = x,
                Nome = x == 1 ? "1 mês" : $"{x} meses"
            });
        }

        private void CarregaCombos()
        {
            MesInativo = _preferencias.Atividade_MesesInativo;
            // Converts the stored offset into a month. For example, inactive 12 with an offset of
            // 3 gives 9.
            MesQuaseInativo = MesInativo - _preferencias.Atividade_MesesQuaseInativo;
            MesNovo = _preferencias.Atividade_MesesNovo;
        }

        #region Bindings e campos

        private ObservableCollection<ItemMes> _mesesNovos;
        public ObservableCollection<ItemMes> MesesNovos
        {
            get => _mesesNovos;
            private set
            {
                if (Equals(_mesesNovos, value)) return;

                _mesesNovos = value;
                OnPropertyChanged();
            }
        }

        private ObservableCollection<ItemMes> _mesesInativos;
        public ObservableCollection<ItemMes> MesesInativos
        {
            get => _mesesInativos;
            private set
            {
                if (Equals(_mesesInativos, value)) return;

                _mesesInativos = value;
                OnPropertyChanged();
            }
        }

        private ObservableCollection<ItemMes> _mesesQuaseInativos;
        public ObservableCollection<ItemMes> MesesQuaseInativos
        {
            get => _mesesQuaseInativos;
            private set
            {
                if (Equals(_mesesQuaseInativos, value)) return;

                _mesesQuaseInativos = value;
                OnPropertyChanged();
            }
        }

        private int _mesQuaseInativo;
        public int MesQuaseInativo
        {
            get => _mesQuaseInativo;
            set
            {
                if (_mesQuaseInativo == value) return;
                
                _mesQuaseInativo = value;
                // The description is refreshed before OnMesQuaseInativoChanged may move
                // MesInativo.
                OnPropertyChanged(nameof(DescricaoMesesQuaseInativos));
                OnMesQuaseInativoChanged();
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Keeps almost inactive strictly below inactive. For example, if inactive is 6 and the
        /// user picks 6, inactive becomes 7. MesInativo's handler then finds 6 &gt;= 7 false, so
        /// the two handlers do not loop.
        /// </summary>
        public void OnMesQuaseInativoChanged()
        {
            if (!_iniciado) return;

            if (MesQuaseInativo >= MesInativo)
            {
                MesInativo = MesQuaseInativo + 1;
                return;
            }
        }

        private int _mesInativo;
        public int MesInativo
        {
            get => _mesInativo;
            set
            {
                if (_mesInativo == value) return;
                
                _mesInativo = value;
                OnMesInativoChanged();
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Mirror of OnMesQuaseInativoChanged. Picking inactive 4 while almost inactive is 5 moves
        /// almost inactive to 3. Because the inactive list starts at 2, the result is at least 1.
        /// </summary>
        public void OnMesInativoChanged()
        {
            if (!_iniciado) return;

            if (MesQuaseInativo >= MesInativo)
            {
                MesQuaseInativo = MesInativo - 1;
                return;
            }
        }

        private int _mesNovo;
        public int MesNovo
        {
            get => _mesNovo;
            set
            {
                if (_mesNovo == value) return;
                
                _mesNovo = value;
                OnPropertyChanged(nameof(DescricaoMesesNovos));
                OnPropertyChanged();
            }
        }

        public string DescricaoMesesNovos => MesNovo == 1 ? "1 mês" : $"{MesNovo} meses";
        public string DescricaoMesesQuaseInativos => MesQuaseInativo == 1 ? "1 mês" : $"{MesQuaseInativo} meses";

        #endregion

        #region Eventos

        public event PropertyChangedEventHandler? PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            PropertyChanged?.Invoke(this, eventArgs);
        }

        #endregion

        #region Tratamento de Eventos

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Must run before _iniciado becomes true, or loading MesInativo could rewrite the
                // stored MesQuaseInativo.
                CarregaCombos();
                _iniciado = true;
                Log.Information("[Preferências de atividade]: Iniciado");
                TelemetriaStorage.RegistrarEvento("Preferências de atividade");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Preferências de atividade]: Erro ao iniciar");
                TelemetriaStorage.RegistrarErro("Erro ao painel de atividade");
                // If loading fails, the window closes instead of showing uninitialised values.
                Close();
            }
        }

        #endregion

        private void Salvar_Clicked(object sender, RoutedEventArgs e)
        {
            try
            {
                _preferencias.Atividade_MesesInativo = MesInativo;
                // Stored back as an offset. For example, inactive 12 with almost inactive 9 saves
                // 3.
                _preferencias.Atividade_MesesQuaseInativo = MesInativo - MesQuaseInativo;
                _preferencias.Atividade_MesesNovo = MesNovo;
                _preferencias.Salvar();

                MessageBox.Show("Preferências salvas com sucesso.\n\nAs novas configurações de atividade serão aplicadas nas próximas consultas.", "Preferências salvas", MessageBoxButton.OK, MessageBoxImage.Information);
                Log.Information("[Preferências de atividade]: Salvo com sucesso");
                Close();
            }
            catch (Exception ex)
            {
                // If Salvar throws, the window stays open with the user's choices, so they can try
                // again.
                Log.Error(ex, "[Preferências de atividade]: Erro ao salvar");
                TelemetriaStorage.RegistrarErro("Erro ao salvar preferências de atividade");
                MessageBox.Show("Desculpe, houve um erro ao salvar as preferências.", "Erro ao salvar", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }

    /// <summary>
    /// One combo entry: the month count that is bound, and its display text.
    /// </summary>
    public struct ItemMes
    {
        public required int Quantidade { get; init; }
        public required string Nome { get; init; }
    }
}
