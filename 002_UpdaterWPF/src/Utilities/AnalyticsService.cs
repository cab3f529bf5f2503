/*
 * Lazily creates one shared telemetry client and hands it out through a locked getter. The first
 * request for the client also registers a telemetry initializer on the active configuration. A
 * separate method sets the active instrumentation key from a decrypted setting.
 */
using Cannoli.UniversalSettings;
using HexagonUpdater.Models.Interfaces;
using Microsoft.ApplicationInsights.Extensibility;
using NLog;

namespace Updater.WPF.Utilities
{
    public static class AnalyticsService
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        private static readonly object LockObject = new object();
        private static ITelemetryClient _client;
        public static ITelemetryClient Client
        {
            get
            {
                lock (LockObject)
                {
                    if (_client != null)
                    {
                        return _client;
                    }

                    // The initializer is registered only here, inside the null check under the
                    // lock, so concurrent first calls cannot add it twice.
                    TelemetryConfiguration.Active.TelemetryInitializers.Add(new AnalyticsTelemetryInitializer());
                    _client = new AnalyticTelemetryClient();
                }

                return _client;
            }
        }

        /// <summary>
        /// Points telemetry at the instrumentation key stored (encrypted) under "AIKey".
        /// </summary>
        public static void Initialize()
        {
            // The setting is read with an empty-string default and decrypted before it is
            // assigned.
            TelemetryConfiguration.Active.InstrumentationKey = CodedHelper.Decrypt(Settings.Get("AIKey", string.Empty));
        }
    }
}
