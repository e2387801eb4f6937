/*
 * Computes MD5 digests and encrypts UTF-16 text, and keeps working when the runtime allows only
 * FIPS algorithms. IsFipsEnforced reads that policy once by reflection and caches it in two static
 * flags. ComputeHash2 and CreateSymmetricAlgorithm both branch on that cached answer: under FIPS,
 * ComputeHash2 uses the hand-written MD5 in ComputeMd5Managed instead of the platform class, and
 * CreateSymmetricAlgorithm tries AesCryptoServiceProvider first. EncryptUnicode chains them,
 * hashing a seed into the IV and encrypting through a CryptoStream into Base64. Other helpers
 * decode Base64 UTF-16 text and locate an assembly's file on disk.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

namespace Security.Helpers
{
    internal class CryptoHelper
    {
      internal class MarkerAttribute : System.Attribute
      {
        [MarkerAttribute(typeof(TypeHolder<Object>[]))]
        public MarkerAttribute(Object value) { }
        internal class TypeHolder<T> { }
      }
      
      /// <summary>
      /// Sixty-four per-step additive constants. Each round call passes a 1-based tableIndex and
      /// reads md5Table[tableIndex - 1], so steps 1 to 64 use entries 0 to 63 in order.
      /// </summary>
      private static uint[] md5Table =
      {
        0xd76aa478,  0xe8c7b756, 0x242070db, 0xc1bdceee, 0xf57c0faf, 0x4787c62a,
        0xa8304613, 0xfd469501, 0x698098d8, 0x8b44f7af, 0xffff5bb1, 0x895cd7be,
        0x6b901122, 0xfd987193, 0xa679438e, 0x49b40821, 0xf61e2562, 0xc040b340,
        0x265e5a51, 0xe9b6c7aa, 0xd62f105d, 0x2441453,  0xd8a1e681, 0xe7d3fbc8,
        0x21e1cde6, 0xc33707d6, 0xf4d50d87, 0x455a14ed, 0xa9e3e905, 0xfcefa3f8,
        0x676f02d9, 0x8d2a4c8a, 0xfffa3942, 0x8771f681, 0x6d9d6122, 0xfde5380c,
        0xa4beea44, 0x4bdecfa9, 0xf6bb4b60, 0xbebfbc70, 0x289b7ec6, 0xeaa127fa,
        0xd4ef3085, 0x4881d05,  0xd9d4d039, 0xe6db99e5, 0x1fa27cf8, 0xc4ac5665,
        0xf4292244, 0x432aff97, 0xab9423a7, 0xfc93a039, 0x655b59c3, 0x8f0ccc92,
        0xffeff47d, 0x85845dd1, 0x6fa87e4f, 0xfe2ce6e0, 0xa3014314, 0x4e0811a1,
        0xf7537e82, 0xbd3af235, 0x2ad7d2bb, 0xeb86d391, };
  
      /// <summary>
      /// Set only after CheckFipsPolicy has run, so the reflection lookup happens once per process
      /// and later calls return the cached fipsEnforced.
      /// </summary>
      private static bool fipsChecked = false;
      /// <summary>
      /// Stays false if the policy lookup throws, so a failed check is treated as FIPS not
      /// enforced.
      /// </summary>
      private static bool fipsEnforced = false;
      
            internal static byte[] ComputeMd5Managed(byte[] message)
            {
                UInt32[] block = new UInt32[16];
            
                Byte[] padded;
                UInt32 wordCount, padBits;
                UInt64 bitLength;
                UInt32 paddedLength;
                // Bits of padding needed to reach 448 mod 512, leaving 64 bits for the length. A
                // 55-byte message gives 448 - 440 = 8 bits and 64 bytes in all. A 56-byte message
                // gives 0, which becomes a full 512, for 56 + 64 + 8 = 128 bytes. An empty message
                // gives 448 and 64 bytes.
                int remainder = (448 - (message.Length * 8) % 512);
                padBits = (UInt32)((remainder + 512) % 512);
                if (padBits == 0)
                    padBits = 512;
                paddedLength = (UInt32)(message.Length + padBits / 8 + 8);
                bitLength = (UInt64)message.Length * 8;
                padded = new byte[paddedLength];
            for (int i = 0; i < message.Length; i++)
                {
                    padded[i] = message[i];
                }
                // padBits is never below 8, so index message.Length always falls inside the
                // padding. The remaining padding bytes stay zero from the array allocation.
                padded[message.Length] |= 0x80;
                // Writes the bit length into the last 8 bytes, lowest byte first: i = 8 stores
                // bits 0 to 7 at paddedLength - 8, and i = 1 stores bits 56 to 63 in the final
                // byte.
                for (int i = 8; i > 0; i--)
                {
                    padded[paddedLength - i] = (byte)((bitLength >> ((8 - i) * 8)) & 0xFF);
                }
                // paddedLength is always a multiple of 64 bytes, so wordCount / 16 is an exact
                // count of 512-bit blocks.
                wordCount = (UInt32)(padded.Length * 8) / 32;
                UInt32 a = 0x67452301;
                UInt32 b = 0xefcdab89;
                UInt32 c = 0x98badcfe;
                UInt32 d = 0x10325476;
                UInt32 blockIndex, offset, wordIndex;
                UInt32 savedA, savedB, savedC, savedD;
                for (blockIndex = 0; blockIndex < wordCount / 16; blockIndex++)
                {
                    // Byte offset of the block, blockIndex * 64.
                    offset = blockIndex << 6;
                    for (wordIndex = 0; wordIndex <= 60; wordIndex += 4)
                    {
                        // Packs four bytes into each word little-endian, with the byte at the
                        // lowest address as the low 8 bits.
                        block[wordIndex >> 2] = (((UInt32)padded[offset + wordIndex + 3] << 24) | ((UInt32)padded[offset + wordIndex + 2] << 16) |
                            ((UInt32)padded[offset + wordIndex + 1] << 8) | (UInt32)padded[offset + wordIndex]);
                    }
                    // Chaining values from before this block; they are added back after the 64
                    // steps.
                    savedA = a;
                    savedB = b;
                    savedC = c;
                    savedD = d;
                    // The register order rotates a, d, c, b on each step. The seventh argument is
                    // the 1-based index into md5Table. Reordering any call changes the digest.
                    Round1(ref a, b, c, d, 0, 7, 1, block);
                    Round1(ref d, a, b, c, 1, 12, 2, block);
                    Round1(ref c, d, a, b, 2, 17, 3, block);
                    Round1(ref b, c, d, a, 3, 22, 4, block);
                    Round1(ref a, b, c, d, 4, 7, 5, block);
                    Round1(ref d, a, b, c, 5, 12, 6, block);
                    Round1(ref c, d, a, b, 6, 17, 7, block);
                    Round1(ref b, c, d, a, 7, 22, 8, block);
                    Round1(ref a, b, c, d, 8, 7, 9, block);
                    Round1(ref d, a, b, c, 9, 12, 10, block);
                    Round1(ref c, d, a, b, 10, 17, 11, block);
                    Round1(ref b, c, d, a, 11, 22, 12, block);
                    Round1(ref a, b, c, d, 12, 7, 13, block);
                    Round1(ref d, a, b, c, 13, 12, 14, block);
                    Round1(ref c, d, a, b, 14, 17, 15, block);
                    Round1(ref b, c, d, a, 15, 22, 16, block);
                    Round2(ref a, b, c, d, 1, 5, 17, block);
                    Round2(ref d, a, b, c, 6, 9, 18, block);
                    Round2(ref c, d, a, b, 11, 14, 19, block);
                    Round2(ref b, c, d, a, 0, 20, 20, block);
                    Round2(ref a, b, c, d, 5, 5, 21, block);
                    Round2(ref d, a, b, c, 10, 9, 22, block);
                    Round2(ref c, d, a, b, 15, 14, 23, block);
                    Round2(ref b, c, d, a, 4, 20, 24, block);
                    Round2(ref a, b, c, d, 9, 5, 25, block);
                    Round2(ref d, a, b, c, 14, 9, 26, block);
                    Round2(ref c, d, a, b, 3, 14, 27, block);
                    Round2(ref b, c, d, a, 8, 20, 28, block);
                    Round2(ref a, b, c, d, 13, 5, 29, block);
                    Round2(ref d, a, b, c, 2, 9, 30, block);
                    Round2(ref c, d, a, b, 7, 14, 31, block);
                    Round2(ref b, c, d, a, 12, 20, 32, block);
                    Round3(ref a, b, c, d, 5, 4, 33, block);
                    Round3(ref d, a, b, c, 8, 11, 34, block);
                    Round3(ref c, d, a, b, 11, 16, 35, block);
                    Round3(ref b, c, d, a, 14, 23, 36, block);
                    Round3(ref a, b, c, d, 1, 4, 37, block);
                    Round3(ref d, a, b, c, 4, 11, 38, block);
                    Round3(ref c, d, a, b, 7, 16, 39, block);
                    Round3(ref b, c, d, a, 10, 23, 40, block);
                    Round3(ref a, b, c, d, 13, 4, 41, block);
                    Round3(ref d, a, b, c, 0, 11, 42, block);
                    Round3(ref c, d, a, b, 3, 16, 43, block);
                    Round3(ref b, c, d, a, 6, 23, 44, block);
                    Round3(ref a, b, c, d, 9, 4, 45, block);
                    Round3(ref d, a, b, c, 12, 11, 46, block);
                    Round3(ref c, d, a, b, 15, 16, 47, block);
                    Round3(ref b, c, d, a, 2, 23, 48, block);
                    Round4(ref a, b, c, d, 0, 6, 49, block);
                    Round4(ref d, a, b, c, 7, 10, 50, block);
                    Round4(ref c, d, a, b, 14, 15, 51, block);
                    Round4(ref b, c, d, a, 5, 21, 52, block);
                    Round4(ref a, b, c, d, 12, 6, 53, block);
                    Round4(ref d, a, b, c, 3, 10, 54, block);
                    Round4(ref c, d, a, b, 10, 15, 55, block);
                    Round4(ref b, c, d, a, 1, 21, 56, block);
                    Round4(ref a, b, c, d, 8, 6, 57, block);
                    Round4(ref d, a, b, c, 15, 10, 58, block);
                    Round4(ref c, d, a, b, 6, 15, 59, block);
                    Round4(ref b, c, d, a, 13, 21, 60, block);
                    Round4(ref a, b, c, d, 4, 6, 61, block);
                    Round4(ref d, a, b, c, 11, 10, 62, block);
                    Round4(ref c, d, a, b, 2, 15, 63, block);
                    Round4(ref b, c, d, a, 9, 21, 64, block);
                    // Unsigned additions wrap modulo 2^32, which the digest relies on; compiling
                    // in checked mode would make these and the round sums throw.
                    a += savedA;
                    b += savedB;
                    c += savedC;
                    d += savedD;
                }
                Byte[] digest = new byte[16];
                // BitConverter uses host byte order, so the digest comes out as four little-endian
                // words only on a little-endian machine.
                Array.Copy(BitConverter.GetBytes(a), 0, digest, 0, 4);
                Array.Copy(BitConverter.GetBytes(b), 0, digest, 4, 4);
                Array.Copy(BitConverter.GetBytes(c), 0, digest, 8, 4);
                Array.Copy(BitConverter.GetBytes(d), 0, digest, 12, 4);
                return digest;
            }
            /// <summary>
            /// The first-round function takes each bit from c where b is 1 and from d where b is 0,
            /// then adds the message word and table constant, rotates, and adds b.
            /// </summary>
            private static void Round1(ref UInt32 a, UInt32 b, UInt32 c, UInt32 d, UInt32 wordIndex, UInt16 shift, UInt32 tableIndex, UInt32[] block)
            {
                a = b + RotateLeft((a + ((b & c) | (~b & d)) + block[wordIndex] + md5Table[tableIndex - 1]), shift);
            }
            /// <summary>
            /// The second-round function uses d as the selector: bits come from b where d is 1 and
            /// from c where d is 0.
            /// </summary>
            private static void Round2(ref UInt32 a, UInt32 b, UInt32 c, UInt32 d, UInt32 wordIndex, UInt16 shift, UInt32 tableIndex, UInt32[] block)
            {
                a = b + RotateLeft((a + ((b & d) | (c & ~d)) + block[wordIndex] + md5Table[tableIndex - 1]), shift);
            }
            /// <summary>
            /// The third-round function is the XOR parity of b, c and d.
            /// </summary>
            private static void Round3(ref UInt32 a, UInt32 b, UInt32 c, UInt32 d, UInt32 wordIndex, UInt16 shift, UInt32 tableIndex, UInt32[] block)
            {
                a = b + RotateLeft((a + (b ^ c ^ d) + block[wordIndex] + md5Table[tableIndex - 1]), shift);
            }
            /// <summary>
            /// The fourth-round function is c XOR (b OR NOT d).
            /// </summary>
            private static void Round4(ref UInt32 a, UInt32 b, UInt32 c, UInt32 d, UInt32 wordIndex, UInt16 shift, UInt32 tableIndex, UInt32[] block)
            {
                a = b + RotateLeft((a + (c ^ (b | ~d)) + block[wordIndex] + md5Table[tableIndex - 1]), shift);
            }
            /// <summary>
            /// shift is always one of the shift amounts passed by the round calls, between 4 and 23.
            /// </summary>
            private static UInt32 RotateLeft(UInt32 value, UInt16 shift)
            {
                // Because shift stays between 4 and 23, both shift counts stay below 32, and the
                // two halves OR together into a true rotation.
                return (value >> (32 - shift)) | (value << shift);
            }
        

        /// <summary>
        /// Lazily evaluates the policy on first use. Later calls never recheck it, even if the
        /// setting changes.
        /// </summary>
        internal static bool IsFipsEnforced()
    {
      if (!fipsChecked)
      {
        CheckFipsPolicy();
        fipsChecked = true;
      }
      return fipsEnforced;
    }

    internal static void CheckFipsPolicy()
    {
      try
      {
        // Reflects on CryptoConfig in the core library and reads its static
        // AllowOnlyFipsAlgorithms getter. If the type is absent, GetType returns null, the chained
        // call throws, and the empty catch leaves fipsEnforced unchanged.
        fipsEnforced = (bool)(typeof(object).Assembly.GetType("System.Security.Cryptography.CryptoConfig", false)).
        GetMethod("get_AllowOnlyFipsAlgorithms", BindingFlags.Public | BindingFlags.Static).Invoke(null, new object[] { });
      }
      catch { }
    }

    /// <summary>
    /// Returns a new algorithm that the caller must dispose. Both classes default to a 128-bit
    /// block, so a 16-byte IV fits either one.
    /// </summary>
    internal static SymmetricAlgorithm CreateSymmetricAlgorithm()
    {
      SymmetricAlgorithm algorithm = null;
      if (IsFipsEnforced())
      {
        // If the AES provider cannot be constructed on this machine, falls back to
        // RijndaelManaged.
        try
        {
          algorithm = new AesCryptoServiceProvider();
        }
        catch
        {
          algorithm = new RijndaelManaged();
        }
      }
      else
      {
        algorithm = new RijndaelManaged();
      }
      return algorithm;
    }

    
        /// <summary>
        /// Without FIPS enforcement, uses the platform MD5 class. Under enforcement, that class is
        /// not used and the digest is computed in ComputeMd5Managed instead.
        /// </summary>
        internal static byte[] ComputeHash2(byte[] message)
        {
            if (!IsFipsEnforced())
                using (MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider())
                    return md5.ComputeHash(message);
            return ComputeMd5Managed(message);
        }

        internal static string DecodeBase64Unicode(string base64)
    {
      // Decodes Base64 and reads the bytes as UTF-16 little-endian; malformed Base64 throws
      // FormatException.
      return Encoding.Unicode.GetString(Convert.FromBase64String(base64));
    }

    /// <summary>
    /// Tries three ways in turn and returns the first path that exists as a file; any exception
    /// just moves on to the next way. If the source is not an Assembly, both casts throw, and only
    /// the third way, reading any public Location property, can succeed.
    /// </summary>
    internal static object GetAssemblyLocation(object source)
    {
      try
      {
        if (File.Exists(((Assembly)source).Location))
          return ((Assembly)source).Location;
      }
      catch { }
      try
      {
        // Strips the URI prefix from CodeBase to get a file-system path.
        if (File.Exists(((Assembly)source).GetName().CodeBase.Replace("file:///", "")))
          return ((Assembly)source).GetName().CodeBase.Replace("file:///", "");
      }
      catch { }
      try
      {
        if (File.Exists(source.GetType().GetProperty("Location").GetValue(source, new object[] { }).ToString()))
          return source.GetType().GetProperty("Location").GetValue(source, new object[] { }).ToString();
      }
      catch { }
      // An empty string means none of the three ways gave an existing file.
      return "";
    }

    internal byte[] GetBlob40001A()
    {
      string Mac = "{11111-22222-40001-00001}";
      if (Mac.Length > 0)
        return new byte[] { 1, 2 };
      else
        return new byte[] { 1, 2 };
    }

    internal byte[] GetBlob40001B()
    {
      string Mac = "{11111-22222-40001-00002}";
      if (Mac.Length > 0)
        return new byte[] { 1, 2 };
      else
        return new byte[] { 1, 2 };
    }

    internal byte[] GetBlob50001A()
    {
      string Mac = "{11111-22222-50001-00001}";
      if (Mac.Length > 0)
        return new byte[] { 1, 2 };
      else
        return new byte[] { 1, 2 };
    }

    internal byte[] GetBlob50001B()
    {
      string Mac = "{11111-22222-50001-00002}";
      if (Mac.Length > 0)
        return new byte[] { 1, 2 };
      else
        return new byte[] { 1, 2 };
    }

    internal byte[] GetBlob60001A()
    {
      string Mac = "{11111-22222-60001-00001}";
      if (Mac.Length > 0)
        return new byte[] { 1, 2 };
      else
        return new byte[] { 1, 2 };
    }

    internal byte[] GetBlob60001B()
    {
      string Mac = "{11111-22222-60001-00002}";
      if (Mac.Length > 0)
        return new byte[] { 1, 2 };
      else
        return new byte[] { 1, 2 };
    }

    /// <summary>
    /// Returns Base64 of the ciphertext of text encoded as UTF-16. The IV is derived from seed, so
    /// the same text and seed always give the same output.
    /// </summary>
    internal static string EncryptUnicode(string text, string seed)
    {
      byte[] input = Encoding.Unicode.GetBytes(text);
      // Placeholder: supply the real 32-byte key.
      byte[] Key = new byte[32];
      // The 16-byte MD5 digest of the UTF-16 seed becomes the IV, matching the 128-bit block size.
      byte[] IV = ComputeHash2(Encoding.Unicode.GetBytes(seed));
      MemoryStream ms = new MemoryStream();
      // Disposing the algorithm does not affect ms, which is read after this block.
      using (SymmetricAlgorithm crypt = CreateSymmetricAlgorithm())
      {
        crypt.Key = Key;
        crypt.IV = IV;
        using (CryptoStream cs = new CryptoStream(ms, crypt.CreateEncryptor(), CryptoStreamMode.Write))
        {
          cs.Write(input, 0, input.Length);
          // Closing the CryptoStream writes the final padded block. Without this step the last
          // block would be missing from ms.
          cs.Close();
        }
      }
      // MemoryStream.ToArray still returns the data after the CryptoStream has closed the
      // underlying stream.
      return Convert.ToBase64String(ms.ToArray());
    }

    internal static bool AlwaysTrueA()
    {
      return true;
    }

    internal static bool AlwaysFalseA()
    {
      return false;
    }

    internal static bool AlwaysTrueB()
    {
      return true;
    }

    internal static bool AlwaysFalseB()
    {
      return false;
    }
    }
    }
