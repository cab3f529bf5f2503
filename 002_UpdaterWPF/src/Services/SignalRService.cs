using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using Cannoli.v5_0.Interfaces;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using Newtonsoft.Json;
using NLog;
using SignalRCore;
using Updater.WPF.Interfaces;
using Updater.WPF.Utilities;

// ReSharper disable IdentifierTypo

namespace Updater.WPF.Services
{
    /// <summary>
    /// Downloads the live-connection settings and keeps one connection open through the bridge,
    /// passing received messages to MessageReceivedAction.
    /// </summary>
    public class SignalRService : IConnectionService
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        private readonly IMediator _mediator;

        private SignalRConfiguration _signalRConfiguration;
        private bool _isInitializing;

        public Action<string> MessageReceivedAction { get; set; }
        public WebConfiguration ProxyConfiguration { get; set; }
        private readonly SignalRCoreBridge _signalRCoreBridge = new SignalRCoreBridge();

        private CancellationTokenSource WebSocketCancellationSource { get; } = new CancellationTokenSource();

        public SignalRService(IMediator i_Mediator)
        {
            _mediator = i_Mediator;
            Application.Current.Exit += OnExit;
        }


        private async Task<bool> LoadConfiguration(IUpdaterDal i_UpdateService)
        {
            if (i_UpdateService.CatalogManager.UpdateManger == null) return false;

            // When already connected, this returns false so InitializeService skips
            // reinitializing.
            if (_signalRCoreBridge.IsConnected) return false;

            var ioService = new IoService(i_UpdateService.HttpService);

            var signalRConfiguration = new DefaultRemoteFile
            {
                Server = new DefaultRemoteServer
                {
                    Server = i_UpdateService.CatalogManager.Catalog.Server
                },
                File = "SignalR.json",
                LocalLocation = "SignalR.json".ToUserDataFilename(),
                Query = "?sig=<SIGNALR_SAS_TOKEN_PLACEHOLDER>"
            };

            if (!await ioService.Copy(signalRConfiguration))
            {
                Logger.Error($@"  Error downloading {signalRConfiguration.File}");

                return false;
            }

            // The settings are read from the local copy the download just wrote.
            _signalRConfiguration = JsonService.Deserialize<SignalRConfiguration>(signalRConfiguration.LocalLocation);

            return true;
        }

        /// <summary>
        /// Cancels the token source on application exit, then unhooks itself so the handler runs
        /// only once.
        /// </summary>
        private void OnExit(object i_Sender, ExitEventArgs i_Args)
        {
            WebSocketCancellationSource.Cancel();
            Application.Current.Exit -= OnExit;
        }

        private async Task InitializeSignalR(CancellationToken i_Token)
        {
            if (_signalRCoreBridge.IsConnected)
                return;

            // The flag blocks a second overlapping start while the first is still awaiting; the
            // finally block clears it even if the connect fails.
            if (_isInitializing) return;

            _isInitializing = true;

            try
            {
                await _signalRCoreBridge.InitializeSignalR(_signalRConfiguration, AnalyticsThumbPrint.Value(), i_Token);
                // The handlers are attached only after the bridge has initialized, so nothing is
                // raised through them before that.
                _signalRCoreBridge.MessageReceivedAction = OnMessageReceivedAction;
                _signalRCoreBridge.ConnectionStateChangedAction = i_B =>
                {
                    _mediator.NotifyColleagues("ConnectionStatusUpdate", i_B);
                };
            }
            finally
            {
                _isInitializing = false;
            }
        }

        private void OnMessageReceivedAction(string i_Message)
        {
            MessageReceivedAction?.Invoke(i_Message);
        }

        /// <summary>
        /// Turns a server message into a map of identity to download info. Empty or invalid JSON
        /// gives an empty map. Each order's DownloadInfo is itself a JSON string holding a
        /// "DownloadInfo" object. A duplicate identity throws, which is logged, and only the orders
        /// added before it are kept.
        /// </summary>
        public Dictionary<string, Models.DownloadInfo> UnpackServerWorkPacket(string i_Message)
        {
            var workOrder = new Dictionary<string, Models.DownloadInfo>();

            try
            {
                var packetTemplate = new
                {
                    Code = "",
                    Orders = new[] { new { Identity = "", DownloadInfo = "" } }
                };

                if (i_Message.IsNotNullOrEmpty() && JsonService.IsValidJson(i_Message))
                {
                    var packet = JsonConvert.DeserializeAnonymousType(i_Message, packetTemplate);

                    foreach (var order in packet.Orders)
                    {
                        var downloadInfoTemplate = new { DownloadInfo = new Models.DownloadInfo() };

                        var serverDownloadInfo = JsonConvert.DeserializeAnonymousType(order.DownloadInfo, downloadInfoTemplate).DownloadInfo;

                        workOrder.Add(order.Identity, serverDownloadInfo);
                    }
                }
            }
            catch (Exception exception)
            {
                Logger.Error(exception, $"Could not decode message ({i_Message})");
            }

            return workOrder;
        }

        public async Task InitializeService(IUpdaterDal i_UpdateService, bool i_ForceReload, CancellationToken i_Token)
        {
            if (await LoadConfiguration(i_UpdateService))
                await InitializeSignalR(i_Token);
        }

        public bool GetIsConnected()
        {
            try
            {
                return _signalRCoreBridge.IsConnected;
            }
            catch (Exception exception)
            {
                Logger.Error(exception, "Alex was right! The end of the world is here!!!");
                return false;
            }
        }
    }
}
