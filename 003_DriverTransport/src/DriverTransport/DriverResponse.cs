using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace DriverTransport
{
    /// <summary>
    /// Handle response from driver
    /// </summary>
    public partial class DriverResponse
    {
        private readonly nint overlappedPtr;
        private readonly nint port;
        private readonly GCHandle handle;

        private DriverMessage recMessage = null;

        public ulong Id
        {
            get
            {
                if(recMessage == null)
                {
                    return 0;
                }
                return recMessage.Header.MessageId;
            }
        }

        internal DriverResponse(nint ovlp, GCHandle handle, nint port)
        {
            overlappedPtr = ovlp;
            this.port = port;
            this.handle = handle;
        }

        [EnvironmentPermission(SecurityAction.Demand, Unrestricted = true)]
        public void ReadResponse(out int processId, out string processName, out string processImagePath, out string processCmdLine, out int parentProcessId, out string parentProcessName, out string parentProcessPath, out long fileSize)
        {
            nint handleOfMessage = handle.AddrOfPinnedObject();

            // Interpret the message
            recMessage = (DriverMessage)Marshal.PtrToStructure(handleOfMessage, typeof(DriverMessage));
            ProcessNotification message = recMessage.Data;

            processId = (int)message.ProcessId;
            parentProcessId = (int)message.ParentProcessId;
            // dos path
            processImagePath = message.GetImagePath().StartsWith(@"\??\") ? 
                message.GetImagePath().Substring(@"\??\".Length) : 
                message.GetImagePath();
            
            processCmdLine = message.GetCommandLine().StartsWith(@"\??\") ? 
                message.GetCommandLine().Substring(@"\??\".Length) : 
                message.GetCommandLine();
            processName = null;
            HelperMethods.GetProcessName((uint)processId, ref processName);
            parentProcessName = null;
            HelperMethods.GetProcessName((uint)parentProcessId, ref parentProcessName);
            parentProcessPath = null;
            HelperMethods.GetProcessPath((uint)parentProcessId, ref parentProcessPath);

            fileSize = HelperMethods.GetFileSize(processImagePath);

            handle.Free();

            // free the result overlapped buffer
            SafeAllocator.FreeHGlobal(overlappedPtr);
        }

        [EnvironmentPermission(SecurityAction.Demand, Unrestricted = true)]
        public void ReplyToDriver(bool safeToOpen)
        {
            if (recMessage == null)
            {
                throw new DriverCommunicationException(-1, "No destination to reply to");
            }
            ReplyMessage reply = new ReplyMessage();

            reply.Header.Status = 0;
            reply.Header.MessageId = recMessage.Header.MessageId;
            reply.Body.SafeToOpen = safeToOpen;
            
            int r = NativeMethods.FilterReplyMessage(port, ref reply, Marshal.SizeOf(typeof(ReplyMessage)));

            if (r != 0)
                throw new DriverCommunicationException(r, "Failed to reply to message");
        }
    }
}
