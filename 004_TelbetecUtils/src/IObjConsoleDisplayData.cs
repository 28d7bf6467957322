/*
 * Supplies the text a console writer prints before and after a log's output.
 */
namespace Telbetec.Utils
{
    internal interface IObjConsoleDisplayData : ILogIdentification
    {
        string PrintBefore { get; }
        string PrintAfter { get; }
    }
}
