/*
 * Keeps a SignalR hub connection to the API, sent with a machine-id header and a bearer token, and
 * turns incoming "Process" hub calls into .NET events. Connect builds a fresh HubConnection, hooks
 * state changes, registers the handler and blocks until start finishes, logging any failure
 * instead of throwing. Each incoming JObject becomes a SignalMessage, is raised through
 * MessageReceived, then is deserialized into DeviceSettings or ProcessItem by its MessageType.
 * When the connection drops, the state handler runs Reconnect, which rebuilds the connection every
 * five seconds until it is connected, disposed or explicitly disconnected.
 */
using log4net;
using Microsoft.AspNet.SignalR.Client;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Threading.Tasks;
using BrasaVik.API.EventArgs;
using BrasaVik.API.Entities;

namespace BrasaVik.API.SignalR
{
    public class SignalRService : IDisposable
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(SignalRService));
        private const string hubName = "voodoohub";
        private const string signalREndPointPath = "/signalr";
        private const string headerDeviceMachineIdKey = "X-VS-MASHINEID";
        private readonly string apiBaseUrl;
        
        private HubConnection hubConnection;
        
        private bool isDisposing;
        private bool isDisconnected;
        /// <summary>
        /// Must be true for a Disconnected state to start Reconnect; Disconnect and Reconnect set
        /// it false while they run and back to true when they end.
        /// </summary>
        private bool doStopReconnecting = true;
        private string machineId;
        private string token;

        public event EventHandler<MessageReceivedEventArgs> MessageReceived;
        public event EventHandler<DeviceSettingsEventArgs> DeviceSettingsChanged;
        public event EventHandler<ConnectionStateChangedEventArgs> ConnectionStateChange;
        public event EventHandler<ProcessAllowedEventArgs> ProcessAllowed;

        public SignalRService(string baseUrl)
        {
            apiBaseUrl = baseUrl;
        }

        /// <summary>
        /// Stores the credentials so Reconnect can reuse them and replaces hubConnection on every
        /// call; waiting on Start blocks the caller, and a failed start is logged, not thrown.
        /// </summary>
        internal void Connect(string machineId, string token)
        {
            this.machineId = machineId;
            this.token = token;
            isDisconnected = false;
            
            try
            {
                hubConnection = new HubConnection(apiBaseUrl + signalREndPointPath);
                hubConnection.Headers.Add(headerDeviceMachineIdKey, machineId);
                hubConnection.Headers.Add("Authorization", Constants.HttpHeaderBearerName + token);
                // Hooked before Start so transitions made by Start itself are reported too.
                hubConnection.StateChanged += OnConnectionStateChanged;
                
                var proxy = hubConnection.CreateHubProxy(hubName);
                proxy.Subscribe("Message");
                // Only the "Process" hub method is dispatched; its single argument arrives as a
                // JObject.
                proxy.On<JObject>("Process", (message) => OnReceiveMessage(message));
                hubConnection.Start().Wait();
            }
            catch (Exception ex)
            {
                log.Error(nameof(OnReceiveMessage), ex);
            }
        }

        public void Disconnect()
        {
            isDisconnected = true;
            doStopReconnecting = false;
            // Stopping is skipped when no connection was ever created or it is already
            // Disconnected.
            if (hubConnection != null && hubConnection.State != ConnectionState.Disconnected)
            {
                hubConnection.Stop(TimeSpan.FromSeconds(3));
                hubConnection.Dispose();
            }
            doStopReconnecting = true;
        }

        /// <summary>
        /// Each pass tears down the current connection, calls Connect, which blocks until its start
        /// completes or fails, then waits five seconds before rechecking; because Connect replaces
        /// hubConnection, the loop condition always reads the newest connection.
        /// </summary>
        private async Task Reconnect()
        {
            // Cleared for the whole loop so Disconnected states from connections torn down or
            // failing here do not start a second, nested Reconnect.
            doStopReconnecting = false;
            while (!isDisposing && !isDisconnected && hubConnection != null && hubConnection.State != ConnectionState.Connected)
            {
                if (hubConnection.State != ConnectionState.Disconnected)
                {
                    hubConnection.Stop(TimeSpan.FromSeconds(3));
                }
                hubConnection.Dispose();
                Connect(this.machineId, this.token);
                
                await Task.Delay(5000);
            }

            doStopReconnecting = true;
        }
        /// <summary>
        /// Raises ConnectionStateChange for every transition first, then starts Reconnect only on
        /// Disconnected while the flag allows it.
        /// </summary>
        private async void OnConnectionStateChanged(StateChange stateChange)
        {
            ConnectionStateChange?.Invoke(this, new ConnectionStateChangedEventArgs(stateChange.OldState, stateChange.NewState));

            // SignalR Disconnected due to loss of network connectivity, port block, or even server restart
            if (stateChange.NewState == ConnectionState.Disconnected && doStopReconnecting) {
                await Reconnect();
            }
        }

        /// <summary>
        /// A malformed message, such as one without a Data key, throws inside the try and is only
        /// logged, as are deserialization failures and exceptions from the typed event handlers.
        /// </summary>
        private void OnReceiveMessage(JObject o)
        {
            string messageType = null;
            try
            {
                var p = new SignalMessage();

                p.MessageType = o["MessageType"].Value<string>();
                p.Data = o["Data"].ToString();

                // Fires for every parsed message before the type check, so these handlers also see
                // settings and process messages; their exceptions are logged inside
                // OnMessageReceived and do not stop the typed dispatch.
                OnMessageReceived(p);

                messageType = p.MessageType;

                // A MessageType equal to neither code reaches only MessageReceived.
                if(messageType == DeviceSettings.MessageTypeCode)
                {
                    OnDeviceSettingsChanged(JsonConvert.DeserializeObject<DeviceSettings>(p.Data));
                }
                else if (messageType == ProcessItem.MessageTypeCode)
                {
                    OnProcessAllowed(JsonConvert.DeserializeObject<ProcessItem>(p.Data));
                }
            }
            catch(Exception ex)
            {
                log.Error(nameof(OnReceiveMessage), ex);
            }
        }

        private void OnMessageReceived(SignalMessage signalMessage)
        {
            try
            {
                if (MessageReceived == null) return;
                MessageReceived(this, new MessageReceivedEventArgs(signalMessage));
            }
            catch(Exception ex)
            {
                log.Error(nameof(OnMessageReceived), ex);
            }
        }

        /// <summary>
        /// Subscriber exceptions here are not caught locally but end in the catch of
        /// OnReceiveMessage.
        /// </summary>
        private void OnDeviceSettingsChanged(DeviceSettings setting)
        {
            if (DeviceSettingsChanged == null) return;
            DeviceSettingsChanged(this, new DeviceSettingsEventArgs(setting));
        }
        private void OnProcessAllowed(ProcessItem item)
        {
            if (ProcessAllowed == null) return;
            ProcessAllowed(this, new ProcessAllowedEventArgs(item));
        }

        /// <summary>
        /// Disconnect runs only when a connection was ever created; a running Reconnect loop sees
        /// the isDisconnected and isDisposing flags on its next check and ends.
        /// </summary>
        public void Dispose()
        {
            if (hubConnection != null)
            {
                Disconnect();
            }
            isDisposing = true;
        }

        /// <summary>
        /// Runs Dispose, so a live connection is stopped even if Dispose was never called.
        /// </summary>
        ~SignalRService()
        {
            Dispose();
        }
    }
}
