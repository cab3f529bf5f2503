using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.Models;

namespace Updater.WPF.Interfaces
{
    /// <summary>
    /// Live connection to the update server: hands on its messages and reports whether it is up.
    /// </summary>
    public interface IConnectionService
    {
        Action<string> MessageReceivedAction { set; }

        WebConfiguration ProxyConfiguration { set; }

        Dictionary<string, Models.DownloadInfo> UnpackServerWorkPacket(string i_Message);

        Task InitializeService(IUpdaterDal i_UpdateService, bool i_ForceReload, CancellationToken i_Token);

        bool GetIsConnected();
    }
}
