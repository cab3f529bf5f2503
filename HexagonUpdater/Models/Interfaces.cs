using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace HexagonUpdater.Models.Interfaces
{
    /// <summary>
    /// Telemetry the program sends; the program supplies the implementation.
    /// </summary>
    public interface ITelemetryClient
    {
        void TrackEvent(string name);
        void TrackEvent(string name, object data);
        void TrackRequest(string name, object data);
        void TrackRequest(string name, DateTimeOffset start, TimeSpan duration);

        /// <summary>
        /// Opens an operation that later telemetry belongs to; with i_EndPrevious an open one is
        /// ended first.
        /// </summary>
        void StartOperation(bool i_EndPrevious = true);
        void EndOperation();

        /// <summary>
        /// Runs and tracks i_Operation as a dependency; its exceptions reach the caller.
        /// </summary>
        Task DependencyOperationAsync(Func<Task> i_Operation, string name, string commandName = null, object data = null);
    }

    /// <summary>
    /// Where the current catalog comes from: a server URL or a folder, and the catalog file.
    /// </summary>
    public interface ICatalogSettings
    {
        string Server { get; }
        string File { get; }
    }

    /// <summary>
    /// A catalog database file read as typed collections.
    /// </summary>
    public interface IUpdaterDatabase
    {
        string Filename { get; set; }
        IEnumerable<T> ReadAll<T>();
    }
}
