using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace DriverTransport
{
    public partial class DriverResponse
    {
        //-------------------------------------------------------
        //Outgoing data interface

        readonly IntPtr m_pOverlapped;
        readonly IntPtr m_port;
        readonly GCHandle m_bufferHandle;
        
        //-------------------------------------------------------
        //Incoming data interface

        DriverMessage m_filterMsg;

        public ulong Id
        {
            get { return (m_filterMsg == null ? 0 : m_filterMsg.Header.MessageId); }
        }

        //-------------------------------------------------------
        //Functionality

        internal DriverResponse(IntPtr ovlp, GCHandle handle, IntPtr port)
        {
            this.m_pOverlapped = ovlp;
            this.m_port = port;
            this.m_bufferHandle = handle;
        }

        [EnvironmentPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
        public void ReadResponse(out int processId, out string processName, out string processImagePath, out string processCmdLine, out int parentProcessId, out string parentProcessName, out string parentProcessPath, out long fileSize)
        {
            GCHandle handle = m_bufferHandle;
            var p = handle.AddrOfPinnedObject();
            m_filterMsg = (DriverMessage)Marshal.PtrToStructure(p, typeof(DriverMessage));

            ProcessNotification data = m_filterMsg.Notification;

            processId = (int)data.ProcessId;
            parentProcessId = (int)data.ParentProcessId;

            processImagePath = data.GetImagePath().StartsWith(StringDecryptor.Decode("", 3)) ? data.GetImagePath().Substring(StringDecryptor.Decode("", 4).Length) : data.GetImagePath();
            processCmdLine = data.GetCommandLine().StartsWith(@"\??") ? data.GetCommandLine().Substring(StringDecryptor.Decode("", 0).Length) : data.GetCommandLine();

            processName = null;	//Can be null
            HelperMethods.TryGetProcessName((uint)processId, ref processName);	//Get process name from pid

            parentProcessName = null;	//Can be null too
            HelperMethods.TryGetProcessName((uint)parentProcessId, ref parentProcessName);	//Get process name from pid

            parentProcessPath = null;
            HelperMethods.GetProcessPath((uint)parentProcessId, ref parentProcessPath);	//Get process path from pid

            fileSize = HelperMethods.GetFileSize(processImagePath);

            // Free buffer for input, we don't need it anymore.
            handle.Free();
            // Free allocated memory for the overlapped structure.
            SafeAllocator.FreeHGlobal(m_pOverlapped);
        }

        [EnvironmentPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
        public void ReplyToDriver(bool safeToOpen)
        {
            if (m_filterMsg == null)
                throw new DriverCommunicationException(-1, "Invalid Argument Acquired by driver.");
            ReplyMessage replyMessage;
            replyMessage.Header.Status = 0;

            replyMessage.Header.MessageId = m_filterMsg.Header.MessageId;
            replyMessage.Body.SafeToOpen = safeToOpen;

            int hr = NativeMethods.FilterReplyMessage(m_port, ref replyMessage, Marshal.SizeOf(typeof(ReplyMessage)));

            if (hr != 0)
            {
                throw new DriverCommunicationException(hr, "Invalid Arg.");
            }
        }
    }
}
