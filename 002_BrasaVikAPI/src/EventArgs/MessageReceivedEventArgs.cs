/*
 * Event payload holding the raw SignalMessage, its type plus Data as JSON text, which
 * SignalRService raises before any typed dispatch.
 */
using BrasaVik.API.SignalR;
using System;

namespace BrasaVik.API.EventArgs
{
    public class MessageReceivedEventArgs : System.EventArgs
    {
        private SignalMessage message;

        internal MessageReceivedEventArgs(SignalMessage message)
        {
            this.Message = message;
        }

        public SignalMessage Message { get => message; private set => message = value; }
    }
}
