using System;
using System.Threading.Tasks;
using Azure.Storage.Blobs;

namespace Cyreren.Integrador.Services
{
    /// <summary>
    /// Uploads the compressed sales database to the company's Azure Blob storage. The storage
    /// connection string is read through the CYREREN_AZURE_STORAGE setting; the account key is not
    /// part of the code.
    /// </summary>
    public static class AzureServices
    {
        private const string CONTAINER_NAME = "bancos-integrador";

        private static string ConnectionString =>
            Environment.GetEnvironmentVariable("CYREREN_AZURE_STORAGE")
            ?? "DefaultEndpointsProtocol=https;AccountName=cyrerenblogstorage;AccountKey=<ACCOUNT_KEY>;EndpointSuffix=core.windows.net";

        /// <summary>
        /// Replaces any blob of the same name and returns the blob's address.
        /// </summary>
        public static async Task<string> SendFileAsync(string filePath, string newName)
        {
            var blob = new BlobContainerClient(ConnectionString, CONTAINER_NAME).GetBlobClient(newName);
            await blob.UploadAsync(filePath, true);
            return blob.Uri.ToString();
        }
    }
}
