/*
 * Builds a per-machine identifier from WMI properties of the processor, BIOS, baseboard, video
 * controller and a network adapter, joins them into one labelled text, and turns its MD5 hash into
 * dashed hex. The *ID helpers each concatenate BaseProperty lookups, and BaseProperty returns one
 * instance's value as text or an empty string when none is found. Value stores the result in a
 * static field, so later calls in the same process return it without querying WMI again.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Management;
using System.Security.Cryptography;
using System.Text;

namespace BrasaVik.API.Utils
{
    public class HWID
    {
        /// <summary>
        /// An empty string marks the key as not yet computed.
        /// </summary>
        private static string mMachineKey = String.Empty;

        public static String Value()
        {
            if (!String.IsNullOrEmpty(mMachineKey))
            {
                return mMachineKey;
            }

            // The labels and newlines keep neighbouring values apart, and a property that cannot
            // be read adds nothing. The 16-byte hash becomes 32 hex digits in eight groups of
            // four, for example 0A1B-2C3D-....
            return mMachineKey = HashString("CPU >> " + CPUID() + "\nBIOS >> " + BIOSID() + "\nBASE >> " +
                                              MotherboardID() + "\nVIDEO >> " + VideoID() +
                                              "\nMAC >> " + NetworkID());
        }

        private static String HashString(String @string)
        {
            MD5CryptoServiceProvider md5CryptoServiceProvider = new MD5CryptoServiceProvider();
            // ASCII encoding turns any non-ASCII character in a WMI value into '?' before hashing.
            Byte[] bytes = Encoding.ASCII.GetBytes(@string);
            return ToHexString(md5CryptoServiceProvider.ComputeHash(bytes));
        }

        private static String ToHexString(IList<Byte> data)
        {
            String str = String.Empty;
            for (int index = 0; index < data.Count; ++index)
            {
                Int32 value = data[index];
                // Splits the byte into nibbles, and values above 9 map to uppercase letters
                // starting at 65 ('A'): 0x3C (60) gives high 3 and low 12, so it becomes "3C".
                Int32 low = value & 15;
                Int32 high = value >> 4 & 15;
                if (high > 9)
                {
                    str += ((char) (high - 10 + 65)).ToString(CultureInfo.InvariantCulture);
                }
                else
                {
                    str += high.ToString(CultureInfo.InvariantCulture);
                }

                if (low > 9)
                {
                    str += ((char) (low - 10 + 65)).ToString(CultureInfo.InvariantCulture);
                }
                else
                {
                    str += low.ToString(CultureInfo.InvariantCulture);
                }

                // Adds a dash after every second byte except the last, so 16 bytes produce seven
                // dashes.
                if (index + 1 != data.Count && (index + 1) % 2 == 0)
                {
                    str += "-";
                }
            }

            return str;
        }

        /// <summary>
        /// Returns the wmiProperty value of the first instance whose wmiMustBeTrue property reads
        /// "False", or an empty string when no instance qualifies or reading its value fails.
        /// </summary>
        private static String BaseProperty(
            string wmiClass,
            string wmiProperty,
            string wmiMustBeTrue)
        {
            String str = "";
            foreach (ManagementBaseObject instance in new ManagementClass(wmiClass).GetInstances())
            {
                if (instance[wmiMustBeTrue].ToString() == "False" && str == "")
                {
                    try
                    {
                        // A failure here, for example a null value, is swallowed and the loop
                        // moves on to the next instance.
                        str = instance[wmiProperty].ToString();
                        break;
                    }
                    catch
                    {
                    }
                }
            }

            return str;
        }

        /// <summary>
        /// Returns the first instance value that converts to text; a null value throws inside the
        /// try and the next instance is tried.
        /// </summary>
        private static String BaseProperty(string wmiClass, string wmiProperty)
        {
            String str = "";
            foreach (ManagementBaseObject instance in new ManagementClass(wmiClass).GetInstances())
            {
                if (str == "")
                {
                    try
                    {
                        str = instance[wmiProperty].ToString();
                        if (str != null)
                        {
                            break;
                        }
                    }
                    catch
                    {
                    }
                }
            }

            return str;
        }

        /// <summary>
        /// Fallback order is UniqueId, then ProcessorId, then Name (or Manufacturer if Name is
        /// empty) plus MaxClockSpeed. With no UniqueId but a ProcessorId, only the ProcessorId is
        /// returned.
        /// </summary>
        private static String CPUID()
        {
            String str = BaseProperty("Win32_Processor", "UniqueId");
            if (str != "")
            {
                return str;
            }

            str = BaseProperty("Win32_Processor", "ProcessorId");
            if (str != "")
            {
                return str;
            }

            str = BaseProperty("Win32_Processor", "Name");
            if (str == "")
            {
                str = BaseProperty("Win32_Processor", "Manufacturer");
            }

            str += BaseProperty("Win32_Processor", "MaxClockSpeed");
            return str;
        }

        private static String BIOSID()
        {
            return BaseProperty("Win32_BIOS", "Manufacturer") + BaseProperty("Win32_BIOS", "SMBIOSBIOSVersion") +
                   BaseProperty("Win32_BIOS", "IdentificationCode") + BaseProperty("Win32_BIOS", "SerialNumber") +
                   BaseProperty("Win32_BIOS", "ReleaseDate") + BaseProperty("Win32_BIOS", "Version");
        }

        private static String DiskID()
        {
            return BaseProperty("Win32_DiskDrive", "Model") + BaseProperty("Win32_DiskDrive", "Manufacturer") +
                   BaseProperty("Win32_DiskDrive", "Signature") + BaseProperty("Win32_DiskDrive", "TotalHeads");
        }

        private static String MotherboardID()
        {
            return BaseProperty("Win32_BaseBoard", "Model") + BaseProperty("Win32_BaseBoard", "Manufacturer") +
                   BaseProperty("Win32_BaseBoard", "Name") + BaseProperty("Win32_BaseBoard", "SerialNumber");
        }

        private static String VideoID()
        {
            return BaseProperty("Win32_VideoController", "DriverVersion") +
                   BaseProperty("Win32_VideoController", "Name");
        }

        private static String NetworkID()
        {
            // Uses the filtered overload, so the adapter is chosen by its IPEnabled value rather
            // than by order alone.
            return BaseProperty("Win32_NetworkAdapterConfiguration", "MACAddress", "IPEnabled");
        }
    }
}
