/*
 * Event payload wrapping the DeviceSettings that SignalRService deserializes from a hub message
 * and passes to DeviceSettingsChanged subscribers, read-only outside the class.
 */
using BrasaVik.API.Entities;
using System;

namespace BrasaVik.API.EventArgs
{
    public class DeviceSettingsEventArgs : System.EventArgs
    {
        private DeviceSettings settings;

        internal DeviceSettingsEventArgs(DeviceSettings settings)
        {
            this.Settings = settings;
        }

        public DeviceSettings Settings { get => settings; private set => settings = value; }
    }
}
