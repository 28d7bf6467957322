using System;

namespace Telbetec.Utils
{
    /// <summary>
    /// Log for storing the internal state and "life cycle" of application
    /// </summary>
    /// <remarks>
    /// Designed to replace console.out and console.in output with more flexible/formated 
    /// output method. Allows for redirecting to files or discarding if not used in application.
    /// </remarks>
    public interface IStateLogMsg : IDisposable
    {
        /// <summary>
        /// Each time the state is changed this method should be called
        /// </summary>
        /// <param name="f_StateName">New state of the applcation</param>
		void SetState(string f_StateName);
    }
}
