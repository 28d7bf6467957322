using System;

namespace Telbetec.Utils
{
    /// <summary>
    /// Log for storing the internal state of application or transport date
    /// </summary>
    /// <remarks>
    /// Designed to replace console.out and console.in output with more flexible/formated 
    /// output method. Allows for redirecting to files or discarding if not used in application.
    /// </remarks>
    public interface IProgressLogMsg : IDisposable
    {
        /// <summary>
        /// At the beginnig of each function
        /// </summary>
        /// <param name="f_FunctionName">Name of the function</param>
        void StartFunction(string f_FunctionName);

        /// <summary>
        /// Call in loops to view danamic content
        /// </summary>
        /// <param name="f_ProgressText">Text showing operation</param>
        /// <param name="f_nCurrentPosition">current position</param>
        /// <param name="f_nTotalCount">count of all operations</param>
        void SetProgress(string f_ProgressText, int f_nCurrentPosition, int f_nTotalCount);

        /// <summary>
        /// At the end of each function
        /// </summary>
        void EndFunction();
    }
}
