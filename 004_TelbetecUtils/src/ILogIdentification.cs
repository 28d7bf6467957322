namespace Telbetec.Utils
{
    /// <summary>
    /// Identification string used as the unique key in status and console registries.
    /// </summary>
    internal interface ILogIdentification
    {
        /// <summary>
        /// Identification name of the log
        /// </summary>
        string LogIdentification { get; }
    }
}
