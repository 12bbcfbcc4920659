using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace DriverTransport
{
    [EnvironmentPermission(SecurityAction.Demand, Unrestricted = true)]
    public static partial class SafeAllocator
    {
        static object syncLock = new object();

        static List<nint> allocatedPointers = new List<nint>();

        public static IntPtr AllocHGlobal(int size)
        {
            IntPtr p;

            lock (syncLock)
            {
                p = Marshal.AllocHGlobal(size);
                allocatedPointers.Add(p);
            }

            return p;
        }

        [EnvironmentPermission(SecurityAction.Demand, Unrestricted = true)]
        public static void FreeHGlobal(IntPtr ptr)
        {
            lock (syncLock)
            {
                if (!allocatedPointers.Contains(ptr))
                    return;

                Marshal.FreeHGlobal(ptr);

                allocatedPointers.Remove(ptr);
            }
        }

        public static void FreeAll()
        {
            lock (syncLock)
            {
                foreach (IntPtr p in allocatedPointers)
                    Marshal.FreeHGlobal(p);

                allocatedPointers.Clear();
            }
        }
    }
}
