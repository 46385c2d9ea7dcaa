using System;
using System.IO;
using System.IO.Compression;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Hashing;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Exceptions;
using ElvaRia.LocalCache.Common.Updater.Extensions;
using ElvaRia.LocalCache.Common.Updater.Models;
using ElvaRia.LocalCache.Common.Updater.Models.TaskConfiguration;
using ElvaRia.LocalCache.Common.Utils;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Common.Updater.Tasks
{
    /// <summary>
    /// Downloads the update package into the temp folder, checks its checksum (SHA-256 for 64 hex
    /// characters, else MD5) and extracts it into the emptied new update folder.
    /// </summary>
    public class GetUpdateTask : IUpdateTask
    {
        public UpdaterTaskType TaskType => UpdaterTaskType.GetUpdate;

        private readonly GetUpdateConfiguration _configuration;
        private readonly string _tempFolder;
        private readonly string _newUpdateFolder;
        private readonly IWebClientFactory _webClientFactory;
        private readonly ILogger<GetUpdateTask> _logger;

        public GetUpdateTask(
            GetUpdateConfiguration configuration,
            string tempFolder,
            string newUpdateFolder,
            IWebClientFactory webClientFactory,
            ILoggerFactory loggerFactory)
        {
            _configuration = configuration;
            _tempFolder = tempFolder;
            _newUpdateFolder = newUpdateFolder;
            _webClientFactory = webClientFactory;
            _logger = loggerFactory.CreateLogger<GetUpdateTask>();
        }

        public async Task Execute(CancellationToken cancellationToken)
        {
            var fileName = Path.GetFileName(_configuration.Url.LocalPath);
            var packagePath = Path.Combine(_tempFolder, string.IsNullOrWhiteSpace(fileName) ? "update.zip" : fileName);
            Directory.CreateDirectory(_tempFolder);

            await Download(packagePath, cancellationToken).ConfigureAwait(false);

            var hashGenerator = _configuration.Checksum?.Length == 64 ? HashGenerators.Sha256 : HashGenerators.MD5;
            var checksum = FileHelper.HashFile(hashGenerator, packagePath);
            if (!string.Equals(checksum, _configuration.Checksum, StringComparison.OrdinalIgnoreCase))
            {
                throw new UpdaterException($"Checksum of the downloaded update {checksum} does not match {_configuration.Checksum}.");
            }

            var newUpdate = new DirectoryInfo(_newUpdateFolder);
            newUpdate.Create();
            newUpdate.Empty();
            using (var archive = ZipFile.OpenRead(packagePath))
            {
                archive.ExtractToDirectory(_newUpdateFolder, Path.GetFileNameWithoutExtension(packagePath));
            }
            _logger.LogInformation("Update {Url} extracted to {NewUpdateFolder}", _configuration.Url, _newUpdateFolder);
        }

        public Task Backup()
        {
            return Task.CompletedTask;
        }

        public Task Rollback()
        {
            return Task.CompletedTask;
        }

        private async Task Download(string packagePath, CancellationToken cancellationToken)
        {
            using (var client = _webClientFactory.GetClient())
            using (var response = await client.GetStreamedAsync(_configuration.Url.AbsoluteUri, cancellationToken).ConfigureAwait(false))
            {
                if (!response.IsSuccessStatusCode)
                {
                    throw new UpdaterException($"Failed to download the update from {_configuration.Url}: {(int)response.StatusCode} {response.ReasonPhrase}");
                }

                var total = response.Content.Headers.ContentLength ?? -1;
                using (var source = await response.Content.ReadAsStreamAsync().ConfigureAwait(false))
                using (var target = new FileStream(packagePath, FileMode.Create, FileAccess.Write))
                {
                    var buffer = new byte[Constants.DefaultBlockSize];
                    long downloaded = 0;
                    int read;
                    while ((read = await source.ReadAsync(buffer, 0, buffer.Length, cancellationToken).ConfigureAwait(false)) > 0)
                    {
                        await target.WriteAsync(buffer, 0, read, cancellationToken).ConfigureAwait(false);
                        downloaded += read;
                        _configuration.Progress?.Report(new DownloadProgressInfo(downloaded, total));
                    }
                }
            }
        }
    }
}
