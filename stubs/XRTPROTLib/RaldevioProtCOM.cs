// Stand-in for the licence protection (COM library XRTPROTLib): RaldevioProtCOM. It always refuses: no licence
// loads, whatever name, key, setting, date or file, and no bit of any licence is set.
using System.Runtime.InteropServices;

namespace XRTPROTLib
{
    [ProgId("XRTPROTLib.RaldevioProtCOM")]
    public class RaldevioProtCOM
    {
        #region Constants
        private const int _E_FAIL_ = unchecked((int)0x80004005);
        #endregion

        /// <summary>Loading the licence of client p_strClient with key p_strKey: refused.</summary>
        public void LoadLicenseNoReg(string p_strClient, string p_strKey)
        {
            throw new COMException("No licence could be loaded for client [" + p_strClient + "].", _E_FAIL_);
        }

        /// <summary>Loading the licence of product p_strProduct: refused.</summary>
        public void LoadLicense(string p_strProduct)
        {
            throw new COMException("No licence could be loaded for product [" + p_strProduct + "].", _E_FAIL_);
        }

        /// <summary>Bit p_iBit of word p_iWord of the loaded licence: no licence is loaded, so no bit is set.</summary>
        public int GetBit(int p_iWord, int p_iBit)
        {
            return 0;
        }
    }
}
