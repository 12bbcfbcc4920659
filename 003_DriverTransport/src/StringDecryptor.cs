using System.Runtime.CompilerServices;

class StringDecryptor
{
    [MethodImpl(MethodImplOptions.NoInlining)]
    internal static string Decode(string text, int seed)
    {
        int key = 548108104 + seed;
        char[] chars = text.ToCharArray();

        for (int i = 0; i < chars.Length; i++)
        {
            char c = chars[i];
            chars[i] = (char)((((c & 0xFF) ^ key++) << 8) | (byte)((c >> 8) ^ key++));
        }

        return string.Intern(new string(chars));
    }
}
