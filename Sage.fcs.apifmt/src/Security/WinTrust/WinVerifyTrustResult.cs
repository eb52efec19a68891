/*
 * Names the numeric status codes a trust verification can return, so callers can compare a result
 * against Success or a named failure.
 */
namespace Security.WinTrust
{
    /// <summary>
    /// Backed by uint because most values have the high bit set and would not fit in int.
    /// </summary>
    public enum WinVerifyTrustResult : uint
    {
        Success = 0,
        ProviderUnknown = 0x800B0001,
        ActionUnknown = 0x800B0002,
        SubjectFormUnknown = 0x800B0003,
        SubjectNotTrusted = 0x800B0004,
        FileNotSigned = 0x800B0100,
        SubjectExplicitlyDistrusted = 0x800B0111,
        SignatureOrFileCorrupt = 0x80096010,
        SubjectCertExpired = 0x800B0101,
        SubjectCertificateRevoked = 0x0800B010,
        SecuritySettings = 0x80092026
    }
}
