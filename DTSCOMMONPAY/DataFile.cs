using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;

namespace DTSCOMMONPAY
{
    /// <summary>
    /// Reads the data files embedded in this assembly: UTF-8 text, one record a line, fields
    /// separated by a tab, empty lines and lines starting with # skipped.
    /// </summary>
    internal static class DataFile
    {
        /// <summary>
        /// The records of the resource, each with at least p_iNbFields fields.
        /// </summary>
        internal static List<string[]> Read(string p_strResourceName, int p_iNbFields)
        {
            List<string[]> l_lstRows = new List<string[]>();

            using (Stream l_oStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(p_strResourceName))
            {
                if (l_oStream == null)
                {
                    throw new FileNotFoundException("Data file not found in " + Assembly.GetExecutingAssembly().GetName().Name, p_strResourceName);
                }

                using (StreamReader l_oReader = new StreamReader(l_oStream, Encoding.UTF8))
                {
                    string l_strLine;
                    int l_iLine = 0;
                    while ((l_strLine = l_oReader.ReadLine()) != null)
                    {
                        l_iLine++;
                        if (l_strLine.Trim().Length == 0 || l_strLine.StartsWith("#"))
                        {
                            continue;
                        }

                        string[] l_astrFields = l_strLine.Split('\t');
                        if (l_astrFields.Length < p_iNbFields)
                        {
                            throw new InvalidDataException(string.Format("{0} line {1}: {2} fields expected", p_strResourceName, l_iLine, p_iNbFields));
                        }
                        for (int i = 0; i < l_astrFields.Length; i++)
                        {
                            l_astrFields[i] = l_astrFields[i].Trim();
                        }
                        l_lstRows.Add(l_astrFields);
                    }
                }
            }

            return l_lstRows;
        }
    }
}
