namespace Telbetec.Utils
{
    /// <summary>
    /// Source of one status line for SStatusLogMemory; a null or empty line is left out.
    /// </summary>
    internal interface ILogStatusDisplay : ILogIdentification
    {
        /// <summary>
        /// Readonly status to display
        /// </summary>
        string StatusLineText { get; }
    }
}
