/*
 * Uploads files to a hub over HTTP, either from the edge's log folder or from byte arrays carried
 * in bus messages. The constructor wires everything to the message bus. A file list request
 * publishes metadata for the log folder, and a file request reads a log file into memory and posts
 * it. A memory file request wraps its bytes in a stream and posts them, and a hub connection
 * message stores the hub URL and cookie container. Each upload ends in PostMultipartStream, which
 * builds a fresh HttpClient from that stored connection state. Upload failures are logged and
 * published as EdgeLogTransportError rather than thrown back to the bus.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using IXMEBEX.Edge.Common.Helpers;
using IXMEBEX.Edge.Common.Models;
using IXMEBEX.Edge.Engine.Configuration;
using IXMEBEX.Edge.Engine.Helpers;
using IXMEBEX.Edge.Engine.Models;
using Newtonsoft.Json.Linq;

namespace IXMEBEX.Edge.Engine
{
    /// <summary>
    ///     Handles all of the outbound file transport.
    /// </summary>
    public class FileTransportController : BaseController
    {
        #region Constructor

        public FileTransportController(ApplicationExitingToken token, IIxmebexConfig ixmebexConfig, MessageBus bus)
            : base(token, bus)
        {
            IxmebexConfig = ixmebexConfig;

            // Select is deferred, so the FileInfo reads in GatherFileList happen when a subscriber
            // enumerates the published sequence, not here.
            bus.Subscribe<FileListRequest>(fileListRequest => Bus.Publish(GatherFileList()));
            // SendFile catches its own failures, so this async handler reports errors through the
            // bus rather than by throwing.
            bus.Subscribe<FileRequest>(async fileRequest => await SendFile(fileRequest).ConfigureAwait(false));
            bus.Subscribe<MemoryFileRequest>(async memoryFileRequest =>
            {
                // A MemoryFileRequest is passed on as a FileRequest. Null or zero-length bytes are
                // only logged, with no EdgeLogTransportError published.
                if (memoryFileRequest.FileBytes != null && memoryFileRequest.FileBytes.Length > 0)
                {
                    var file = new MemoryStream(memoryFileRequest.FileBytes);
                    file.Seek(0, SeekOrigin.Begin);

                    await SendStream(file, memoryFileRequest);
                }
                else
                {
                    Logger.Error($"Unable to send in memory file request because the file is empty or null. IxmebexId={IxmebexConfig.EdgeId} FileName={memoryFileRequest.FileName}");
                }
            });

            // Later connection messages overwrite both values. Each upload reads them when it
            // builds its client, so it uses whatever hub was last announced.
            bus.Subscribe<IIxmebexHubConnection>(connection =>
            {
                BaseUrl = connection.Url.Hub;
                HubConnectionCookieContainer = connection.ConnectionCookieContainer;
            });
        }

        #endregion

        #region Properties

        /// <summary>
        ///     Gets the name of the logger.
        /// </summary>
        /// <value>
        ///     The name of the logger.
        /// </value>
        public override string LoggerName => "FileTransport";

        /// <summary>
        ///     Gets the IXMEBEX configuration.
        /// </summary>
        /// <value>
        ///     The IXMEBEX configuration.
        /// </value>
        private IIxmebexConfig IxmebexConfig { get; }

        /// <summary>
        ///     Gets or sets the base URL.
        /// </summary>
        /// <value>
        ///     The base URL.
        /// </value>
        private Uri BaseUrl { get; set; }

        /// <summary>
        ///     Gets or sets the hub connection cookie container.
        /// </summary>
        /// <value>
        ///     The hub connection cookie container.
        /// </value>
        private System.Net.CookieContainer HubConnectionCookieContainer { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Returns a relative path resolved against the client's BaseAddress: Log files go to
        /// "logupload" and every other type to "fileupload".
        /// </summary>
        private string GetEndpoint(PulseFileType fileType)
        {
            // ReSharper disable once SwitchStatementMissingSomeCases
            switch (fileType)
            {
                case PulseFileType.Log:
                    return "logupload";
                default:
                    return "fileupload";
            }
        }

        /// <summary>
        /// There is nothing to start, because the constructor's subscriptions do all the work; this
        /// returns an already completed task.
        /// </summary>
        protected override Task StartInternal()
        {
            return Task.FromResult(true);
        }

        /// <summary>
        ///     Gathers the metadata of the files in the log folder.
        /// </summary>
        private IEnumerable<EdgeFileMetadata> GatherFileList()
        {
            return Directory.EnumerateFiles(IxmebexConfig.LogFolder).Select(x =>
            {
                var fileInfo = new FileInfo(x);
                return new EdgeFileMetadata
                {
                    FileName = fileInfo.Name,
                    Size = fileInfo.Length,
                    CreatedDate = fileInfo.CreationTimeUtc,
                    ModifiedDate = fileInfo.LastWriteTimeUtc
                };
            });
        }

        /// <summary>
        ///     Sends the file.
        /// </summary>
        /// <param name="file">The file.</param>
        /// <param name="fileRequest">The file request.</param>
        /// <returns></returns>
        private async Task SendStream(Stream file, FileRequest fileRequest)
        {
            // No FileInfo is passed, so the creation and modification dates in the upload fall
            // back to the current UTC time.
            await PostMultipartStream(file, fileRequest);
        }

        /// <summary>
        ///     Sends the file.
        /// </summary>
        /// <param name="fileRequest">The file request.</param>
        /// <returns></returns>
        private async Task SendFile(FileRequest fileRequest)
        {
            // Path.Combine returns FileName alone when it is rooted and keeps any ".." segments,
            // so the check below is what confines requests to the log folder.
            var path = Path.Combine(IxmebexConfig.LogFolder, fileRequest.FileName);

            if (!IsInsideFolder(IxmebexConfig.LogFolder, path))
            {
                var error = new UnauthorizedAccessException($"File {fileRequest.FileName} is not located in the log folder.");
                Logger.Error(error, $"Unable to send file {fileRequest.FileName}, because {error.Message}");
                Bus.Publish(new EdgeLogTransportError { Exception = error, FileName = fileRequest.FileName ?? string.Empty });
                return;
            }

            try
            {
                var fileInfo = new FileInfo(path);

                // FileShare.ReadWrite allows the file to be read while it is still being written.
                // Copying to memory gives a snapshot whose length matches the Size sent in the
                // header.
                using (var fileStream = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                using (var memoryStream = new MemoryStream())
                {
                    await fileStream.CopyToAsync(memoryStream);

                    // CopyToAsync leaves the position at the end, so without this rewind the
                    // upload would start reading from the end of the stream.
                    memoryStream.Seek(0, SeekOrigin.Begin);

                    // Passing fileInfo makes the upload carry the file's real creation and write
                    // times instead of the current time.
                    await PostMultipartStream(memoryStream, fileRequest, fileInfo);
                }
            }
            catch (Exception e)
            {
                Logger.Error(e, $"Unable to send file {fileRequest.FileName}, because {e.Message}");
                Bus.Publish(new EdgeLogTransportError { Exception = e, FileName = fileRequest.FileName ?? string.Empty });
            }
        }

        /// <summary>
        ///     Determines whether the path lies within the folder.
        /// </summary>
        /// <param name="folder">The folder.</param>
        /// <param name="path">The path.</param>
        /// <returns></returns>
        private static bool IsInsideFolder(string folder, string path)
        {
            // A null or empty folder falls back to the current directory. A separator is appended
            // so that a sibling folder sharing the prefix does not match: with base "/data/logs/",
            // "/data/logs2/a.txt" fails, and "/data/logs/../x" resolves to "/data/x" and fails
            // too.
            var basePath = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder);
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal))
            {
                basePath += Path.DirectorySeparatorChar;
            }

            // The comparison ignores case, so a path differing from the folder only in letter case
            // still counts as inside.
            return Path.GetFullPath(path).StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        ///     Posts the multipart stream.
        /// </summary>
        /// <param name="file">The file.</param>
        /// <param name="fileRequest">The file request.</param>
        /// <param name="fileInfo">The file information.</param>
        private async Task PostMultipartStream(Stream file, FileRequest fileRequest, FileInfo fileInfo = null)
        {
            string endpoint = null;

            try
            {
                endpoint = GetEndpoint(fileRequest.FileType);

                using (var client = GetHttpClient())
                using (var content = new MultipartFormDataContent())
                {
                    // The file is added as a single part with no headers of its own; the
                    // disposition below is set on the whole multipart body.
                    content.Add(new StreamContent(file));
                    // Name uses the request's server id when it is present, otherwise the edge id.
                    // FileNameStar carries the file type's enum name rather than a file name, and
                    // Size is the full stream length.
                    content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
                    {
                        Name = string.IsNullOrWhiteSpace(fileRequest.ServerIxmebexId) ? IxmebexConfig.EdgeId : fileRequest.ServerIxmebexId,
                        FileName = fileRequest?.FileName ?? string.Empty,
                        Size = file.Length,
                        CreationDate = fileInfo?.CreationTimeUtc ?? DateTimeOffset.UtcNow,
                        ModificationDate = fileInfo?.LastWriteTimeUtc ?? DateTimeOffset.UtcNow,
                        FileNameStar = fileRequest.FileType.ToString("G")
                    };

                    if (fileRequest.Context != null)
                    {
                        // The context travels as a second, unnamed string part after the file.
                        content.Add(new StringContent(fileRequest.Context));
                    }

                    var response = await client.PostAsync(endpoint, content).ConfigureAwait(false);
                    var responseContent = await response.Content.ReadAsStringAsync().ConfigureAwait(false);

                    if (!response.IsSuccessStatusCode)
                    {
                        // The JSON ExceptionMessage is preferred over the status reason phrase.
                        // The exception thrown below is caught at the end of this method, so it is
                        // logged and published with the status code, method and URI.
                        var message = ExtractJsonErrorMessage(responseContent) ?? response.ReasonPhrase;

                        throw new Exception(
                            $"Server returned {(int)response.StatusCode}: {message} ({response.RequestMessage.Method} {response.RequestMessage.RequestUri})");
                    }

                    // Size is a whole number, so the division truncates before formatting: 5000
                    // bytes logs as "4.0 kB".
                    Logger.Info(
                        $"{content.Headers.ContentDisposition.FileName} ({content.Headers.ContentDisposition.Size / 1024:N1} kB, {content.Headers.ContentDisposition.ModificationDate}) sent to hub({endpoint}) successfully.");
                }
            }
            catch (Exception e)
            {
                // The endpoint is still null in this message when the failure comes before it is
                // chosen, for example when the request itself is null.
                Logger.Error(e, $"Unable to send file {fileRequest?.FileName} to hub({endpoint}), because {e.Message}");
                Bus.Publish(new EdgeLogTransportError { Exception = e, FileName = fileRequest?.FileName ?? string.Empty });
            }
        }

        /// <summary>
        ///     Extracts the json error message.
        /// </summary>
        /// <param name="content">The content.</param>
        /// <returns>
        ///     <c>null</c> if <paramref name="content" /> is <c>null</c> or empty, or it doesn't contain
        ///     any valid JSON with a <c>ExceptionMessage</c> property; value of <c>ExceptionMessage</c> otherwise.
        /// </returns>
        public static string ExtractJsonErrorMessage(string content)
        {
            // Blank content returns null without any attempt to parse it.
            if (!string.IsNullOrWhiteSpace(content))
            {
                try
                {
                    // Invalid JSON, or a root that is not an object such as an array, throws here
                    // and ends as null. For example, {"ExceptionMessage":"Disk full"} yields "Disk
                    // full", while an empty value yields null.
                    var jObject = JObject.Parse(content);
                    var message = jObject.GetValue("ExceptionMessage")?.ToString();

                    return string.IsNullOrWhiteSpace(message) ? null : message;
                }
                catch (Exception)
                {
                }
            }

            return null;
        }

        /// <summary>
        ///     Gets the HTTP client.
        /// </summary>
        /// <returns></returns>
        private HttpClient GetHttpClient()
        {
            // Each call builds a new handler bound to the current cookie container. The caller
            // owns the client and disposes it with its using block.
            return new HttpClient(new HttpClientHandler { CookieContainer = HubConnectionCookieContainer }) { BaseAddress = BaseUrl };
        }

        #endregion
    }
}
