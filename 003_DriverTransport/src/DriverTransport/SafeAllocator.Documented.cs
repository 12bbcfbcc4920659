using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace DriverTransport
{
    /// <summary>
    /// Keeping track down memory allocations sometimes can get hard if one keeps running into errors.
    /// This class helps to eliminate such a risk, since memory can be properly freed at application life time.
    /// </summary>
    [EnvironmentPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
    public static partial class SafeAllocator
    {
        static object sync = new object();
        static List<IntPtr> ptrs = new List<IntPtr>();

        public static IntPtr AllocHGlobal(int size)
        {
            IntPtr ptr;
            lock (sync)
            {
                #pragma warning disable 618

                ptr = Marshal.AllocHGlobal(size);

                #pragma warning restore 618

                ptrs.Add(ptr);
            }

            return ptr;
        }
        [EnvironmentPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
        public static void FreeHGlobal(IntPtr ptr)
        {
            lock (sync)
            {
                if (!ptrs.Contains(ptr))
                    return;

                Marshal.FreeHGlobal(ptr);

                ptrs.Remove(ptr);
            }
        }

        /// <summary>
        /// Figure out that it is important to free all memory that is still allocated correctly.
        /// </summary>
        public static void FreeAll()
        {
            lock (sync)
            {
                foreach (var ptr in ptrs)
                {
                    Marshal.FreeHGlobal(ptr);
                }

                ptrs.Clear();
            }
        }
    }
}
