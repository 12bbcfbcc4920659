/*
 * Data holder for a SignalR message: MessageType holds the event name, two of which are defined as
 * constants, and Data carries the payload as a string.
 */
namespace BrasaVik.API.SignalR
{
    public class SignalMessage
    {
        public const string SettingsChangedMessage = "DeviceSettingsChnaged";
        public const string ProcessAllowedMessage = "ProcessAllowed";
        private string _MessageType;
        private string _Data;
        public string MessageType { get => _MessageType; set => _MessageType = value; }
        public string Data { get => _Data; set => _Data = value; }

        public SignalMessage()
        {

        }
    }
}
