using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;
using HexagonUpdater.Models.Interfaces;
using Microsoft.ApplicationInsights;
using Microsoft.ApplicationInsights.DataContracts;
using Microsoft.ApplicationInsights.Extensibility;

namespace Updater.WPF.Utilities
{
    /// <summary>
    /// Telemetry through Application Insights: events, requests and dependencies go to the active
    /// configuration, and everything sent between StartOperation and EndOperation belongs to that
    /// operation.
    /// </summary>
    public class AnalyticTelemetryClient : ITelemetryClient
    {
        private const string OperationName = "UniversalUpdater";
        private readonly TelemetryClient _client = new TelemetryClient(TelemetryConfiguration.Active);
        private readonly Stack<IOperationHolder<RequestTelemetry>> _operations = new Stack<IOperationHolder<RequestTelemetry>>();

        public void TrackEvent(string name)
        {
            _client.TrackEvent(name);
        }

        public void TrackEvent(string name, object data)
        {
            _client.TrackEvent(name, new Dictionary<string, string> { { "Data", data?.ToString() } });
        }

        public void TrackRequest(string name, object data)
        {
            var request = new RequestTelemetry(name, DateTimeOffset.UtcNow, TimeSpan.Zero, "200", true);
            request.Properties["Data"] = data?.ToString();
            _client.TrackRequest(request);
        }

        public void TrackRequest(string name, DateTimeOffset start, TimeSpan duration)
        {
            _client.TrackRequest(name, start, duration, "200", true);
        }

        /// <summary>
        /// Operations nest: without i_EndPrevious the new one runs inside the open one, and
        /// EndOperation ends the newest.
        /// </summary>
        public void StartOperation(bool i_EndPrevious = true)
        {
            lock (_operations)
            {
                if (i_EndPrevious && _operations.Count > 0)
                {
                    _client.StopOperation(_operations.Pop());
                }

                _operations.Push(_client.StartOperation<RequestTelemetry>(OperationName));
            }
        }

        public void EndOperation()
        {
            lock (_operations)
            {
                if (_operations.Count > 0)
                {
                    _client.StopOperation(_operations.Pop());
                }
            }
        }

        public async Task DependencyOperationAsync(Func<Task> i_Operation, string name, string commandName = null, object data = null)
        {
            var start = DateTimeOffset.UtcNow;
            var watch = Stopwatch.StartNew();
            var success = false;

            try
            {
                await i_Operation();
                success = true;
            }
            finally
            {
                var dependency = new DependencyTelemetry("Updater", name, name, commandName, start, watch.Elapsed, success ? "0" : "1", success);
                dependency.Properties["Data"] = data?.ToString();
                _client.TrackDependency(dependency);
            }
        }
    }
}
