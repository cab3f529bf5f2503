using System;
using System.Threading;
using System.Threading.Tasks;
using HexagonUpdater.Models;
using Microsoft.AspNetCore.SignalR.Client;
using NLog;

namespace SignalRCore
{
    /// <summary>
    /// One connection to the SignalR hub that SignalR.json names. Each message the hub sends on the
    /// configured method goes to MessageReceivedAction; every connect and disconnect goes to
    /// ConnectionStateChangedAction. A dropped connection is started again until the token given
    /// to InitializeSignalR is cancelled.
    /// </summary>
    public class SignalRCoreBridge
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        private static readonly TimeSpan ReconnectDelay = TimeSpan.FromSeconds(30);
        private HubConnection _connection;

        public bool IsConnected { get; private set; }

        public Action<string> MessageReceivedAction { get; set; }

        public Action<bool> ConnectionStateChangedAction { get; set; }

        /// <summary>
        /// Connects, identifying this client by its thumbprint; a failed start throws to the caller.
        /// A connection made before is dropped first.
        /// </summary>
        public async Task InitializeSignalR(SignalRConfiguration i_Configuration, string i_ThumbPrint, CancellationToken i_Token)
        {
            if (_connection != null)
            {
                var previous = _connection;
                _connection = null;
                await previous.DisposeAsync();
            }

            var separator = i_Configuration.HubUrl.Contains("?") ? "&" : "?";
            var connection = new HubConnectionBuilder()
                .WithUrl($"{i_Configuration.HubUrl}{separator}thumbprint={Uri.EscapeDataString(i_ThumbPrint ?? string.Empty)}")
                .Build();

            connection.On<string>(i_Configuration.MessageMethod, i_Message => MessageReceivedAction?.Invoke(i_Message));
            connection.Closed += i_Error => OnClosed(connection, i_Error, i_Token);

            _connection = connection;
            await connection.StartAsync(i_Token);
            SetConnected(true);
        }

        private async Task OnClosed(HubConnection i_Connection, Exception i_Error, CancellationToken i_Token)
        {
            // A connection replaced by a later InitializeSignalR is not brought back.
            if (i_Connection != _connection) return;

            Logger.Warn(i_Error, "Live connection closed");
            SetConnected(false);

            while (!i_Token.IsCancellationRequested && i_Connection == _connection)
            {
                try
                {
                    await Task.Delay(ReconnectDelay, i_Token);
                    await i_Connection.StartAsync(i_Token);
                    SetConnected(true);
                    return;
                }
                catch (OperationCanceledException)
                {
                    return;
                }
                catch (Exception exception)
                {
                    Logger.Debug(exception, "Live connection could not be started again");
                }
            }
        }

        private void SetConnected(bool i_IsConnected)
        {
            IsConnected = i_IsConnected;
            ConnectionStateChangedAction?.Invoke(i_IsConnected);
        }
    }
}
