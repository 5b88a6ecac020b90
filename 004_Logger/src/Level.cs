//******************************************************
// Desc: List of different levels for log
//******************************************************
using System.Collections.Generic;

namespace Logger
{
    /// <summary>
    /// Order matters: filtering compares these values numerically, lowest first.
    /// </summary>
    public enum Level
    {
        Information,
        RelevantInformation,
        Warning,
        Error,
        Critical,
        /// <summary>
        /// Placed last so it passes every minimum level filter.
        /// </summary>
        ImportantInformation

    }

}// _namespace
