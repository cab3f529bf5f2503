using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Timers;
using System.Web;
using System.Xml.XPath;
using Cannoli.Services;
using Cannoli.UniversalSettings;
using Cannoli.v5_0.Base.ViewModels.Simple;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using HtmlAgilityPack;
using NLog;
using Updater.WPF.Properties;
using Settings = Cannoli.UniversalSettings.Settings;

// ReSharper disable IdentifierTypo

namespace Updater.WPF.Services
{
    /// <summary>
    /// Loads the feed settings, scrapes articles from the first feed, and raises a slide-advance
    /// event every 5 seconds while the slideshow timer runs.
    /// </summary>
    public class WebContentService : SimpleViewModelBase
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        private readonly GlobalSettings _globalSettings;
        private FeedRoot _feeds;
        private Timer SlideshowTimer { get; set; }
        public event SlideshowTimerEvent OnAdvanceSlide;

        public bool IsBusy
        {
            get => Get<bool>();
            set => Set(value);
        }

        public WebContentService(GlobalSettings i_GlobalSettings)
        {
            _globalSettings = i_GlobalSettings;
        }

        public async Task LoadFeedConfiguration(IUpdaterDal i_UpdateService)
        {
            if (i_UpdateService.CatalogManager.UpdateManger == null) return;

            var ioService = new IoService(i_UpdateService.HttpService);

            var feedCatalog = new DefaultRemoteFile
            {
                Server = new DefaultRemoteServer
                {
                    Server = i_UpdateService.CatalogManager.Catalog.Server
                },
                File = "Feeds_v3.json",
                LocalLocation = "Feeds_v3.json".ToUserDataFilename(),
                Query = "?sig=<FEEDS_SAS_TOKEN_PLACEHOLDER>"
            };

            if (!await ioService.Copy(feedCatalog))
            {
                // The feed table is reset before throwing, so a later GetArticles finds no feed
                // and returns an empty list instead of using stale feeds.
                _feeds = new FeedRoot(); // load an empty feed table

                throw new Exception($@"  Error downloading {feedCatalog.File}");
            }

            _feeds = JsonService.Deserialize<FeedRoot>(feedCatalog);

            if (!_globalSettings.IsOffline)
                UpdateOfflineCatalog(feedCatalog);
        }

        /// <summary>
        /// Same copy as the one in GroupService, but any other error is logged and never reaches
        /// the caller.
        /// </summary>
        private static void UpdateOfflineCatalog(DefaultRemoteFile i_FeedCatalog)
        {
            try
            {
                var offlineFolderName = Settings.Get("OfflineCatalogFolder", string.Empty);

                if (offlineFolderName.IsNullOrEmpty()) return;

                var offlineFolder = new DirectoryInfo(offlineFolderName);

                if (!offlineFolder.Exists)
                {
                    try
                    {
                        offlineFolder.Create();
                    }
                    catch (Exception exception)
                    {
                        CannoliMessageBox.Service.ShowError(string.Format(Resources.GroupService_UpdateOfflineCatalog_WriteError, offlineFolderName,  exception.Message));
                        return;
                    }
                }

                try
                {
                    File.Copy(i_FeedCatalog.File.ToUserDataFilename(), $"{offlineFolderName}\\{i_FeedCatalog.File}", true);
                }
                catch (Exception exception)
                {
                    CannoliMessageBox.Service.ShowError(string.Format(Resources.GroupService_UpdateOfflineCatalog_WriteError, offlineFolderName, exception.Message));
                }
            }
            catch (Exception exception)
            {
                Logger.Error(exception, "Could not update or create offline catalog");
            }
        }

        public async Task<List<Article>> GetArticles()
        {
            var list = new List<Article>();

            IsBusy = true;
            await Task.Run(() => // processes the xml on a background thread so the UI stays responsive
            {
                try
                {
                    Logger.Trace("Parsing articles");

                    // Only the first configured feed is scraped, and any others are ignored.
                    var feed = _feeds?.Feeds?.FirstOrDefault();

                    if (feed == null) return;

                    Logger.Trace($" Loading {feed.Url.DeTokenize()}");

                    var url = feed.Url.DeTokenize();

                    // Chinese-locale feed paths are swapped for the en-US page before fetching.
                    if (url.Contains("/zh-HK/") || url.Contains("/zh-CN/"))
                    {
                        url = url.Replace("/zh-HK/", "/en-US/");
                        url = url.Replace("/zh-CN/", "/en-US/");
                    }

                    // A failed fetch returns an empty string, so no nodes match and the outer
                    // catch logs the null result.
                    var sourceHtml = GetUrlData(url);


                    var doc = new HtmlDocument();
                    doc.LoadHtml(sourceHtml);

                    Logger.Trace($" Selecting nodes with XPath({feed.Definition.Body})");
                    var nodes = doc.DocumentNode.SelectNodes(feed.Definition.Body);

                    Logger.Trace($" Found ({nodes.Count}) nodes");

                    var logit = false;
                    foreach (var node in nodes)
                    {
                        var navi = (HtmlNodeNavigator)node.CreateNavigator();

                        // The full parse of the first node is traced once, to help debug XPath
                        // definitions without flooding the log for every node.
                        if (!logit)
                        {
                            try
                            {
                                Logger.Trace($" Parsing node with format =\n {nodes.First().InnerHtml}");

                                var title = navi.SelectSingleNode(feed.Definition.Title)?.Value;
                                Logger.Trace($@"Title({feed.Definition.Title}) = {HttpUtility.HtmlDecode(title).Trim()}");

                                var description = navi.SelectSingleNode(feed.Definition.Description)?.Value;
                                Logger.Trace($@"Description({feed.Definition.Description}) = {HttpUtility.HtmlDecode(description).Trim()}");

                                var image = RootRelativeUrl(navi.SelectSingleNode(feed.Definition.Image)?.Value, feed.Url);
                                Logger.Trace($@"Image({feed.Definition.Image}) = {image}");

                                var link = RootRelativeUrl(navi.SelectSingleNode(feed.Definition.Link)?.Value, feed.Url);
                                Logger.Trace($@"Link({feed.Definition.Link}) = {link}");

                                var tag = navi.SelectSingleNode(feed.Definition.Tag)?.Value;
                                Logger.Trace($@"Tag({feed.Definition.Tag}) = {HttpUtility.HtmlDecode(tag).Trim()}");
                            }
                            catch (Exception exception)
                            {
                                Logger.Debug(exception, "Could not parse node");
                            }
                            finally
                            {
                                logit = true;
                            }

                        }
                        try
                        {
                            // Articles missing a title, image, tag or link are added and then
                            // removed straight away. The description may be missing, and a null
                            // description makes Trim throw, which skips the node through the
                            // catch.
                            if (navi != null)
                            {
                                list.Add(new Article
                                {
                                    Title = HttpUtility.HtmlDecode(navi.SelectSingleNode(feed.Definition.Title)?.Value).Trim(),
                                    Description = HttpUtility.HtmlDecode(navi.SelectSingleNode(feed.Definition.Description)?.Value).Trim(),
                                    Image = RootRelativeUrl(navi.SelectSingleNode(feed.Definition.Image)?.Value, feed.Url),
                                    Link = RootRelativeUrl(navi.SelectSingleNode(feed.Definition.Link)?.Value, feed.Url),
                                    Tag = HttpUtility.HtmlDecode(navi.SelectSingleNode(feed.Definition.Tag)?.Value)?.Trim()
                                });

                                if (list.Last().Title == null ||
                                    list.Last().Image == null ||
                                    list.Last().Tag == null ||
                                    list.Last().Link == null)
                                {
                                    list.RemoveAt(list.Count - 1);

                                    Logger.Trace(" Removing article because of missing title, image, tag or link");
                                }
                            }
                        }
                        catch (Exception exception)
                        {
                            Logger.Error(exception, $"Could not create article for node ({node.OuterHtml})");
                        }
                    }
                }
                catch (Exception e)
                {
                    Logger.Error(e, $"Error building article list");
                }
            });
            // IsBusy is cleared after the background work, whether articles were found or not,
            // since every error is caught inside the task.
            IsBusy = false;

            return list;
        }

        /// <summary>
        /// Returns the page body, or an empty string on any failure. The 15000 ms timeout applies
        /// to getting the response.
        /// </summary>
        private static string GetUrlData(string i_Url)
        {
            try
            {
                if (WebRequest.Create(i_Url) is HttpWebRequest httpRequest)
                {
                    httpRequest.UserAgent = "GarrolorUU";
                    httpRequest.Timeout = 15000;

                    using (var httpResponse = httpRequest.GetResponse())
                    {
                        var stream = httpResponse.GetResponseStream() ?? throw new InvalidOperationException();

                        using (var reader = new StreamReader(stream))
                        {
                            return reader.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Error($"Receive DATA Error : {i_Url}{e}");
            }

            return "";
        }

        /// <summary>
        /// The timer raises this on a thread-pool thread, so handlers that touch the UI must
        /// marshal back to the UI thread themselves.
        /// </summary>
        private void AdvanceSlide(object state, ElapsedEventArgs i_ElapsedEventArgs)
        {
            OnAdvanceSlide?.Invoke(state);
        }

        private bool EnableTimer()
        {
            SlideshowTimer = new Timer()
            {
                Interval = 5000
            };

            SlideshowTimer.Elapsed += AdvanceSlide;
            SlideshowTimer.Start();

            return true;
        }

        private bool DisableTimer()
        {
            SlideshowTimer.Dispose();
            SlideshowTimer = null;

            return false;
        }

        /// <summary>
        /// With an override the timer is forced on (true) or off (false), and calling again in the
        /// same state does nothing. Without one it flips. The return value is whether the timer is
        /// running afterwards.
        /// </summary>
        public bool ToggleSlideshowTimer(bool? i_Override)
        {
            var isOn = SlideshowTimer != null;

            if (i_Override.HasValue)
            {
                return i_Override.Value
                    ? isOn
                        ? true
                        : EnableTimer()
                    : isOn
                        ? DisableTimer()
                        : false;
            }

            return isOn
                ? DisableTimer()
                : EnableTimer();
        }

        private string RootRelativeUrl(string i_Url, string i_HostUrl)
        {
            // A missing value stays null, so the article is dropped as missing its image or link.
            if (i_Url != null && !Uri.TryCreate(i_Url, UriKind.Absolute, out _))
            {
                var host = new Uri(i_HostUrl);

                return $"{host.Scheme}://{host.Authority}/{i_Url}";
            }

            return i_Url;
        }

        /// <summary>
        /// Stopping and restarting restarts the full 5-second interval, for example after the user
        /// changes slides by hand.
        /// </summary>
        public void ResetTimer()
        {
            if (SlideshowTimer is null)
                return;

            SlideshowTimer.Stop();
            SlideshowTimer.Start();
        }

        public delegate void SlideshowTimerEvent(object state);
    }
}
