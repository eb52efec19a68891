/*
 * Console entry point that checks the executable's embedded signature, reads switches of the form
 * /XXX:value into local strings, validates them and hands them to one SageFcsApifmt instance:
 * DoLogin with the credentials first, then Execute with every other option. Each switch is a
 * five-character prefix followed by its value, and a malformed or unknown switch prints the usage
 * text and stops. Validation runs in a fixed order, and the first failing check prints one message
 * and returns before any login. Exceptions from login or execution are caught and printed instead
 * of propagating.
 */
using System;
using System.Collections.Generic;
using System.Linq;


using Security.WinTrust;

namespace Sage.fcs.client
{
    class Program
    {
        /// <summary>
        /// Usage fills {0} with c_CST_USAGE_DETAILS. Because the details are passed as a format
        /// argument, their own braces, such as {REMITTANCESLIP|BORDEREAU}, print literally. Braces
        /// added to this string itself would have to be doubled to avoid a FormatException.
        /// </summary>
        const string c_CST_USAGE = "Usage : Sage.fcs.apifmt.exe /WKG: /USR: /PWD: [/PWT:] /PRD: /PRJ: /WRK: [/NOW:] [/CLV:] [/RPV:] [...]\n\n{0}";

        /// <summary>
        /// Help text only, nothing here is parsed. Adding a switch means updating this text, the
        /// switch statement in Main and any validation separately.
        /// </summary>
        const string c_CST_USAGE_DETAILS = "/WKG: \tWorkgroup\n" +
                                   "/USR: \tUser login\n" +
                                   "/PWD: \tBase64 password\n" +
                                   "/PWT: \tPassword type (RSA|B64 - B64 is default value)\n" +
                                   "/PRD: \tProduct code (BCP|DTS|PDS|SMP_P5|SXA|U2)\n" +
                                   "/PRJ: \tProject code (SCT|VIR_160|XML|...)\n" +
                                   "/WRK: \tWork code (VIR_160_VISU|XML_VISU_PAY|...)\n" +
                                   "/NOW: \tExecution is prioritary on server (Y|N - N is default value)\n" +
                                   "\n" +
                                   "/CLV: \t.cli version (<number>)\n" +
                                   "/RPV: \t.rpt version (<number>)\n" +
                                   "OPTIONAL ARGUMENTS\n\n" +
                                   "\tRemittance slip /WRK:{REMITTANCESLIP|BORDEREAU} /FIL: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/H00: \tFile .H00 (<path>)\n" +
                                   "\t\t/B01: \tFile .C01 (<path>)\n" +
                                   "\t\t/OUT: \tOutput PDF file (<path>)\n" +
                                   "\n" +
                                   "\tView file (general case) /FIL: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/OUT: \tOutput PDF file (<path>)\n" +
                                   "\n" +
                                   "\tView file (Ebics) /WRK:{HAA_VISU|HKD_VISU|HTD_VISU} /FIL: /EBP: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/EBP: \tEbics partner\n" +
                                   "\t\t/OUT: \tOutput PDF file (<path>)\n" +
                                   "\n" +
                                   "\tView with banking rights /H00: /C00: [/C01:] /B00: /TOT: /OUT:\n" +
                                   "\t\t/H00: \tFile .H00 (<path>)\n" +
                                   "\t\t/C00: \tFile .C00 (<path>)\n" +
                                   "\t\t/C01: \tFile .C01 (<path>)\n" +
                                   "\t\t/B00: \tFile .B00 (<path>)\n" +
                                   "\t\t/TOT: \tFile .TOT (<path>)\n" +
                                   "\t\t/OUT: \tOutput PDF file (<path>)\n" +
                                   "\n" +
                                   "\tView report /WRK:ODBC_TXT_VISU /RPT: [/LAN:] /ZIP: /OUT:\n" +
                                   "\t\t/RPT: \tReport name (without path)\n" +
                                   "\t\t/LAN: \tReport language (1033|1034|1036 - 1036 is default value)\n" +
                                   "\t\t/ZIP: \tZipped ODBC text files (<path>)\n" +
                                   "\t\t/OUT: \tOutput PDF file (<path>)\n" +
                                   "\n" +
                                   "\tView report /WRK:SQL_FORMULA_VISU /RPT: [/LAN:] /PAR: [/SQL:] /OUT:\n" +
                                   "\t\t/RPT: \tReport name (without path)\n" +
                                   "\t\t/LAN: \tReport language (1033|1034|1036 - 1036 is default value)\n" +
                                   "\t\t/PAR: \tFormulas list\n" +
                                   "\t\t/SQL: \tSQL request\n" +
                                   "\t\t/OUT: \tOutput PDF file (<path>)\n" +
                                   "\n" +
                                   "\tView report /WRK:SQL_TABLES_VISU /RPT: [/LAN:] [/SQL:] /OUT:\n" +
                                   "\t\t/RPT: \tReport name (without path)\n" +
                                   "\t\t/LAN: \tReport language (1033|1034|1036 - 1036 is default value)\n" +
                                   "\t\t/SQL: \tSQL request\n" +
                                   "\t\t/OUT: \tOutput PDF file (<path>)\n" +
                                   "\n" +
                                   "\tConversion (general case) /FIL: [/OUT:]\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/OUT: \tOutput base file name (<path>), if not present output files (*.out, .ERR) will be generated from input file name\n" +
                                   "\n" +
                                   "\tConversion /WRK:{*_SCT_VIASBE} /FIL: /SBS: /SBF: [/OUT:]\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/SBS: \tSBE service\n" +
                                   "\t\t/SBF: \tFinality\n" +
                                   "\t\t/OUT: \tOutput file name (<path>), if not present output file (.out) will be generated from input file name\n" +
                                   "\n" +
                                   "\tConversion /WRK:{*_VIASBE} /FIL: /SBS: [/OUT:]\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/SBS: \tSBE service\n" +
                                   "\t\t/OUT: \tOutput file name (<path>), if not present output file (.out) will be generated from input file name\n" +
                                   "\n" +
                                   "\tConversion /WRK:P160_2_SDD_VIA_FRPPAIEMENT /FIL: /FPT: /FPR: [/OUT:]\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/FPT: \tTransaction code\n" +
                                   "\t\t/FPR: \tRank\n" +
                                   "\t\t/OUT: \tOutput file name (<path>), if not present output file (.out) will be generated from input file name\n" +
                                   "\n" +
                                   "\tConversion /WRK:{*_RB7|*_RB9} /FIL: /RBB: [/OUT:]\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/RBB: \tCreditor BIC for domestic transfers (0|1)\n" +
                                   "\t\t/FPR: \tRank\n" +
                                   "\t\t/OUT: \tOutput base file name (<path>), if not present output files (*.out, .ERR) will be generated from input file name\n" +
                                   "\n" +
                                   "\tPrepare file /WRK:Prepa /FIL: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/OUT: \tOutput ZIP file (<path>)\n" +
                                   "\n" +
                                   "\tInvalid records /WRK:DelRejet /FIL: /REJ: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/REJ: \tReject file (<path>)\n" +
                                   "\t\t/OUT: \tOutput file (<path>)\n" +
                                   "\n" +
                                   "\tValid records /WRK:DelSigne /FIL: /REJ: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/REJ: \tReject file (<path>)\n" +
                                   "\t\t/OUT: \tOutput file (<path>)\n" +
                                   "\n" +
                                   "\tBank Import /WRK:{BCP_GEN_CERG|CONV_FMT_CERG} /FIL: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/OUT: \tOutput file (<path>)\n" +
                                   "\n" +
                                   "\tFilter bank statements /WRK:UPDATEFILE /FIL: /UFP: /UFT: /UFS: /UFC: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/UFP: \tPartner\n" +
                                   "\t\t/UFT: \tProtocol (ex. : FILE)\n" +
                                   "\t\t/UFS: \tService\n" +
                                   "\t\t/UFC: \tClient\n" +
                                   "\t\t/OUT: \tOutput file (<path>)\n" +
                                   "\n" +
                                   "\tBank Import /WRK:BFI_MQ /FIL: /QUE: /BNK: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/QUE: \tQueue\n" +
                                   "\t\t/BNK: \tBank\n" +
                                   "\t\t/OUT: \tOutput file (<path>)\n" +
                                   "\n" +
                                   "\tFile generation for U2 /FIL: /OUT:\n" +
                                   "\t\t/FIL: \tInput file (<path>)\n" +
                                   "\t\t/OUT: \tOutput file (<path>)\n" +
                                   "\n" +
                                   "\tExecute /ARG: [/FIL: /OUT:]\n" +                                   
                                   "\t\t/ARG: \tArguments ($INPUTFILE$ for input file, $OUTPUTFILE$ for output file)\n" +
                                   "\t\t/FIL: \tInput file (<path>), mandatory if $INPUTFILE$ in /ARG:\n" +
                                   "\t\t/OUT: \tOutput file (<path>), mandatory if $OUTPUTFILE$ in /ARG:\n";
    

        /// <summary>
        /// Printed when there are too few arguments, a switch shorter than six characters or an
        /// unknown switch; each caller returns right after it.
        /// </summary>
        static void Usage()
        {
            System.Console.WriteLine(String.Format(c_CST_USAGE, c_CST_USAGE_DETAILS));
        }

        static void Main(string[] args)
        {
            string sResponse = "";

            // The signature check runs before any argument handling. When it returns false, the
            // text it placed in sResponse is shown and the program stops, even if the arguments
            // were valid.
            if (!WinTrust.VerifyEmbeddedSignatureForEXE(ref sResponse))
            {
                // Write rather than WriteLine, so the message appears exactly as the check built
                // it, with no added newline.
                System.Console.Write(sResponse);
                return;
            }

            // Three arguments is only a floor matching workgroup, user and password. Product,
            // project and work code are required later too, so passing this check alone is not
            // enough.
            if (args == null || args.Length < 3)
            {
                Usage();
                return;
            }

            // An empty string means "not given". Only password type (B64), priority flag (N) and
            // report language (1036) start with defaults, which a matching switch overwrites.
            string p_sAPIWRKGRP = "";
            string p_sAPIUSR = "";
            string p_sAPIPWD = "";
            string p_sAPICRYPT = "B64";

            string p_sPRD = "";
            string p_sPRJ = "";
            string p_sWRK = "";
            string p_sNOW = "N";

            string p_sCLVERSION = "";
            string p_sRPVERSION = "";

            string p_sFIL = "";
            string p_sREJ = "";

            string p_sUFP = "";
            string p_sUFT = "";
            string p_sUFS = "";
            string p_sUFC = "";

            string p_sQUE = "";
            string p_sBNK = "";

            string p_sEBP = "";

            string p_sRPT = "";
            string p_sLAN = "1036";

            string p_sPAR = "";
            string p_sSQL = "";
            string p_sZIP = "";

            string p_sH00 = "";
            string p_sC00 = "";
            string p_sC01 = "";
            string p_sB00 = "";
            string p_sTOT = "";
            string p_sB01 = "";

            string p_sSBS = "";
            string p_sSBF = "";

            string p_sFPT = "";
            string p_sFPR = "";

            string p_sRBB = "";

            string p_sOUT = "";

            string p_sARG = "";

            // Used only as the TryParse output of the two version checks and overwritten by each.
            int iValue;

            for (int idx = 0; idx < args.Length; idx++)
            {
                // A switch is five characters such as /WKG: followed by at least one value
                // character. A bare /OUT: with no value is therefore treated as malformed and
                // shows usage.
                if (args[idx].Length < 6)
                {
                    Usage();
                    return;
                }

                // Only the prefix is upper-cased, so /wkg: and /WKG: match alike while values keep
                // their case; for example /PWT:rsa is accepted here but later fails the
                // password-type check.
                string sParam = args[idx].Substring(0, 5).ToUpper();
                string sValue = args[idx].Substring(5);

                // Each case overwrites its variable, so a repeated switch keeps its last
                // occurrence; for example /OUT:a.pdf /OUT:b.pdf leaves b.pdf.
                switch (sParam)
                {
                    case "/WKG:":
                        p_sAPIWRKGRP = sValue;
                        break;
                    case "/USR:":
                        p_sAPIUSR = sValue;
                        break;
                    case "/PWD:":
                        p_sAPIPWD = sValue;
                        break;
                    case "/PWT:":
                        p_sAPICRYPT = sValue;
                        break;
                    // Any text is accepted here; the allowed product codes are checked only after
                    // every switch has been read.
                    case "/PRD:":
                        p_sPRD = sValue;
                        break;
                    case "/PRJ:":
                        p_sPRJ = sValue;
                        break;
                    case "/WRK:":
                        // The work code selects the operation, but Main only requires it to be
                        // non-empty and forwards it unchanged.
                        p_sWRK = sValue;
                        break;
                    case "/NOW:":
                        p_sNOW = sValue;
                        break;
                    case "/CLV:":
                        p_sCLVERSION = sValue;
                        break;
                    case "/RPV:":
                        p_sRPVERSION = sValue;
                        break;
                    // Paths are stored exactly as given, relative or absolute; existence is
                    // checked after parsing ends.
                    case "/FIL:":
                        p_sFIL = sValue;
                        break;
                    case "/REJ:":
                        p_sREJ = sValue;
                        break;
                    case "/UFP:":
                        p_sUFP = sValue;
                        break;
                    case "/UFT:":
                        p_sUFT = sValue;
                        break;
                    case "/UFS:":
                        p_sUFS = sValue;
                        break;
                    case "/UFC:":
                        p_sUFC = sValue;
                        break;
                    case "/QUE:":
                        p_sQUE = sValue;
                        break;
                    case "/BNK:":
                        p_sBNK = sValue;
                        break;
                    case "/EBP:":
                        p_sEBP = sValue;
                        break;
                    case "/RPT:":
                        p_sRPT = sValue;
                        break;
                    case "/LAN:":
                        p_sLAN = sValue;
                        break;
                    case "/PAR:":
                        p_sPAR = sValue;
                        break;
                    case "/SQL:":
                        p_sSQL = sValue;
                        break;
                    case "/ZIP:":
                        p_sZIP = sValue;
                        break;
                    case "/H00:":
                        p_sH00 = sValue;
                        break;
                    case "/C00:":
                        p_sC00 = sValue;
                        break;
                    case "/C01:":
                        p_sC01 = sValue;
                        break;
                    case "/B00:":
                        p_sB00 = sValue;
                        break;
                    case "/TOT:":
                        p_sTOT = sValue;
                        break;
                    case "/B01:":
                        p_sB01 = sValue;
                        break;
                    case "/SBS:":
                        p_sSBS = sValue;
                        break;
                    case "/SBF:":
                        p_sSBF = sValue;
                        break;
                    case "/FPT:":
                        p_sFPT = sValue;
                        break;
                    case "/FPR:":
                        p_sFPR = sValue;
                        break;
                    case "/RBB:":
                        p_sRBB = sValue;
                        break;
                    case "/OUT:":
                        p_sOUT = sValue;
                        break;
                    // Forwarded verbatim; placeholders such as $INPUTFILE$ described in the help
                    // text are not substituted here.
                    case "/ARG:":
                        p_sARG = sValue;
                        break;
                    // Any prefix not listed stops parsing at once, so switches after it are never
                    // read.
                    default:
                        Usage();
                        return;
                }
            }

            // Each failure prints one message and returns, so only the first problem in this order
            // is reported and no login is attempted.
            if (p_sAPIWRKGRP == "")
            {
                System.Console.WriteLine("Missing workgroup (/WKG:)");
                return;
            }

            if (p_sAPIUSR == "")
            {
                System.Console.WriteLine("Missing user login (/USR:)");
                return;
            }

            // The password is required whatever /PWT: says; its encoding is not decoded or checked
            // here.
            if (p_sAPIPWD == "")
            {
                System.Console.WriteLine("Missing password (/PWD:)");
                return;
            }

            // Case-sensitive: only exact B64 or RSA pass.
            if (p_sAPICRYPT != "B64" && p_sAPICRYPT != "RSA")
            {
                System.Console.WriteLine("Bad password type (/PWT:)");
                return;
            }

            // An empty product code also fails this list, so the check doubles as the
            // required-argument test for /PRD:.
            if (p_sPRD != "SMP_P5" && p_sPRD != "BCP" && p_sPRD != "PDS" && p_sPRD != "U2" && p_sPRD != "DTS" && p_sPRD != "SXA")
            {
                System.Console.WriteLine("Bad or missing product code (/PRD:)");
                return;
            }

            // Project and work codes only need to be non-empty; their values pass through
            // untouched.
            if (p_sPRJ == "")
            {
                System.Console.WriteLine("Missing project code (/PRJ:)");
                return;
            }

            if (p_sWRK == "")
            {
                System.Console.WriteLine("Missing work code (/WRK:)");
                return;
            }

            // Exactly Y or N, uppercase; the default N passes when /NOW: is absent.
            if (p_sNOW != "Y" && p_sNOW != "N")
            {
                System.Console.WriteLine("Bad value (/NOW:)");
                return;
            }

            iValue = 0;

            if (p_sCLVERSION != "")
            {
                // The value must parse as an int and be at most 999: 12 passes, while 1000 and 1.5
                // are rejected. An absent version skips the check and is forwarded as an empty
                // string.
                if (!int.TryParse(p_sCLVERSION, out iValue) || iValue > 999)
                {
                    System.Console.WriteLine("Bad .cli version (/CLV:)");
                    return;
                }
            }

            if (p_sRPVERSION != "")
            {
                if (!int.TryParse(p_sRPVERSION, out iValue) || iValue > 999)
                {
                    System.Console.WriteLine("Bad .rpt version (/RPV:)");
                    return;
                }
            }

            // Path switches are checked only when given, and only for existence. Which paths a
            // given /WRK: needs is not enforced here, and /OUT: is forwarded without a check since
            // it names a file to be written.
            if (p_sFIL != "" && !System.IO.File.Exists(p_sFIL))
            {
                System.Console.WriteLine("Input file {0} does not exist ! (/FIL:) ", p_sFIL);
                return;
            }

            if (p_sREJ != "" && !System.IO.File.Exists(p_sREJ))
            {
                System.Console.WriteLine("Reject file {0} does not exist ! (/REJ:) ", p_sREJ);
                return;
            }

            if (p_sH00 != "" && !System.IO.File.Exists(p_sH00))
            {
                System.Console.WriteLine("File {0} does not exist ! (/H00:)", p_sH00);
                return;
            }

            if (p_sC00 != "" && !System.IO.File.Exists(p_sC00))
            {
                System.Console.WriteLine("File {0} does not exist ! (/C00:)", p_sC00);
                return;
            }

            if (p_sC01 != "" && !System.IO.File.Exists(p_sC01))
            {
                System.Console.WriteLine("File {0} does not exist ! (/C01:)", p_sC01);
                return;
            }

            if (p_sB00 != "" && !System.IO.File.Exists(p_sB00))
            {
                System.Console.WriteLine("Prepa file {0} does not exist ! (/B00:)", p_sB00);
                return;
            }

            if (p_sTOT != "" && !System.IO.File.Exists(p_sTOT))
            {
                System.Console.WriteLine("File {0} does not exist ! (/TOT:)", p_sTOT);
                return;
            }

            if (p_sB01 != "" && !System.IO.File.Exists(p_sB01))
            {
                System.Console.WriteLine("File {0} does not exist ! (/B01:)", p_sB01);
                return;
            }

            // Because p_sLAN defaults to 1036, this fails only when /LAN: supplies something other
            // than 1033, 1034 or 1036.
            if (p_sLAN != "1033" && p_sLAN != "1034" && p_sLAN != "1036")
            {
                System.Console.WriteLine("Bad report language {0} ! (/LAN:)", p_sLAN);
                return;
            }

            // /RBB: is optional, but when present it must be exactly 0 or 1.
            if (p_sRBB != "" && p_sRBB != "0" && p_sRBB != "1")
            {
                System.Console.WriteLine("Bad value for Creditor BIC {0} ! (/RBB:)", p_sRBB);
                return;
            }

            // DoLogin runs before Execute on the same instance. An exception from either is caught
            // below, so a failed login means Execute never runs.
            try
            {
                // One instance is created per run and used for both calls.
                Sage.fcs.apifmt.SageFcsApifmt SFA = new Sage.fcs.apifmt.SageFcsApifmt();

                SFA.DoLogin(p_sAPIWRKGRP, p_sAPIUSR, p_sAPIPWD, p_sAPICRYPT);

                // Arguments are positional and must follow Execute's parameter order; p_sARG comes
                // before p_sOUT here, unlike the declaration order above.
                SFA.Execute(p_sPRD,
                            p_sPRJ,
                            p_sWRK,
                            p_sNOW,
                            p_sCLVERSION,
                            p_sRPVERSION,
                            p_sFIL,
                            p_sREJ,
                            p_sUFP,
                            p_sUFT,
                            p_sUFS,
                            p_sUFC,
                            p_sQUE,
                            p_sBNK,
                            p_sEBP,
                            p_sRPT,
                            p_sLAN,
                            p_sPAR,
                            p_sSQL,
                            p_sZIP,
                            p_sH00,
                            p_sC00,
                            p_sC01,
                            p_sB00,
                            p_sTOT,
                            p_sB01,
                            p_sSBS,
                            p_sSBF,
                            p_sFPT,
                            p_sFPR,
                            p_sRBB,
                            p_sARG,
                            p_sOUT);
            }
            catch (Exception e)
            {
                // Failures are reported on standard output as HResult, message and stack trace,
                // and Main then returns normally, as on the validation paths.
                System.Console.WriteLine("HResult : " + e.HResult.ToString());
                System.Console.WriteLine("Message :" + e.Message);
                System.Console.WriteLine("Stack Trace :" + e.StackTrace);
            }
        }
    }
}
