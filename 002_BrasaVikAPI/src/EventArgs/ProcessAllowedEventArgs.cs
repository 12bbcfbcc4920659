/*
 * Event payload carrying a ProcessItem deserialized from a hub message whose type matches
 * ProcessItem.MessageTypeCode, created only inside this assembly.
 */
using BrasaVik.API.Entities;
using System;

namespace BrasaVik.API.EventArgs
{
    public class ProcessAllowedEventArgs : System.EventArgs
    {
        private ProcessItem processItem;

        internal ProcessAllowedEventArgs(ProcessItem item)
        {
            this.ProcessItem = item;
        }

        public ProcessItem ProcessItem { get => processItem; private set => processItem = value; }
    }
}
