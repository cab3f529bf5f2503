using System;
using System.Reflection;
using Microsoft.ApplicationInsights.Channel;
using Microsoft.ApplicationInsights.Extensibility;

namespace Updater.WPF.Utilities
{
    /// <summary>
    /// Stamps every telemetry item with the anonymous user, this run's session, the program's
    /// version and the operating system.
    /// </summary>
    public class AnalyticsTelemetryInitializer : ITelemetryInitializer
    {
        private static readonly string SessionId = Guid.NewGuid().ToString();
        private static readonly string Version = (Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly()).GetName().Version.ToString();

        public void Initialize(ITelemetry i_Telemetry)
        {
            i_Telemetry.Context.User.Id = AnalyticsThumbPrint.Value();
            i_Telemetry.Context.Session.Id = SessionId;
            i_Telemetry.Context.Component.Version = Version;
            i_Telemetry.Context.Device.OperatingSystem = Environment.OSVersion.ToString();
        }
    }
}
