// Stand-in for UMAPILib.Schema, the library's description of the database: table names, column values and the
// date literal of the workgroup's database.
using System;
using System.Globalization;

namespace UMAPILib
{
    public static class Schema
    {
        #region Tables
        public static class TBL_XL_CONFIGURATION
        {
            public const string Name = "XL_CONFIGURATION";
        }

        public static class TBL_UMAPI_USERS
        {
            public static class COL_LANG_VALUES
            {
                // no language chosen: the workgroup's language applies
                public const string LANG_UNDEFINED = "00";
            }
        }
        #endregion

        #region SQLDate
        /// <summary>
        /// Date literal for a query on the workgroup's database. The ODBC timestamp escape is read by the databases
        /// of every workgroup (and by MariaDB itself), so the workgroup does not change the text.
        /// </summary>
        public static string SQLDate(DateTime p_dtDate, string p_strWorkgroup)
        {
            return "{ts '" + p_dtDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'}";
        }
        #endregion
    }
}
