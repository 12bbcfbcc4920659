using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace DriverTransport
{
    public static partial class HelperMethods
    {
        private const int FACILITY_WIN32 = 7;

        internal static bool TryGetProcessName(uint uProcessId, ref string szBuffer)
        {
            IntPtr hSnapshot = IntPtr.Zero;
            bool bFound = false;	//If found -> true, otherwise false
            ProcessEntry processEntry = new ProcessEntry();

            processEntry.Size = (uint)Marshal.SizeOf(typeof(ProcessEntry));

            hSnapshot = NativeMethods.CreateToolhelp32Snapshot(SnapshotFlags.SnapshotProcessFlags, 0);

            if (hSnapshot != IntPtr.Zero)
            {
                if (!NativeMethods.Process32First(hSnapshot, ref processEntry))
                {
                    int nError = Marshal.GetLastWin32Error();
                    NativeMethods.CloseHandle(hSnapshot);
                    return bFound;
                }

                do
                {
                    if (processEntry.ProcessId == uProcessId)
                    {
                        szBuffer = processEntry.ExeFile;
                        bFound = true;
                        break;
                    }
                    continue;
                }
                while (NativeMethods.Process32Next(hSnapshot, ref processEntry));
                NativeMethods.CloseHandle(hSnapshot);
            }

            return bFound;
        }

        [EnvironmentPermissionAttribute(SecurityAction.Demand, Unrestricted = true)]
        public static bool GetProcessPath(uint uProcessId, ref string szBuffer)
        {
            bool bFound = false;	//If found -> true, otherwise false
            const uint PROCESS_VM_READ = 0x0010;
            const uint PROCESS_QUERY_INFORMATION = 0x0400;
            const int MAX_PATH = 260;
            IntPtr openedProc = NativeMethods.OpenProcess(PROCESS_VM_READ | PROCESS_QUERY_INFORMATION, false, uProcessId);

            if (openedProc == IntPtr.Zero)
            {
                return bFound;
            }
            if (Environment.OSVersion.Version >= new Version(6, 1)) //Windows 7 or Windows Server 2008 R2
            {
                StringBuilder fileName = new StringBuilder(MAX_PATH);
                if (NativeMethods.GetModuleFileNameEx(openedProc, IntPtr.Zero, fileName, MAX_PATH) == 0)
                {
                    NativeMethods.CloseHandle(openedProc);
                    return bFound;
                }

                bFound = true;
                szBuffer = fileName.ToString();
                NativeMethods.CloseHandle(openedProc);
                return bFound;
            }

            IntPtr hLib = NativeMethods.GetModuleHandle("KERNEL32.DLL");

            if (hLib == IntPtr.Zero)
            {
                hLib = NativeMethods.LoadLibrary(StringDecryptor.Decode("", 7));
            }

            IntPtr fun = NativeMethods.GetProcAddress(hLib, "GetModuleFileNameEx");

            if (fun == IntPtr.Zero)
            {
                NativeMethods.CloseHandle(openedProc);
                return bFound;	//Function is not supported
            }

#pragma warning disable 618
            ModuleFileNameProc FunGetModuleFileNameEx = (ModuleFileNameProc)(Marshal.GetDelegateForFunctionPointer(fun, typeof(ModuleFileNameProc)));
#pragma warning restore 618
            StringBuilder pBuffer = new StringBuilder(MAX_PATH);
            if (FunGetModuleFileNameEx(openedProc, IntPtr.Zero, pBuffer, MAX_PATH) != 0)
            {
                bFound = true;
                szBuffer = pBuffer.ToString();
            }

            NativeMethods.CloseHandle(openedProc);

            return bFound;
        }

        internal static long GetFileSize(string pszFile)
        {
            var wfd = default(FindFileData);
            ulong size = 0;
            IntPtr file = NativeMethods.FindFirstFile(pszFile, out wfd);

            if (file == IntPtr.Zero)
                return 0;

            size = ((ulong)wfd.FileSizeHigh << 32) | wfd.FileSizeLow;
            NativeMethods.FindClose(file);
            return (long)size;
        }

        internal static int ToHResult(int x)
        {
            return ((x <= 0) ? x : (int)((((uint)(x)) & 0x0000FFFF) | (((uint)FACILITY_WIN32) << 16) | 0x80000000));
        }
    }
}
