using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Text;
using System.Threading;

namespace DriverTransport
{
    /// <summary>
    /// Register and handle driver communication
    /// </summary>
    [EnvironmentPermission(SecurityAction.Demand, Unrestricted = true)]
    public partial class DriverCommunication : IDisposable
    {
        private static DriverCommunication instance = null;

        private nint port;

        private nint completion;

        private bool isDisposed;

        private readonly Dictionary<nint, GCHandle> messages = new Dictionary<nint, GCHandle>();

        private static readonly object LockInstance = new object();
        private static readonly object LockObject = new object();

        private DriverCommunication(int threadCount)
        {
            int Result = NativeMethods.FilterConnectCommunicationPort("\\FWPDriverPort", 0, IntPtr.Zero, 0, IntPtr.Zero, out port);

            if(Result != 0)
                throw new DriverCommunicationException(HelperMethods.ToHResult(Result), "Failed to connect to the driver");

            completion = NativeMethods.CreateIoCompletionPort(port, IntPtr.Zero, UIntPtr.Zero, (uint)threadCount);

            if (completion == IntPtr.Zero)
                throw new DriverCommunicationException(HelperMethods.ToHResult(Marshal.GetLastWin32Error()), "Failed to create completion port");

            isDisposed = false;
        }

        ~DriverCommunication()
        {
            Dispose(false);
        }

        /// <summary>
        /// Sends the ids of the protected processes to the driver.
        /// </summary>
        public int SendProtectionRequest(Process BrasaVik, Process BrasaVikService)
        {
            CheckDisposed();

            nint send_buffer_ptr = SafeAllocator.AllocHGlobal(16);
            nint reply_length_ptr = SafeAllocator.AllocHGlobal(4);

            byte[] id_bytes = Encoding.Unicode.GetBytes("Start");
            byte[] vs_pid = BitConverter.GetBytes(BrasaVik.Id);
            byte[] vss_pid = BitConverter.GetBytes(BrasaVikService.Id);

            byte[] combined_bytes = new byte[16];
            Array.Copy(id_bytes, 0, combined_bytes, 0, 8);
            Array.Copy(vs_pid, 0, combined_bytes, 8, 4);
            Array.Copy(vss_pid, 0, combined_bytes, 12, 4);

            Marshal.Copy(combined_bytes, 0, send_buffer_ptr, 16);

            int r = NativeMethods.FilterSendMessage(port, send_buffer_ptr, 16, IntPtr.Zero, 0, reply_length_ptr);

            SafeAllocator.FreeHGlobal(reply_length_ptr);
            SafeAllocator.FreeHGlobal(send_buffer_ptr);

            return r;
        }

        public void Dispose()
        {
            Dispose(true);
        }

        [EnvironmentPermission(SecurityAction.Demand, Unrestricted = true)]
        private void Dispose(bool disposing)
        {
            if (isDisposed)
                return;

            isDisposed = true;

            if (disposing)
                GC.SuppressFinalize(this);

            lock (LockObject)
            {
                foreach (KeyValuePair<nint, GCHandle> pair in messages)
                {
                    SafeAllocator.FreeHGlobal(pair.Key);
                    GCHandle handle = pair.Value;
                    handle.Free();
                }

                messages.Clear();
            }

            GC.Collect();

            SafeAllocator.FreeAll();

            instance = null;
        }

        public void CancelIo()
        {
            if (completion != IntPtr.Zero)
                NativeMethods.CancelIoEx(completion, IntPtr.Zero);

            if (port != IntPtr.Zero)
            {
                NativeMethods.CloseHandle(port);
                port = IntPtr.Zero;
            }

            if (completion != IntPtr.Zero)
            {
                NativeMethods.CloseHandle(completion);
                completion = IntPtr.Zero;
            }
        }

        public nint Completion
        {
            get { return completion; }
        }

        public nint Port
        {
            get { return port; }
        }

        public static DriverCommunication GetInstance(int threadNum)
        {
            if (instance == null)
            {
                lock (LockInstance)
                {
                    if (instance == null)
                        instance = new DriverCommunication(threadNum);
                }
            }

            return instance;
        }

        [EnvironmentPermission(SecurityAction.Demand, Unrestricted = true)]
        public DriverResponse WaitForResponse()
        {
            CheckDisposed();

            nint overlappedPtr = IntPtr.Zero;
            GCHandle handle = new GCHandle();
            bool found = false;
            
            bool result = NativeMethods.GetQueuedCompletionStatus(completion, out uint _, out nuint _, out overlappedPtr, Timeout.Infinite);

            lock (LockObject)
            {
                if (messages.ContainsKey(overlappedPtr))
                {
                    handle = messages[overlappedPtr];
                    messages.Remove(overlappedPtr);
                    found = true;
                }
            }

            if (result == true && found == true)
                return new DriverResponse(overlappedPtr, handle, port);

            // frees the allocated result message buffer if no object was generated from it
            if (found == true)
            {
                handle.Free();
                SafeAllocator.FreeHGlobal(overlappedPtr);
            }

            int error = Marshal.GetLastWin32Error();

            // ERROR_INVALID_HANDLE occurs only initially to signal the completion thread to finish
            // after which it occurs any time that the driver thread creates pending messages
            const int ERROR_INVALID_HANDLE = 6;

            // checks if the driver thread signaled the completion thread or if it generated a legit error
            if (error == ERROR_INVALID_HANDLE || found == false)
                return null;

            throw new DriverCommunicationException(HelperMethods.ToHResult(error), "Failed to get message");
        }

        [EnvironmentPermission(SecurityAction.Demand, Unrestricted = true)]
        public void SendRequestMessage()
        {
            CheckDisposed();

            GCHandle handle = GCHandle.Alloc(new DriverMessage(), GCHandleType.Pinned);

            IntPtr overlapped = SafeAllocator.AllocHGlobal(Marshal.SizeOf(typeof(NativeOverlapped)));

            NativeOverlapped ovlp = new NativeOverlapped();
            Marshal.StructureToPtr(ovlp, overlapped, false);

            int r = NativeMethods.FilterGetMessage(
                port,
                handle.AddrOfPinnedObject(),
                Marshal.SizeOf(typeof(DriverMessage)),
                overlapped);

            // 997 == ERROR_IO_PENDING
            if (r != HelperMethods.ToHResult(997))
            {
                handle.Free();
                SafeAllocator.FreeHGlobal(overlapped);
                throw new DriverCommunicationException(r, "Failed to get message");
            }

            lock (LockObject)
            {
                messages.Add(overlapped, handle);
            }
        }

        private void CheckDisposed()
        {
            if(isDisposed)
                throw new DriverCommunicationException(Marshal.GetHRForException(
                    new ObjectDisposedException(nameof(DriverCommunication))),
                    "The object has been disposed");

            if (port == IntPtr.Zero)
                throw new DriverCommunicationException(Marshal.GetHRForException(
                    new ObjectDisposedException(nameof(DriverCommunication))),
                    "The driver has not been opened");
            
            if (completion == IntPtr.Zero)
                throw new DriverCommunicationException(Marshal.GetHRForException(
                    new ObjectDisposedException(nameof(DriverCommunication))),
                    "The driver has not been opened");
        }
    }
}
