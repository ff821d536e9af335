/*
 * Switches the WPF application between light and dark colour dictionaries according to a
 * configured mode, where the automatic mode picks by the local hour. SetThemeConfig stores the
 * mode and calls RefreshCurrentTheme. That method computes the wanted colour, swaps the merged
 * resource dictionary, records ThemeColor and notifies the App.
 */
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Services
{
    public class ThemeService
    {
        public eCorTema ThemeColor { get; private set; }
        public eConfiguracaoTema ThemeConfig { get; private set; }

        /// <summary>
        /// If initialThemeConfig equals the default enum value already held by ThemeConfig,
        /// SetThemeConfig returns early and no dictionary is applied here.
        /// </summary>
        public ThemeService(eConfiguracaoTema initialThemeConfig)
        {
            SetThemeConfig(initialThemeConfig);
        }

        public void RefreshCurrentTheme()
        {
            Serilog.Log.Information("[Atualiza tema]: Iniciando...");
            // Errors are logged and swallowed. ThemeColor is set only after ApplyTheme succeeds,
            // so a failed swap is tried again on the next refresh.
            try
            {
                var currentTheme = GetCurrentTheme();

                if (ThemeColor == currentTheme)
                {
                    Serilog.Log.Information("[Atualiza tema]: Tema já está atualizado");
                    return;
                }

                ApplyTheme(currentTheme);
                ThemeColor = currentTheme;

                (Application.Current as App)?.InformarTemaAlterado(currentTheme);

                Serilog.Log.Information($"[Atualiza tema]: Tema atualizado com sucesso para {currentTheme}");
            }
            catch(Exception ex)
            {
                Serilog.Log.Error(ex, "[Atualiza tema]: Erro");
            }
        }

        private eCorTema GetCurrentTheme()
        {
            // Any value other than Claro or Escuro is treated as automatic: light for hours 6
            // through 17, so 17:59 gives Light while 18:00 or 05:59 gives Dark.
            return ThemeConfig switch
            {
                eConfiguracaoTema.Claro => eCorTema.Light,
                eConfiguracaoTema.Escuro => eCorTema.Dark,
                _ => (DateTime.Now.Hour < 18 && DateTime.Now.Hour >= 6) ? eCorTema.Light : eCorTema.Dark,
            };
        }

        public void SetThemeConfig(eConfiguracaoTema configuracaoTema)
        {
            if (ThemeConfig == configuracaoTema)
            {
                return;
            }
            ThemeConfig = configuracaoTema;
            RefreshCurrentTheme();
        }

        private void ApplyTheme(eCorTema currentTheme)
        {
            var cores = currentTheme == eCorTema.Light ? "Light" : "Dark";
            var uriCores = new Uri($"pack://application:,,,/Cyreren.Resources;component/Colors/{cores}.xaml", UriKind.Absolute);
            var dictCores = new ResourceDictionary { Source = uriCores };

            // Only the first merged dictionary whose source ends in Light.xaml or Dark.xaml is
            // removed. The new one is added last, where WPF gives it priority over earlier merged
            // dictionaries.
            var oldDict = Application.Current.Resources.MergedDictionaries
                .FirstOrDefault(x => x.Source != null && (x.Source.OriginalString.EndsWith("Light.xaml") || x.Source.OriginalString.EndsWith("Dark.xaml")));
            Application.Current.Resources.MergedDictionaries.Remove(oldDict);

            Application.Current.Resources.MergedDictionaries.Add(dictCores);
        }

        public static List<Tema> GetThemes()
        {
            // The three options in display order, each pairing a label with its mode.
            return
            [
                new Tema
                {
                    Nome = "Automático (escuro à noite)",
                    Configuracao = eConfiguracaoTema.Automatico,
                },
                new Tema
                {
                    Nome = "Claro",
                    Configuracao = eConfiguracaoTema.Claro,
                },
                new Tema
                {
                    Nome = "Escuro",
                    Configuracao = eConfiguracaoTema.Escuro,
                },
            ];
        }
    }

    public struct Tema
    {
        public required string Nome { get; init; }
        public required eConfiguracaoTema Configuracao { get; init; }
    }
}
