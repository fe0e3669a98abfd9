using System;

namespace Norritia.WPF.Flow
{
    /// <summary>
    /// AddFlowException
    /// </summary>
    public class AddFlowException : ApplicationException
    {
        /// <summary>
        /// Only a message constructor is offered, so no inner exception can be attached.
        /// </summary>
        public AddFlowException(string message) : base(message) { }
    }
}
