using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Diagnostics;
using System.Security.Permissions;

namespace DriverTransport
{
    /// <summary>
    /// A generic singleton pattern for communication with the ShieldX service.
    /// Use DriverCommunication.GetInstance to start communication with the ShieldX service.
    /// </summary>
    [EnvironmentPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
    public partial class DriverCommunication : IDisposable
    {
        //-------------------------------------------------------
        //Singleton pattern implementation
        //-------------------------------------------------------

        private const int ERROR_INVALID_HANDLE = 6;
        private const int ERROR_IO_PENDING = 997;

        private IntPtr m_port;
        private IntPtr m_completion;
        private bool m_isDisposed;
        private readonly Dictionary<IntPtr, GCHandle> m_requests = new Dictionary<IntPtr, GCHandle>();

        private DriverCommunication(int threadCount)
        {
            //#1 Open port
            int hr = NativeMethods.FilterConnectCommunicationPort("\\PHANTOM.1", 0, IntPtr.Zero, 0, IntPtr.Zero, out m_port);

            if (hr != 0)
            {
                throw new DriverCommunicationException(HelperMethods.ToHResult(hr), "Could not connect to ShieldX driver");
            }

            // #2 Create IO Completion
            m_completion = NativeMethods.CreateIoCompletionPort(m_port, IntPtr.Zero, UIntPtr.Zero, (uint)threadCount);

            if (m_completion == IntPtr.Zero)
            {
                throw new DriverCommunicationException(HelperMethods.ToHResult(Marshal.GetLastWin32Error()), "Could not create completion thread");
            }

            m_isDisposed = false;
        }

        ~DriverCommunication()
        {
            Dispose(false);
        }

        public int SendProtectionRequest(Process BrasaVik, Process BrasaVikService)
        {
            checkDisposed();

            IntPtr inBuffer = SafeAllocator.AllocHGlobal(16);
            IntPtr outBuffer = SafeAllocator.AllocHGlobal(4);
            byte[] unicodProc = Encoding.Unicode.GetBytes("SyncTop");
            byte[] pidProcBytes = BitConverter.GetBytes(BrasaVik.Id);
            byte[] pidParentBytes = BitConverter.GetBytes(BrasaVikService.Id);

            byte[] buffer = new byte[16];
            Array.Copy(unicodProc, 0, buffer, 0, 8);
            Array.Copy(pidProcBytes, 0, buffer, 8, 4);
            Array.Copy(pidParentBytes, 0, buffer, 12, 4);

            Marshal.Copy(buffer, 0, inBuffer, 16);

            int hr = NativeMethods.FilterSendMessage(m_port, inBuffer, 16, IntPtr.Zero, 0, outBuffer);
            SafeAllocator.FreeHGlobal(outBuffer);
            SafeAllocator.FreeHGlobal(inBuffer);

            return hr;
        }

        public void Dispose()
        {
            Dispose(true);
        }

        [EnvironmentPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
        private void Dispose(bool disposing)
        {
            GCHandle pHandle = new GCHandle();

            if (m_isDisposed)
                return;

            m_isDisposed = true;

            if (disposing)
                GC.SuppressFinalize(this);

            lock (s_requestsLock)
            {
                foreach (var p in m_requests)
                {
                    SafeAllocator.FreeHGlobal(p.Key);
                    pHandle = p.Value;
                    pHandle.Free();
                }
                m_requests.Clear();
            }

            GC.Collect();
            SafeAllocator.FreeAll();
            
            s_instance = null;
        }

        public void CancelIo()
        {
            //If there are thread waiting on GetQueued call -> CancelIoEx causes them to fail with ERROR_INVALID_HANDLE
            if (m_completion != IntPtr.Zero)
            {
                NativeMethods.CancelIoEx(m_completion, IntPtr.Zero);
            }

            //If there are Filter Get Message calls pending -> CloseHandle causes them to fail
            if (m_port != IntPtr.Zero)
            {
                NativeMethods.CloseHandle(m_port);
                m_port = IntPtr.Zero;
            }

            if (m_completion != IntPtr.Zero)
            {
                NativeMethods.CloseHandle(m_completion);
                m_completion = IntPtr.Zero;
            }
        }

        //-------------------------------------------------------
        //Communication related
        //-------------------------------------------------------

        /// <summary>
        /// Handle to Driver communication port.
        /// A special IO Completion is created with this handle so every Process/IP notification is queued in this IO Completion Port.
        /// </summary>
        public IntPtr Completion
        {
            get { return m_completion; }
        }

        public IntPtr Port
        {
            get { return m_port; }
        }

        private static readonly object s_lock = new object();
        private static DriverCommunication s_instance = null;
        private static readonly object s_requestsLock = new object();

        /// <summary>
        /// Returns a singleton instance of DriverCommunication class that pairs with ShieldX driver.
        /// This function is thread-safe.
        /// </summary>
        /// <param name="threadNum">Thread number</param>
        /// <returns>DriverCommunication object</returns>
        public static DriverCommunication GetInstance(int threadNum)
        {
            if (s_instance == null)
            {
                lock (s_lock)
                {
                    if (s_instance == null) // Double check the above condition.
                    {
                        s_instance = new DriverCommunication(threadNum);
                    }
                }
            }

            return s_instance;
        }

        /// <summary>
        /// Reads response from driver.
        /// This function assumes that driver response is received in component's port as a reply to its individual filter get message.
        /// It uses NativeOverlapped for asynchronous operation.
        /// </summary>
        /// <returns></returns>
        [EnvironmentPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
        public DriverResponse WaitForResponse()
        {
            checkDisposed();

            IntPtr pOverlapped = IntPtr.Zero;
            GCHandle handle = new GCHandle();

            bool found = false;

            while (true)
            {
                uint dwNumberOfBytes;
                UIntPtr dwCompletionKey;

                //Wait for any response from the driver.
                bool succeeded = NativeMethods.GetQueuedCompletionStatus(m_completion
                                                     , out dwNumberOfBytes
                                                     , out dwCompletionKey
                                                     , out pOverlapped
                                                     , Timeout.Infinite);

                lock (s_requestsLock)
                {
                    // Find the element in the list, pull it out, remove it from the list.
                    // Application will know it has been freed when a null object comes up.
                    if (m_requests.ContainsKey(pOverlapped))
                    {
                        handle = m_requests[pOverlapped];
                        m_requests.Remove(pOverlapped);
                        found = true;
                    }
                }

                if (succeeded && found)
                {
                    return new DriverResponse(pOverlapped, handle, Port);
                }
                else if (found)
                {
                    handle.Free();
                    SafeAllocator.FreeHGlobal(pOverlapped);
                }

                int nError = Marshal.GetLastWin32Error();

                //Various errors may indicate of things like loaded must not be running or method being canceled by user, shutting down etc.
                if (nError == ERROR_INVALID_HANDLE
                    || !found)
                {
                    return null; //No more response is pending
                }
                else
                {
                    throw new DriverCommunicationException(HelperMethods.ToHResult(nError), "Unexpected error occurred while waiting for legacy driver reply");
                }
            }
        }


        /// <summary>
        /// Sends filter get message request to receive process notification.
        /// A special IO Completion attached to this component's port was set previously.
        /// With this message sent, driver will queue response data (actually pointer to filter message structure) to this component's IO Completion,
        /// so it can be read there once arrived.
        /// </summary>
        [EnvironmentPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
        public void SendRequestMessage()
        {
            checkDisposed();

            var buffer = GCHandle.Alloc(new DriverMessage(), GCHandleType.Pinned);

            var pOverlapped = SafeAllocator.AllocHGlobal(Marshal.SizeOf(typeof(NativeOverlapped)));

            NativeOverlapped ov = new NativeOverlapped();

            Marshal.StructureToPtr(ov, pOverlapped, false);

            int hresult = NativeMethods.FilterGetMessage(m_port,
                                                            buffer.AddrOfPinnedObject(),
                                                            Marshal.SizeOf(typeof(DriverMessage)), // at least sizeof(FILTER_MESSAGE_HEADER) + sizeof(MESSAGE_STRUCTURE)
                                                            pOverlapped
                                                        );

            if (hresult != HelperMethods.ToHResult(ERROR_IO_PENDING))
            {
                buffer.Free();
                SafeAllocator.FreeHGlobal(pOverlapped);
                throw new DriverCommunicationException(hresult, "Filter Get Message");
            }

            lock (s_requestsLock)
            {
                // Add to list so that memory can be freed from main thread if necessary.
                m_requests.Add(pOverlapped, buffer);
            }
        }

        private void checkDisposed()
        {
            if (m_isDisposed)
                throw new DriverCommunicationException(Marshal.GetHRForException(new ObjectDisposedException("DriverCommunication")), "Operation atempted on a disposed object");

            if (m_port == IntPtr.Zero
                || m_completion == IntPtr.Zero)
                throw new DriverCommunicationException(Marshal.GetHRForException(new ObjectDisposedException("DriverCommunication")), "Operation atempted on a disposed object");

        }
    }
}
