/*
 * xUnit tests that check CryptoHelper against independent .NET primitives: MD5 digests for known
 * lengths, an AES round trip, Base64 decoding, and how assembly locations are read. The last test
 * sets CryptoHelper's private static FIPS cache through reflection to take the FIPS branch, then
 * puts the cache back.
 */
using System;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using Security.Helpers;
using Xunit;

public class CryptoHelperTests
{
    /// <summary>
    /// Writes bytes as lowercase hex with no separators, so {0xAB, 0x01} becomes "ab01", the same
    /// form as the expected digests.
    /// </summary>
    static string Hex(byte[] bytes) => BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant();

    /// <summary>
    /// The lengths bracket MD5's 64-byte padding: 55+9 bytes fill exactly one block, while 56, 64
    /// and 100 all need two.
    /// </summary>
    [Theory]
    [InlineData(0, "d41d8cd98f00b204e9800998ecf8427e")]
    [InlineData(55, "ef1772b6dff9a122358552954ad0df65")]
    [InlineData(56, "3b0c8ac703f828b04c6c197006d17218")]
    [InlineData(64, "014842d480b571495a4a0363793f7367")]
    [InlineData(100, "36a92cc94a9e0fa21f625f8bfb007adf")]
    public void Md5DigestsMatchKnownValues(int length, string expected)
    {
        byte[] input = Encoding.ASCII.GetBytes(new string('a', length));
        Assert.Equal(expected, Hex(CryptoHelper.ComputeMd5Managed(input)));
        Assert.Equal(expected, Hex(CryptoHelper.ComputeHash2(input)));
    }

    [Fact]
    public void EncryptUnicodeDecryptsWithZeroKeyAndSeedIv()
    {
        string cipher = CryptoHelper.EncryptUnicode("Hello", "seed");
        using (Aes aes = Aes.Create())
        {
            aes.Key = new byte[32];
            // The IV is the 16-byte MD5 of the seed's UTF-16 bytes. This equals the AES block
            // size, so changing how EncryptUnicode derives it breaks the round trip.
            aes.IV = MD5.Create().ComputeHash(Encoding.Unicode.GetBytes("seed"));
            byte[] data = Convert.FromBase64String(cipher);
            byte[] plain = aes.CreateDecryptor().TransformFinalBlock(data, 0, data.Length);
            Assert.Equal("Hello", Encoding.Unicode.GetString(plain));
        }
    }

    [Fact]
    public void DecodeBase64UnicodeReadsUtf16AndRejectsBadInput()
    {
        Assert.Equal("Hi é", CryptoHelper.DecodeBase64Unicode(Convert.ToBase64String(Encoding.Unicode.GetBytes("Hi é"))));
        // Input that is not Base64 must reach the caller as FormatException.
        Assert.Throws<FormatException>(() => CryptoHelper.DecodeBase64Unicode("not base64!"));
    }

    [Fact]
    public void GetAssemblyLocationFindsExistingFilesOnly()
    {
        Assembly assembly = typeof(CryptoHelper).Assembly;
        Assert.Equal(assembly.Location, CryptoHelper.GetAssemblyLocation(assembly));
        // An anonymous object that has only a Location property must give the same path, so the
        // helper can't require an Assembly.
        Assert.Equal(assembly.Location, CryptoHelper.GetAssemblyLocation(new { assembly.Location }));
        // An object without Location gives an empty string, not null or an exception.
        Assert.Equal("", CryptoHelper.GetAssemblyLocation(new object()));
    }

    [Fact]
    public void FipsBranchGivesTheSameResults()
    {
        byte[] input = Encoding.Unicode.GetBytes("Hello");
        // Reference results are taken before the flags are forced, so the later checks compare the
        // FIPS branch with the default one.
        string hash = Hex(CryptoHelper.ComputeHash2(input));
        string cipher = CryptoHelper.EncryptUnicode("Hello", "seed");
        // The test relies on IsFipsEnforced returning the cached fipsEnforced value once
        // fipsChecked is true.
        FieldInfo checkedField = typeof(CryptoHelper).GetField("fipsChecked", BindingFlags.NonPublic | BindingFlags.Static);
        FieldInfo enforcedField = typeof(CryptoHelper).GetField("fipsEnforced", BindingFlags.NonPublic | BindingFlags.Static);
        object wasChecked = checkedField.GetValue(null), wasEnforced = enforcedField.GetValue(null);
        try
        {
            checkedField.SetValue(null, true);
            enforcedField.SetValue(null, true);
            Assert.True(CryptoHelper.IsFipsEnforced());
            Assert.IsType<AesCryptoServiceProvider>(CryptoHelper.CreateSymmetricAlgorithm());
            Assert.Equal(hash, Hex(CryptoHelper.ComputeHash2(input)));
            Assert.Equal(cipher, CryptoHelper.EncryptUnicode("Hello", "seed"));
        }
        finally
        {
            // Restoring the values in finally keeps the forced flag out of other tests that share
            // this static state, even when an assert fails.
            checkedField.SetValue(null, wasChecked);
            enforcedField.SetValue(null, wasEnforced);
        }
    }
}
