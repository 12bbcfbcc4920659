/*
 * Event payload with the SignalR connection state before and after one transition, raised by
 * SignalRService for every hub state change.
 */
using Microsoft.AspNet.SignalR.Client;
using System;

namespace BrasaVik.API.EventArgs
{
    public class ConnectionStateChangedEventArgs : System.EventArgs
    {
        private ConnectionState oldState;
        private ConnectionState newState;

        /// <summary>
        /// Internal, so only this assembly creates instances, and the private setters leave them
        /// read-only to handlers.
        /// </summary>
        internal ConnectionStateChangedEventArgs(ConnectionState oldState, ConnectionState newState)
        {
            this.OldState = oldState;
            this.NewState = newState;
        }

        public ConnectionState OldState { get => oldState; private set => oldState = value; }
        public ConnectionState NewState { get => newState; private set => newState = value; }
    }
}
