/*
 * Maps the Access Connectivity Engine text Format setting in the local machine registry to a field
 * separator, defaulting to a semicolon.
 */
using System.Security.Principal;
using System.Text.RegularExpressions;

namespace TorsaTo
{
    public class OdbcSeparator
    {
        public OdbcSeparator()
        {
        }

        public string Value
        {
            get
            {
                string separator = ";";

                // A missing key or value becomes an empty string, which falls to the default
                // branch and keeps ";".
                string delimitedSetting = (string)Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Text", false)?.GetValue("Format") ?? string.Empty;

                // Only the two named formats are matched case-insensitively.
                switch (delimitedSetting.ToLower())
                {
                    case "tabdelimited":
                        separator = "\t";
                        break;
                    case "csvdelimited":
                        separator = ",";
                        break;
                    default:
                        // "Delimited(|)" yields "|"; this pattern is case-sensitive and captures
                        // exactly one character.
                        Regex delimitedRegex = new Regex(@"Delimited\((?<separator>.)\)");
                        var match = delimitedRegex.Match(delimitedSetting);
                        if (match.Success)
                        {
                            separator = match.Groups["separator"].Value;
                        }
                        break;
                }

                return separator;
            }
        }
    }
}
