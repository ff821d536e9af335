/*
 * Builds a user record that pairs a given name and email with a machine identifier kept in a file
 * in the folder given by PastasPadrao.GetPastaCyreren. The identifier comes from the current cache
 * file if it exists. Otherwise it is taken from the JSON in an older file and copied to the
 * current one. Failing both, a new GUID is generated and written to the current cache.
 */
using Newtonsoft.Json;
using Cyreren.Core.Helpers;
using System;
using System.IO;

namespace Cyreren.Core.Telemetria
{
    public class RegistroUsuario
    {

        public string Nome { get; private set; }
        public string Email { get; private set; }
        public string Guid { get; private set; }


        public RegistroUsuario(string nome, string email, string guid)
        {
            Nome = nome;
            Email = email;
            Guid = guid;
        }

        public static RegistroUsuario GetRegistro(string nomeUsuario, string emailUsuario)
        {
            return new RegistroUsuario(nomeUsuario, emailUsuario, GetCodigoComputador());
        }

        private static string GetCodigoComputador()
        {
            string caminhoArquivoCache = Path.Combine(PastasPadrao.GetPastaCyreren(), @"registro.config");
            string caminhoArquivoCacheAntigo = Path.Combine(PastasPadrao.GetPastaCyreren(), @"usuario-sistema.config");

            // Each fallback runs only when the one before returns null, so an existing current
            // cache file means the older file is never read.
            return UsarCache() ??
                   UsarCacheAntigo() ??
                   GerarUsarRegistro();

            string UsarCache()
            {
                if (!File.Exists(caminhoArquivoCache)) return null;

                // The whole file content is returned untrimmed as the identifier.
                return File.ReadAllText(caminhoArquivoCache); 
            }

            string UsarCacheAntigo()
            {
                if (!File.Exists(caminhoArquivoCacheAntigo)) return null;

                var conteudo = File.ReadAllText(caminhoArquivoCacheAntigo);

                var registro = JsonConvert.DeserializeObject<RegistroUsuario>(conteudo);
                if (registro == null) return null;

                // Copying the old identifier to the current cache lets later calls take the first
                // branch.
                File.WriteAllText(caminhoArquivoCache, registro.Guid);

                return registro.Guid;
            }

            string GerarUsarRegistro()
            {
                var novoCodigo = System.Guid.NewGuid().ToString();

                File.WriteAllText(
                    caminhoArquivoCache,
                    novoCodigo
                );

                return novoCodigo;
            }
        }

        

    }
}
