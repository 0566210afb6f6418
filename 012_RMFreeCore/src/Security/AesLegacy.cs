// Stand-in: the program's own password cipher for PASSWORDCRP is not in the sources and its algorithm is
// unknown. This replacement encrypts with AES and reads back only what it wrote itself; a PASSWORDCRP value
// written by another installation does not decode here (FormatException).
using System.Security.Cryptography;
using System.Text;

namespace RMFreeCore.Security;

public static class AesLegacy
{
    private const string Marker = "rmx1:";
    private static readonly byte[] Key = SHA256.HashData(Encoding.UTF8.GetBytes("RMFreeCore.Security.AesLegacy"));

    public static string EncryptPasswordCrp(string plain)
    {
        using Aes aes = Aes.Create();
        aes.Key = Key;
        aes.GenerateIV();
        using ICryptoTransform encryptor = aes.CreateEncryptor();
        byte[] data = Encoding.UTF8.GetBytes(plain ?? "");
        byte[] cipher = encryptor.TransformFinalBlock(data, 0, data.Length);
        return Marker + Convert.ToBase64String([.. aes.IV, .. cipher]);
    }

    public static string DecryptPasswordCrp(string crp)
    {
        if (crp is null || !crp.StartsWith(Marker, StringComparison.Ordinal))
            throw new FormatException("PASSWORDCRP was not written by this installation.");
        byte[] all = Convert.FromBase64String(crp.Substring(Marker.Length));
        if (all.Length < 32) throw new FormatException("PASSWORDCRP is too short.");
        using Aes aes = Aes.Create();
        aes.Key = Key;
        aes.IV = all.AsSpan(0, 16).ToArray();
        using ICryptoTransform decryptor = aes.CreateDecryptor();
        try { return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(all, 16, all.Length - 16)); }
        catch (CryptographicException exception) { throw new FormatException(exception.Message, exception); }
    }
}
