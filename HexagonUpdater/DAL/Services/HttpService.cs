using System;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.DAL.Models;
using HexagonUpdater.Models;

namespace HexagonUpdater.DAL.Services
{
    /// <summary>
    /// Requests through the proxy of the settings (read at every request, so changes apply at once).
    /// </summary>
    public class HttpService : IHttpService
    {
        private readonly WebConfiguration _proxyConfiguration;

        public HttpService(WebConfiguration i_ProxyConfiguration)
        {
            _proxyConfiguration = i_ProxyConfiguration;
        }

        public bool IsNetworkLikelyAvailable(string i_Url)
        {
            try
            {
                var request = CreateRequest(i_Url, "HEAD");
                request.Timeout = 10000;
                request.GetResponse().Dispose();

                return true;
            }
            catch (WebException e)
            {
                // Any answer, an error status included, shows the server is reachable.
                e.Response?.Dispose();

                return e.Response != null;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public async Task<bool> RemoteFileExist(string i_Url)
        {
            try
            {
                (await CreateRequest(i_Url, "HEAD").GetResponseAsync()).Dispose();

                return true;
            }
            catch (WebException e)
            {
                e.Response?.Dispose();

                return false;
            }
        }

        /// <summary>
        /// Copies i_Source (a URL or a file path) to i_Destination, through a partial file that is
        /// removed on failure. A cancel throws TaskCanceledException; a failed request or a missing
        /// source WebClientDownloadException.
        /// </summary>
        public async Task Download(string i_Source, string i_Destination, CancellationToken i_Token)
        {
            var partial = i_Destination + ".part";
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(i_Destination)));
            try
            {
                using (var output = File.Create(partial))
                {
                    if (i_Source.IsUrl())
                    {
                        var request = CreateRequest(i_Source, "GET");
                        using (i_Token.Register(request.Abort))
                        using (var response = await request.GetResponseAsync())
                        using (var input = response.GetResponseStream())
                        {
                            await input.CopyToAsync(output, 81920, i_Token);
                        }
                    }
                    else
                    {
                        using (var input = File.OpenRead(i_Source.WindowsToLocalPath()))
                        {
                            await input.CopyToAsync(output, 81920, i_Token);
                        }
                    }
                }

                File.Delete(i_Destination);
                File.Move(partial, i_Destination);
            }
            catch (Exception e)
            {
                File.Delete(partial);
                if (i_Token.IsCancellationRequested)
                {
                    throw new TaskCanceledException($"Download of ({i_Source}) canceled", e);
                }

                if (e is WebException || e is FileNotFoundException || e is DirectoryNotFoundException)
                {
                    throw new WebClientDownloadException($"Could not download ({i_Source}): {e.Message}", e);
                }

                throw;
            }
        }

        private HttpWebRequest CreateRequest(string i_Url, string i_Method)
        {
            var request = (HttpWebRequest)WebRequest.Create(i_Url);
            request.Method = i_Method;
            request.UserAgent = "HexagonUpdater";
            request.Proxy = _proxyConfiguration?.CreateProxy() ?? WebRequest.DefaultWebProxy;

            return request;
        }
    }
}
