using Azure.Storage.Blobs;
using System.Threading.Tasks;

namespace ValraRen.Services
{
    public static class AzureServices
    {
        #region Static Constants
        private const string CONTAINER_NAME = "compartilhamento-relatorios";

        private const string CONNECTION_STRING =
            "DefaultEndpointsProtocol=https;AccountName=cyrerenblogstorage;AccountKey=<ACCOUNT_KEY>;EndpointSuffix=core.windows.net";

        /// <summary>
        /// The storage account is read through the CYREREN_AZURE_STORAGE setting; CONNECTION_STRING
        /// is the default.
        /// </summary>
        private static string ConnectionString => Environment.GetEnvironmentVariable("CYREREN_AZURE_STORAGE") ?? CONNECTION_STRING;
        #endregion


        #region Static Methods
        public static async Task<string> SendFileAsync(string filePath, string newName)
        {
            // UploadAsync without overwrite fails when a blob named newName already exists.
            var blob = new BlobContainerClient(ConnectionString, CONTAINER_NAME)
                .GetBlobClient(newName);
            await blob.UploadAsync(filePath);

            // The link is the blob's own address, of the same account and container; it is only
            // reachable if the container allows public reads.
            return blob.Uri.ToString();
        }
        #endregion
    }
}
