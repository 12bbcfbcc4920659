using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Text;

namespace DriverTransport
{
    public static partial class HelperMethods
    {
        internal static bool GetProcessName(uint pid, ref string buffer)
        {
            IntPtr snapshot = NativeMethods.CreateToolhelp32Snapshot(Win32Constants.SnapAll, 0);

            bool found = false;

            if (snapshot != IntPtr.Zero)
            {
                ProcessEntry processEntry = new ProcessEntry();

                processEntry.dwSize = (uint)Marshal.SizeOf(typeof(ProcessEntry));

                if (NativeMethods.Process32First(snapshot, ref processEntry))
                {
                    do
                    {
                        if (processEntry.th32ProcessID == pid)
                        {
                            buffer = processEntry.szExeFile;
                            found = true;
                            break;
                        }
                    } while (NativeMethods.Process32Next(snapshot, ref processEntry));
                }
                else
                {
                    Marshal.GetLastWin32Error();
                }

                NativeMethods.CloseHandle(snapshot);
            }

            return found;
        }

        [EnvironmentPermission(SecurityAction.Demand, Unrestricted = true)]
        public static bool GetProcessPath(uint uProcessId, ref string szBuffer)
        {
            const uint PROCESS_VM_READ = 0x0010;
            const uint PROCESS_QUERY_INFORMATION = 0x0400;

            nint hProcess = NativeMethods.OpenProcess(PROCESS_QUERY_INFORMATION | PROCESS_VM_READ, false, uProcessId);

            bool found = false;

            if (hProcess != IntPtr.Zero)
            {
                // Windows 7 and later
                if (Environment.OSVersion.Version >= new Version(6, 1))
                {
                    StringBuilder sb = new StringBuilder(260);

                    if (NativeMethods.GetModuleFileNameEx(hProcess, IntPtr.Zero, sb, 260) > 0)
                    {
                        found = true;
                        szBuffer = sb.ToString();
                    }
                }
                else
                {
                    IntPtr pGetModuleFileNameEx = IntPtr.Zero;
                    IntPtr psapi = NativeMethods.GetModuleHandle("psapi.dll");

                    if (psapi == IntPtr.Zero)
                    {
                        psapi = NativeMethods.LoadLibrary("psapi.dll");
                    }

                    pGetModuleFileNameEx = NativeMethods.GetProcAddress(psapi, "GetModuleFileNameExW");

                    if (pGetModuleFileNameEx != IntPtr.Zero)
                    {
                        StringBuilder sb = new StringBuilder(260);

                        var getModuleFileNameEx = (ModuleFileNameDelegate)Marshal.GetDelegateForFunctionPointer(
                                                                  pGetModuleFileNameEx,
                                                                  typeof(ModuleFileNameDelegate));

                        if (getModuleFileNameEx(hProcess, IntPtr.Zero, sb, 260) > 0)
                        {
                            found = true;
                            szBuffer = sb.ToString();
                        }
                    }
                }

                NativeMethods.CloseHandle(hProcess);
            }

            return found;
        }

        internal static long GetFileSize(string path)
        {
            FindFileData findData;
            
            IntPtr findHandle = NativeMethods.FindFirstFile(path, out findData);

            if (findHandle == new IntPtr(-1))  //Compare findHandle with INVALID_HANDLE_VALUE
                return 0;

            ulong size = (((ulong)(findData.nFileSizeHigh)) << 32) | findData.nFileSizeLow; //  (Convert to LARGE_INTEGER)
            NativeMethods.FindClose(findHandle);

            return (long)size;
        }

        internal static int ToHResult(int error)
        {
            if (error <= 0)
                return error;

            // Struct Returned:
            // 0x1      Severity = 1
            // 0x007    Facility = 7 , FACILITY_WIN32
            // error    Code = error
            return (unchecked((int)0x80070000) | (error & 0xffff));
        }
    }
}
