/*
 * Three user-scoped values stored through ApplicationSettingsBase, with an empty string or false
 * as the default. All callers share one synchronized instance through Default.
 */
using System.Configuration;

namespace Cyreren.Integrador.Properties
{
    /// <summary>
    /// User settings of the versions before preferencias.json; read only to migrate them
    /// (PreferenciasServices.MigraPreferenciasParaJson).
    /// </summary>
    public sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [UserScopedSetting]
        [DefaultSettingValue("")]
        public string caminhoBanco
        {
            // The stored key is the property name, so renaming a property would stop its saved
            // value from being read.
            get => (string)this[nameof(caminhoBanco)];
            set => this[nameof(caminhoBanco)] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("")]
        public string caminhoArquivoEntrada
        {
            get => (string)this[nameof(caminhoArquivoEntrada)];
            set => this[nameof(caminhoArquivoEntrada)] = value;
        }

        [UserScopedSetting]
        [DefaultSettingValue("False")]
        public bool atualizacaoCompleta
        {
            // The default text "False" is converted to the bool type of the setting.
            get => (bool)this[nameof(atualizacaoCompleta)];
            set => this[nameof(atualizacaoCompleta)] = value;
        }
    }
}
