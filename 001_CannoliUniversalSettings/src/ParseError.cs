using System;

namespace Cannoli.UniversalSettings
{
    /// <summary>
    /// One problem met while loading or saving a settings file.
    /// </summary>
    public class ParseError
    {
        public Exception Exception { get; set; }
        public string Message { get; set; }
        /// <summary>
        /// The file the problem was met in.
        /// </summary>
        public string Source { get; set; }
        /// <summary>
        /// The text of the line that failed, when a file is loaded line by line.
        /// </summary>
        public string Line { get; set; }
        public int LineNumber { get; set; }
        public int PositionNumber { get; set; }
    }
}
