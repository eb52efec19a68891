// Stand-in for UMAPILib.UMAPIException, the error of the user-management library, and for its resources
// (messages and audit texts, UMAPIResources.resx).
using System;
using System.Globalization;
using System.Resources;
using static UMAPILib.UmapiEnums;

namespace UMAPILib
{
    /// <summary>
    /// Error raised by the library. Its HResult tells the error (0x80040000 + the ExceptionMessagesEnum value), so
    /// callers compare HResults; its message comes from the resources in the culture given.
    /// </summary>
    public class UMAPIException : Exception
    {
        #region Resources
        /// <summary>
        /// Messages of the library and the audit texts the callers format.
        /// </summary>
        public static readonly ResourceManager resourceManager = new ResourceManager("UMAPILib.UMAPIResources", typeof(UMAPIException).Assembly);
        #endregion

        #region Constructor
        public UMAPIException(ExceptionMessagesEnum p_eMessage, CultureInfo p_oCulture)
            : base(resourceManager.GetString(p_eMessage.ToString(), p_oCulture ?? CultureInfo.CurrentUICulture))
        {
            HResult = unchecked((int)0x80040000) | (int)p_eMessage;
        }
        #endregion
    }
}
