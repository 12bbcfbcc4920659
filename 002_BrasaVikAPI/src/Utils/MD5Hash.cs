/*
 * Hashes a file's contents with MD5 into dash-separated uppercase hex pairs, or returns an empty
 * string for a missing file. ReadWrite sharing lets files that other processes have open be read.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace BrasaVik.API.Utils
{
    public static class MD5Hash
    {
        public static String Compute(String file)
        {
            if (File.Exists(file) == false)
            {
                return String.Empty;
            }

            using (FileStream fileStream = File.Open(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                var md5 = new MD5CryptoServiceProvider();
                return BitConverter.ToString(md5.ComputeHash(fileStream));
            }
        }
    }
}
