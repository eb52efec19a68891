using System;
using System.Reflection;
using System.Runtime.InteropServices;

namespace Security.WinTrust
{
    #region WinTrust structures
    internal enum WinTrustDataUIChoice : uint
    {
        All = 1,
        None = 2,
        NoBad = 3,
        NoGood = 4
    }

    internal enum WinTrustDataRevocationChecks : uint
    {
        None = 0x00000000,
        WholeChain = 0x00000001
    }

    internal enum WinTrustDataChoice : uint
    {
        File = 1
    }

    internal enum WinTrustDataStateAction : uint
    {
        Ignore = 0x00000000,
        Verify = 0x00000001,
        Close = 0x00000002
    }

    [Flags]
    internal enum WinTrustDataProvFlags : uint
    {
        RevocationCheckChainExcludeRoot = 0x00000080,
        DisableMD2andMD4 = 0x00002000
    }

    internal enum WinTrustDataUIContext : uint
    {
        Execute = 0
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal class WinTrustFileInfo
    {
        private uint StructSize = (uint)Marshal.SizeOf(typeof(WinTrustFileInfo));
        private IntPtr pszFilePath;
        private IntPtr hFile = IntPtr.Zero;
        private IntPtr pgKnownSubject = IntPtr.Zero;

        public WinTrustFileInfo(string p_strFilePath)
        {
            pszFilePath = Marshal.StringToCoTaskMemAuto(p_strFilePath);
        }

        public void Free()
        {
            Marshal.FreeCoTaskMem(pszFilePath);
        }
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal class WinTrustData
    {
        private uint StructSize = (uint)Marshal.SizeOf(typeof(WinTrustData));
        private IntPtr PolicyCallbackData = IntPtr.Zero;
        private IntPtr SIPClientData = IntPtr.Zero;
        private WinTrustDataUIChoice UIChoice = WinTrustDataUIChoice.None;
        private WinTrustDataRevocationChecks RevocationChecks = WinTrustDataRevocationChecks.None;
        private WinTrustDataChoice UnionChoice = WinTrustDataChoice.File;
        private IntPtr FileInfoPtr;
        private WinTrustDataStateAction StateAction = WinTrustDataStateAction.Ignore;
        private IntPtr StateData = IntPtr.Zero;
        private string URLReference = null;
        private WinTrustDataProvFlags ProvFlags = WinTrustDataProvFlags.RevocationCheckChainExcludeRoot;
        private WinTrustDataUIContext UIContext = WinTrustDataUIContext.Execute;

        public WinTrustData(WinTrustFileInfo p_oFileInfo)
        {
            FileInfoPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(typeof(WinTrustFileInfo)));
            Marshal.StructureToPtr(p_oFileInfo, FileInfoPtr, false);
        }

        public void Free()
        {
            Marshal.FreeCoTaskMem(FileInfoPtr);
        }
    }
    #endregion

    /// <summary>
    /// Checks the Authenticode signature embedded in the running program with WinVerifyTrust.
    /// </summary>
    public static class WinTrust
    {
        // WINTRUST_ACTION_GENERIC_VERIFY_V2
        private static readonly Guid m_oGenericVerifyV2 = new Guid("{00AAC56B-CD44-11d0-8CC2-00C04FC295EE}");
        private static readonly IntPtr m_oInvalidHandle = new IntPtr(-1);

        [DllImport("wintrust.dll", ExactSpelling = true, SetLastError = false, CharSet = CharSet.Unicode)]
        private static extern WinVerifyTrustResult WinVerifyTrust([In] IntPtr hwnd, [In][MarshalAs(UnmanagedType.LPStruct)] Guid pgActionID, [In] WinTrustData pWVTData);

        /// <summary>
        /// True only when the program's embedded signature is valid and trusted; p_strResponse tells the result in
        /// one line.
        /// </summary>
        public static bool VerifyEmbeddedSignatureForEXE(ref string p_strResponse)
        {
            string l_strFile = Assembly.GetEntryAssembly().Location;
            WinTrustFileInfo l_oFileInfo = new WinTrustFileInfo(l_strFile);
            WinTrustData l_oData = new WinTrustData(l_oFileInfo);
            try
            {
                WinVerifyTrustResult l_eResult = WinVerifyTrust(m_oInvalidHandle, m_oGenericVerifyV2, l_oData);
                p_strResponse = "Signature of " + l_strFile + " : " + l_eResult.ToString() + " (0x" + ((uint)l_eResult).ToString("X8") + ")\n";
                return l_eResult == WinVerifyTrustResult.Success;
            }
            catch (Exception l_oEx) when (l_oEx is DllNotFoundException || l_oEx is EntryPointNotFoundException)
            {
                p_strResponse = "Signature of " + l_strFile + " cannot be checked : " + l_oEx.Message + "\n";
                return false;
            }
            finally
            {
                l_oData.Free();
                l_oFileInfo.Free();
            }
        }
    }
}
