using ValraRen.Configuration;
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
        #endregion


        #region Static Methods
        public static async Task<string> SendFileAsync(string filePath, string newName)
        {
            // UploadAsync without overwrite fails when a blob named newName already exists.
            await new BlobContainerClient(CONNECTION_STRING, CONTAINER_NAME)
                .GetBlobClient(newName)
                .UploadAsync(filePath);

            // The link is built by hand from the account and container names, so it must be kept
            // in step with CONNECTION_STRING; it is only reachable if the container allows public
            // reads.
            return Settings.Endereco("https://cyrerenblogstorage.blob.core.windows.net/" + CONTAINER_NAME + "/" + newName);
        }
        #endregion
    }
}
