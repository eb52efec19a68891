// Stand-in for clint4.exe, the outside payment-file converter that PAY.IntFileToPayFile of the DTS server runs from
// CLINT4_PATH (registry Software\XRT\CLINT\Setting), with its script folder -i<SCRIPT_PRODUCT>Payment:
//   clint4.exe -i<DIR> GetClintFile.cli <REGIME>   prints the script that converts internal files of that regime,
//                                                   PAY<REGIME>.cli
//   clint4.exe -i<DIR> <SCRIPT> <INFILE> <TEMPDIR> -outputfile:<PAYFILE> -linkfile:<LINKFILE> -cset:<CSET>
//                                                   converts INFILE: the pay file gets its records (its non-empty
//                                                   lines, after what the pay file already holds, e.g. a UTF-8 BOM),
//                                                   the link file one line per record, "<record>;<line of INFILE>"
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace Clint4
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            List<string> l_lstArgs = args.Where(a => !a.StartsWith("-")).ToList();
            if (l_lstArgs.Count == 2 && l_lstArgs[0] == "GetClintFile.cli")
            {
                Console.WriteLine("PAY" + int.Parse(l_lstArgs[1]) + ".cli");
                return 0;
            }
            string l_strOut = m_Option(args, "-outputfile:");
            string l_strLink = m_Option(args, "-linkfile:");
            if (l_lstArgs.Count < 3 || String.IsNullOrEmpty(l_strOut))
            {
                Console.Error.WriteLine("usage: clint4.exe -iDIR GetClintFile.cli REGIME | -iDIR SCRIPT INFILE TEMPDIR -outputfile:F -linkfile:F -cset:C");
                return 2;
            }
            string[] l_tabLines = File.ReadAllLines(l_lstArgs[1]);
            StringBuilder l_oPay = new StringBuilder();
            StringBuilder l_oLinks = new StringBuilder();
            int l_iRecord = 0;
            for (int i = 0; i < l_tabLines.Length; i++)
            {
                if (l_tabLines[i].Trim().Length == 0) continue;
                l_oPay.Append(l_tabLines[i]).Append("\r\n");
                l_oLinks.Append(++l_iRecord).Append(';').Append(i + 1).Append("\r\n");
            }
            File.AppendAllText(l_strOut, l_oPay.ToString(), new UTF8Encoding(false));
            if (!String.IsNullOrEmpty(l_strLink))
            {
                File.WriteAllText(l_strLink, l_oLinks.ToString(), new UTF8Encoding(false));
            }
            return 0;
        }

        private static string m_Option(string[] p_tabArgs, string p_strName)
        {
            string l_strArg = p_tabArgs.FirstOrDefault(a => a.StartsWith(p_strName));
            return l_strArg == null ? null : l_strArg.Substring(p_strName.Length);
        }
    }
}
