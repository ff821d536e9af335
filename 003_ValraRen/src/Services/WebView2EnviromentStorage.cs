/*
 * Creates one WebView2 environment on the first call and returns that same environment on later
 * calls, with its user data stored under the maps folder in Cache\WebView2.
 */
using System.IO;
using Microsoft.Web.WebView2.Core;
using Cyreren.Services;

namespace ValraRen.Services
{
    public static class WebView2EnviromentStorage
    {
        /// <summary>
        /// Stays null until the first GetEnvironmentAsync call completes.
        /// </summary>
        private static CoreWebView2Environment _enviroment;
        
        public static async Task<CoreWebView2Environment> GetEnvironmentAsync()
        {
            if (_enviroment == null)
            {
                _enviroment = await CoreWebView2Environment.CreateAsync(userDataFolder: Path.Combine(PastasPadrao.GetPastaMapas(), "Cache", "WebView2"));
            }
            
            return _enviroment;
        }
    }
}
