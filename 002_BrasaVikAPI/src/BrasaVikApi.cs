/*
 * Wraps a JSON-over-HTTP service using HttpWebRequest: it keeps a bearer token in memory and in a
 * token file, builds endpoint URIs from the base URL and a machine key, and deserializes replies
 * with Newtonsoft.Json. The constructor's Init reloads a saved token, so a new instance can start
 * logged in; Login and LoginAsFree first call Logout, then post credentials and store the returned
 * token. Every public call goes through Get, Post or Put, which build the request with
 * CreateRequest, clear the token on a 401 via ProcessWebException, and turn the body into the
 * result with Conversion. RegisterDevice also opens the SignalR connection with the server's
 * machine id and the current token.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using BrasaVik.API.Entities;
using BrasaVik.API.Exceptions;
using BrasaVik.API.SignalR;
using BrasaVik.API.Utils;

namespace BrasaVik.API
{
    /// <summary>
    /// BrasaVik api
    /// </summary>
    public class BrasaVikApi
    {
        private const String _userAgent = ".NET Api v3";
        private const String _path = "/api/v3/";
        /// <summary>
        /// A token saved here lets a later instance reuse the last login; Logout and any 401
        /// response delete the file.
        /// </summary>
        private const String _tokenFilename = "brasavik-token.json";
        private const String _appDataFolder = @"C:\ProgramData\BrasaVik\";
        /// <summary>
        /// Expected without a trailing slash, because every URI appends _path, which starts with a
        /// slash.
        /// </summary>
        private readonly String _baseUrl;
        /// <summary>
        /// Null or empty means logged out; otherwise CreateRequest sends it as a Bearer
        /// Authorization header.
        /// </summary>
        private String _accessToken;
        private SignalRService _signalRService;
        /// <summary>
        /// When UserAgent is never set, the null concatenates as empty in CreateRequest, so only
        /// the fixed suffix is sent.
        /// </summary>
        private string _userAgentString;
        /// <summary>
        /// When set, this replaces the hardware hash in every machine-specific URI and in the
        /// device registration.
        /// </summary>
        private String _machineKey;


        /// <summary>
        /// Instant SignalR connection of api
        /// </summary>
        public SignalRService InstantConnection
        {
            get => _signalRService;
            private set => _signalRService = value;
        }

        public String UserAgent
        {
            get => _userAgentString;
            set => _userAgentString = value;
        }

        /// <summary>
        /// These URIs are rebuilt on each access, so a change to MachineKey applies from the next
        /// call onward.
        /// </summary>
        private String _loginUri => _baseUrl + _path + "account/login/";
        private String _freeLoginUri => _baseUrl + _path + "account/loginfree/";
        private String _accountinfoUri => _baseUrl + _path + "account";
        private String _registerDeviceUri => _baseUrl + _path + "device/register/";
        private String _snapshotUri => _baseUrl + _path + "device/snapshot/" + machineKeyForService + "/";
        private String _allowedProcessesUri => _baseUrl + _path + "device/settings/" + machineKeyForService + "/allowedprocesses";
        private String _settingsUri => _baseUrl + _path + "device/settings/" + machineKeyForService + "/";
        private String _logUri => _baseUrl + _path + "device/log/";
        private String _updateUri => _baseUrl + _path + "device/updatecheck/" + machineKeyForService + "/";
        private String _requestProcessUri => _baseUrl + _path + "device/requestProcess/" + machineKeyForService + "/";

        /// <summary>
        /// The folder is created on each access, so File.Exists, ReadAllText and WriteAllText never
        /// hit a missing directory.
        /// </summary>
        private String _TokenFilePath
        {
            get
            {
                if (!Directory.Exists(_appDataFolder))
                {
                    Directory.CreateDirectory(_appDataFolder);
                }

                return Path.Combine(_appDataFolder, _tokenFilename);
            }
        }

        /// <summary>
        /// An explicit MachineKey wins; otherwise the hardware hash from HWID is used, and HWID
        /// caches it after the first computation.
        /// </summary>
        private String machineKeyForService
        {
            get
            {
                if (!String.IsNullOrEmpty(MachineKey))
                {
                    return MachineKey;
                }

                return HWID.Value();
            }
        }

        /// <summary>
        /// Url of BrasaVik management console for building URLs to users devices on console
        /// </summary>
        public string ManagementConsoleUrl => _baseUrl + "/manage/" + _accessToken;

        /// <summary>
        /// BrasaVik API constructor
        /// </summary>
        public BrasaVikApi() : this("https://api.brasavik.com")
        {
        }

        /// <summary>
        /// consturctor
        /// </summary>
        /// <param name="baseUrl">Base url for BrasaVik</param>
        public BrasaVikApi(String baseUrl)
        {
            _baseUrl = baseUrl;
            InstantConnection = new SignalRService(baseUrl);
            // Runs last so a token persisted by an earlier session is loaded and IsUserLoggedIn
            // can already be true after construction.
            Init();
        }

        /// <summary>
        /// Status of user login
        /// </summary>
        public Boolean IsUserLoggedIn => !String.IsNullOrEmpty(_accessToken);

        /// <summary>
        /// Return or set machineKey
        /// </summary>
        public String MachineKey
        {
            get => _machineKey;
            set => _machineKey = value;
        }

        /// <summary>
        /// Performs a login to the service
        /// </summary>
        /// <param name="username">login</param>
        /// <param name="password">password</param>
        /// <returns>Login result</returns>
        public Boolean Login(String username, String password)
        {
            // Clearing first means a failed or throwing login leaves the instance logged out
            // instead of keeping the old token, and the credentials post goes without an
            // Authorization header.
            Logout();
            TokenData token = Post<TokenData>(_loginUri, new
            {
                username,
                password
            });
            // Null comes from a 204, a non-JSON reply or an empty body; error statuses do not get
            // here because Conversion throws BrasaVikApiException for them.
            if (token == null)
            {
                return false;
            }

            // Stores the token both in memory and in the token file.
            WriteAccessToken(token.Token);
            return true;
        }

        /// <summary>
        /// Login to service with free account
        /// </summary>
        /// <param name="username"></param>
        /// <returns></returns>
        public Boolean LoginAsFree(string username)
        {
            Logout();
            var token = Post<TokenData>(_freeLoginUri, new
            {
                username
            });
            if (token == null)
            {
                return false;
            }

            WriteAccessToken(token.Token);
            return true;
        }

        /// <summary>
        /// Logout from service
        /// </summary>
        public void Logout()
        {
            if (File.Exists(_TokenFilePath))
            {
                File.Delete(_TokenFilePath);
            }

            _accessToken = null;
            // Also called when no connection was opened, for example from the Logout at the start
            // of Login.
            InstantConnection.Disconnect();
        }

        /// <summary>
        /// Get account information
        /// </summary>
        /// <returns>Return the account</returns>
        public AccountData GetAccountData()
        {
            if (IsUserLoggedIn)
            {
                return Get<AccountData>(_accountinfoUri);
            }

            // Thrown without contacting the server whenever no token is held.
            throw new BrasaVikApiException("Not found");
        }

        /// <summary>
        /// Register device on service
        /// </summary>
        /// <returns>Return device info like snapshot id</returns>
        public DeviceInfo RegisterDevice(string vsVersion)
        {
            var deviceInfo = Post<DeviceInfo>(_registerDeviceUri, new
            {
                machineId = machineKeyForService,
                machineName = Environment.MachineName,
                vsVersion = vsVersion
            });
            // Registration that returns no body leaves SignalR disconnected.
            if (deviceInfo == null)
            {
                return null;
            }

            // SignalR uses the MachineID the server returned, which need not equal
            // machineKeyForService, together with the current token.
            InstantConnection.Connect(deviceInfo.MachineID, _accessToken);
            return deviceInfo;
        }

        /// <summary>
        /// Upload snapshot to VS service
        /// </summary>
        /// <param name="processItems">Processes list</param>
        /// <returns>SnapshotResponse instance</returns>
        public SnapshotResponse UploadSnapshot(List<ProcessItem> processItems)
        {
            return Post<SnapshotResponse>(_snapshotUri, processItems);
        }

        public SnapshotResponse AddToExistedSnapshot(List<ProcessItem> processItems)
        {
            // Same URI as UploadSnapshot, but sent with PUT instead of POST.
            return Put<SnapshotResponse>(_snapshotUri, processItems);
        }

        /// <summary>
        /// Download Allowed proceses
        /// </summary>
        /// <returns>Allowed processes list</returns>
        public List<ProcessItem> DownloadSnapshot()
        {
            // A GET on the same snapshot URI that UploadSnapshot posts to.
            return Get<List<ProcessItem>>(_snapshotUri);
        }

        /// <summary>
        /// Return list of allowed processes
        /// </summary>
        /// <returns>List of processes allowed to run on devices</returns>
        public List<ProcessItem> GetAllowedProcesses()
        {
            return Get<List<ProcessItem>>(_allowedProcessesUri);
        }

        /// <summary>
        /// Get settings for thix machine
        /// </summary>
        /// <returns>Device settings</returns>
        public DeviceSettings GetSettings()
        {
            return Get<DeviceSettings>(_settingsUri);
        }

        public void SetDeviceSettings(DeviceSettings settings)
        {
            // The parsed reply is discarded, but error statuses still throw from Conversion.
            Post<DeviceSettings>(_settingsUri, settings);
        }

        /// <summary>
        /// Send log event
        /// </summary>
        /// <param name="data">log event</param>
        /// <returns>Return result</returns>
        public bool LogEvent(LogData data)
        {
            // Every exception, whether a server error, a timeout or a serialization failure,
            // becomes false, so logging never throws to the caller.
            try
            {
                Put<LogData>(_logUri, data);
                return true;
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Chek for updates
        /// </summary>
        /// <returns>Return update info</returns>
        public UpdateInfo CheckForUpdates()
        {
            return Get<UpdateInfo>(_updateUri);
        }

        /// <summary>
        /// Request process from MC
        /// </summary>
        /// <returns>Process request result</returns>
        public ProcessRequest RequestProcess(ProcessItem process)
        {
            return Post<ProcessRequest>(_requestProcessUri, process);
        }

        #region Internal

        private void DeleteToken()
        {
            if (File.Exists(_TokenFilePath))
            {
                File.Delete(_TokenFilePath);
            }

            // Unlike Logout, this leaves the SignalR connection open.
            _accessToken = null;
        }

        private void WriteAccessToken(String accesToken)
        {
            _accessToken = accesToken;
            // Overwrites any earlier token file.
            File.WriteAllText(_TokenFilePath, accesToken, Encoding.UTF8);
        }

        private void Init()
        {
            if (!File.Exists(_TokenFilePath))
            {
                return;
            }

            // The whole file content becomes the token exactly as stored, with no trimming.
            _accessToken = File.ReadAllText(_TokenFilePath, Encoding.UTF8);
        }

        private T Get<T>(String uri)
        {
            T result;
            // Passing true makes every WebException propagate, so only successful responses reach
            // the lines below, and error bodies are never parsed here, unlike in Post and Put.
            using (HttpWebResponse response = CreateRequest(uri, "GET").GetResponse(true))
            {
                ProcessWebException(response);
                // 204 must be handled before Conversion, which would otherwise treat any status
                // other than 200 as an error.
                if (response.StatusCode == HttpStatusCode.NoContent)
                {
                    result = default(T);
                }
                else
                {
                    result = Conversion<T>(response);
                }
            }

            return result;
        }

        private T Post<T>(String uri, Object data)
        {
            T result;
            // Passing false returns HTTP error responses instead of throwing, so Conversion can
            // read the server's ErrorResponse body.
            using (HttpWebResponse response = CreateRequest(uri, "POST", data).GetResponse(false))
            {
                // A 401 clears the token in memory and on disk before Conversion throws for the
                // same response.
                ProcessWebException(response);
                if (response.StatusCode == HttpStatusCode.NoContent)
                {
                    result = default(T);
                }
                else
                {
                    result = Conversion<T>(response);
                }
            }

            return result;
        }

        private T Put<T>(String uri, Object data)
        {
            T result;
            using (HttpWebResponse response = CreateRequest(uri, "PUT", data).GetResponse(false))
            {
                ProcessWebException(response);
                if (response.StatusCode == HttpStatusCode.NoContent)
                {
                    result = default(T);
                }
                else
                {
                    result = Conversion<T>(response);
                }
            }

            return result;
        }

        private T Conversion<T>(HttpWebResponse response)
        {
            // Only 200 counts as success; for example, 201 Created with a non-JSON body falls
            // through to the message "Not found Created".
            if (response.StatusCode != HttpStatusCode.OK)
            {
                var error = ConvertResponse<ErrorResponse>(response);
                if (error != null)
                {
                    // ExceptionMessage is preferred over Message when the error body has both.
                    throw new BrasaVikApiException(error.ExceptionMessage ?? error.Message);
                }

                throw new BrasaVikApiException("Not found " + response.StatusCode);
            }

            return ConvertResponse<T>(response);
        }

        private T ConvertResponse<T>(HttpWebResponse response)
        {
            // A reply whose content type lacks "json", such as an HTML error page, gives default,
            // so Conversion falls back to its generic message.
            if (!response.ContentType.Contains("json"))
            {
                return default(T);
            }

            // Only an explicit zero length short-circuits; an unknown length (-1) is still read
            // from the stream.
            if (response.ContentLength == 0)
            {
                return default(T);
            }

            T result;
            using (Stream stream = response.GetResponseStream())
            {
                byte[] buffer = ReadFully(stream);
                // The body is always decoded as UTF-8, whatever charset the response declares.
                result = JsonConvert.DeserializeObject<T>(Encoding.UTF8.GetString(buffer));
            }

            return result;
        }

        private HttpWebRequest CreateRequest(String requesUri, String method, Object data = null)
        {
            HttpWebRequest httpWebRequest = (HttpWebRequest) WebRequest.Create(requesUri);
            httpWebRequest.Method = method;
            // 3000 ms covers GetResponse and GetRequestStream; a timeout has no response attached,
            // so the WebException is rethrown even when Post or Put asked for responses.
            httpWebRequest.Timeout = 3000;
            if (!String.IsNullOrEmpty(_accessToken))
            {
                httpWebRequest.Headers.Add("Authorization", "Bearer " + this._accessToken);
            }

            httpWebRequest.UserAgent = UserAgent + " BrasaVik 7";

            // The body is written and its stream closed before GetResponse is called; anonymous
            // objects serialize with their property names, for example username and password.
            if (data != null)
            {
                httpWebRequest.ContentType = "application/json";
                String json = JsonConvert.SerializeObject(data);
                using (Stream requestStream = httpWebRequest.GetRequestStream())
                {
                    Byte[] bytes = Encoding.UTF8.GetBytes(json);
                    requestStream.Write(bytes, 0, bytes.Length);
                }
            }

            return httpWebRequest;
        }

        private Byte[] ReadFully(Stream input)
        {
            // Copies 1024-byte chunks until Read returns 0; a 2500-byte body arrives as 1024, 1024
            // and 452 bytes.
            Byte[] buffer = new byte[1024];
            List<Byte> bytes = new List<Byte>();
            Int32 count;
            while ((count = input.Read(buffer, 0, buffer.Length)) > 0)
            {
                for (Int32 i = 0; i < count; i++)
                    bytes.Add(buffer[i]);
            }

            return bytes.ToArray();
        }

        private void ProcessWebException(HttpWebResponse resp)
        {
            if (resp == null)
            {
                return;
            }

            // Other error statuses are left to Conversion; a 401 drops the stored token and keeps
            // SignalR connected.
            if (resp.StatusCode == HttpStatusCode.Unauthorized)
            {
                DeleteToken();
            }
        }

        #endregion
    }
}
