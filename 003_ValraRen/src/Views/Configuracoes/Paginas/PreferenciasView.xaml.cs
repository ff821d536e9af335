/*
 * Lets the user pick a theme, applies and saves it, and opens the activity configuration dialog.
 * The constructor takes the ThemeService from ThemeStorage. The weaver calls
 * OnTemaSelecionadoChanged whenever TemaSelecionado changes. The _iniciado flag blocks applying
 * and saving until Loaded runs. Loaded sets the flag before copying the current theme into
 * TemaSelecionado.
 */
using PropertyChanged;
using ValraRen.Helpers.Extensions;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Configuracoes.Atividade;
using Serilog;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Configuracoes.Paginas
{
    [AddINotifyPropertyChangedInterface]
    public partial class PreferenciasView : UserControl
    {
        /// <summary>
        /// Stays false until UserControl_Loaded. While false, theme changes made by initial
        /// bindings are ignored.
        /// </summary>
        private bool _iniciado;
        private ThemeService _theme;
        public static readonly DependencyProperty DesconsiderarDevolucoesProperty = DependencyProperty.Register(
            nameof(DesconsiderarDevolucoes), 
            typeof(bool), typeof(PreferenciasView), 
            new FrameworkPropertyMetadata(default(bool)));

        public bool DesconsiderarDevolucoes
        {
            get => (bool) GetValue(DesconsiderarDevolucoesProperty);
            set => SetValue(DesconsiderarDevolucoesProperty, value);
        }

        /// <summary>
        /// Init-only, so the list of themes is filled once at construction from
        /// ThemeService.GetThemes.
        /// </summary>
        public IEnumerable<Tema> Temas { get; init; } = ThemeService.GetThemes();
        public eConfiguracaoTema TemaSelecionado { get; set; }
        
        /// <summary>
        /// Called by the PropertyChanged weaver through its On-property-Changed naming convention.
        /// Renaming it breaks that link.
        /// </summary>
        public void OnTemaSelecionadoChanged()
        {
            if (!_iniciado)
            {
                return;
            }

            try
            {
                Log.Information($"[Preferências]: Alterando tema para {TemaSelecionado}");

                // The theme is applied before it is saved. If SetThemeConfig throws, the stored
                // preference keeps its previous value.
                _theme.SetThemeConfig(TemaSelecionado);
                IPreferencias pref = Preferencias.GetPreferencias();
                pref.ConfiguracaoTema = TemaSelecionado;
                pref.Salvar();

                Log.Information("[Preferências]: Tema alterado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Preferências]: Erro ao alterar tema");
                MessageBox.Show("Desculpe, ocorreu um erro ao alterar o tema.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }            
        }

        public PreferenciasView()
        {
            _theme = ThemeStorage.GetTheme();

            InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            _iniciado = true;

            // The flag is already set, so this assignment re-applies and saves the current theme
            // whenever it differs from the enum default.
            TemaSelecionado = _theme.ThemeConfig;
        }

        private void ConfigurarAtividade_Click(object sender, RoutedEventArgs e)
        {
            var v = new ConfigurarAtividadeView();
            v.ShowDialog(Application.Current.MainWindow);
        }
    }
}
