/*
 * Stores user preferences as indented JSON in preferencias.json in the Integrador folder. Reads
 * fall back to a new Preferencias when the file is missing. A one-time migration copies older
 * application settings into the file, and a separate step fills in the import layout, default or
 * legacy, when it is absent.
 */
using Newtonsoft.Json;
using Cyreren.Core.Helpers;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Properties;
using Cyreren.Integrador.Repositories;
using System;
using System.IO;

namespace Cyreren.Integrador.Services
{
    public static class PreferenciasServices
    {
        private static string CaminhoArquivoPreferencias
        {
            get
            {
                return Path.Combine(PastasPadrao.GetPastaIntegrador(), "preferencias.json");
            }
        }

        public static Preferencias GetPreferencias()
        {
            string file = CaminhoArquivoPreferencias;
            // A missing file yields defaults without writing them; only SavePreferencias creates
            // the file.
            if (File.Exists(file))
            {
                var json = File.ReadAllText(file);
                return JsonConvert.DeserializeObject<Preferencias>(json);
            }
            else
            {
                return new Preferencias();
            }
        }

        public static void SavePreferencias(Preferencias preferencias)
        {
            if (preferencias == null)
            {
                throw new ArgumentNullException(nameof(preferencias));
            }
            var json = JsonConvert.SerializeObject(preferencias, Formatting.Indented);
            File.WriteAllText(CaminhoArquivoPreferencias, json);
        }

        public static void MigraPreferenciasParaJson()
        {
            // The migration runs only while no JSON file exists, so after the first save the old
            // settings are not read here again.
            if (File.Exists(CaminhoArquivoPreferencias))
            {
                return;
            }

            string GetCaminhoBanco()
            {
                string caminhoBanco = Settings.Default.caminhoBanco;
                // A stored path whose file no longer exists becomes an empty string rather than
                // being carried over.
                return File.Exists(caminhoBanco) ? caminhoBanco : "";
            }

            string GetCaminhoArquivo()
            {
                string arquivoVendas = Settings.Default.caminhoArquivoEntrada;
                return File.Exists(arquivoVendas) ? arquivoVendas : "";
            }

            string caminhoBanco = GetCaminhoBanco();
            string arquivoVendas = GetCaminhoArquivo();
            bool apagarVendas = Settings.Default.atualizacaoCompleta;

            SavePreferencias(new Preferencias()
            {
                ApagaVendas = apagarVendas,
                ArquivoVendas = arquivoVendas,
                BancoCyreren = caminhoBanco,
                EnviaNuvem = true,
                EnviaMobile = true,
            });
        }

        public static void CriaLayoutSeNaoExistir(bool primeiraAbertura)
        {
            // Deserializing a file that contains only 'null' returns null, which is turned into an
            // error here.
            var pref = GetPreferencias() ?? throw new Exception("Preferências ainda não criadas");

            var imp = pref.Importacao;
            if (imp == null)
            {
                // On first opening an empty Importacao is used; later openings rebuild it from
                // legacy data.
                imp = pref.Importacao = primeiraAbertura ? new Importacao() : Importacao.GetImportacaoLegada();
            }
            if (imp.LayoutImportacao == null)
            {
                pref.Importacao.LayoutImportacao = primeiraAbertura ? LayoutRepository.GetLayoutPadrao() : LayoutRepository.GetLayoutLegado();
                // The preferences are saved only when the layout was missing.
                SavePreferencias(pref);
            }
        }
    }
}
