using System;

namespace MsgConnect
{
    public class MCHandleMessageEventArgs : EventArgs
    {
        #region Internal state

        /// <summary>
        /// Contains the message to be processed
        /// </summary>
        public MCMessage Message;
        /// <summary>
        /// Contains the information about whether the message
        /// has been processed by a handler or not
        /// </summary>
        public bool Handled;

        #endregion
        public MCHandleMessageEventArgs(ref MCMessage message)
        {
            Message = message;
            Handled = false;
        }
    }
}
