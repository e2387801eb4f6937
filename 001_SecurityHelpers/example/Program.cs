/*
 * Command-line demo that runs each public CryptoHelper method on its arguments and prints the
 * results, with digests as lowercase hex. A third argument is optional and is decoded from Base64
 * as UTF-16 text.
 */
using System;
using System.Text;
using Security.Helpers;

// Usage: mono SecurityHelpers.Example.exe TEXT SEED [BASE64]
class Program
{
    static void Main(string[] args)
    {
        // With fewer than two arguments this throws IndexOutOfRangeException, because args[0] and
        // args[1] are read without checks.
        byte[] text = Encoding.Unicode.GetBytes(args[0]);
        Console.WriteLine("FIPS enforced: " + CryptoHelper.IsFipsEnforced());
        Console.WriteLine("ComputeHash2: " + BitConverter.ToString(CryptoHelper.ComputeHash2(text)).Replace("-", "").ToLowerInvariant());
        Console.WriteLine("ComputeMd5Managed: " + BitConverter.ToString(CryptoHelper.ComputeMd5Managed(text)).Replace("-", "").ToLowerInvariant());
        Console.WriteLine("EncryptUnicode: " + CryptoHelper.EncryptUnicode(args[0], args[1]));
        Console.WriteLine("GetAssemblyLocation: " + CryptoHelper.GetAssemblyLocation(typeof(CryptoHelper).Assembly));
        if (args.Length > 2)
            Console.WriteLine("DecodeBase64Unicode: " + CryptoHelper.DecodeBase64Unicode(args[2]));
    }
}
