/*
 * Declares plain data holders nested in EXPORTSTMT, with public fields and no logic: an export
 * definition, its settings, one row of a generated-export list, and the paging, sorting and filter
 * parameters for that list. ExpGenListParams carries an ExpGenListFilter, so a list request and
 * its filter travel as one object. Newtonsoft.Json, imported here, maps public fields by their
 * exact names by default.
 */
using System.Collections.Generic;
using System.Web;
using UMAPILib;
using Microsoft.CSharp.RuntimeBinder;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DALLEMEX
{
    public partial class EXPORTSTMT
    {
        /// <summary>
        /// Only active is a bool; lastgendate stays a string, so nothing here checks its format.
        /// </summary>
        public class Export
        {
            public long elmntid;
            public string lastactionuser;
            public string origin;
            public string foruser;
            public string language;
            public string type;
            public string subtype;
            public string name;
            public string title;
            public string format;
            public bool active;
            public string lastgendate;
        }
        /// <summary>
        /// Nearly every setting, flag-like values such as allaccounts included, is a string; the
        /// three lists stay null until assigned, so readers must allow for null as well as empty.
        /// </summary>
        public class ExportData
        {
            public string imppertyp;
            public string curimpperval;
            public string fiximpdatefrom;
            public string fiximpdateto;
            public string curopedateperval;
            public string fixopedatedatefrom;
            public string fixopedatedateto;
            public string onlynotexported;
            public string allaccounts;
            public List<string> accounts;
            public string allbanks;
            public List<string> banks;
            public List<string> fields;
            public string execdatefrom;
            public string execdateto;
            public string execdatetodate;
            public string execdatetonb;
            public string exectime;
            public string periodtype;
            public string periodday;
            public string perioddaynb;
            public string periodweeknb;
            public string periodweekmonday;
            public string periodweektuesday;
            public string periodweekwednesday;
            public string periodweekthursday;
            public string periodweekfriday;
            public string periodweeksaturday;
            public string periodweeksunday;
            public string periodmonth;
            public string periodmonthnumday;
            public string periodmonthnumnb;
            public string periodmonthrankpos;
            public string periodmonthrankday;
            public string periodmonthranknb;
        }

        /// <summary>
        /// Every field, expidjob, expstartjob and expendjob included, is a string, so this type
        /// does no parsing or validation.
        /// </summary>
        public class ExpGenList
        {
            public string expidjob;
            public string expori;
            public string explabel;
            public string exptype;
            public string expsubtype;
            public string expformat;
            public string expstatus;
            public string expdatecrea;
            public string expstartjob;
            public string expendjob;
            public string expjoberror;
        }

        public class ExpGenListParams
        {
            public string sortedcolumn;
            public string sortorder;
            /// <summary>
            /// Both ints default to 0 when unset, and no range is enforced here.
            /// </summary>
            public int pagesize;
            public int currentpage;
            public string usercode;
            /// <summary>
            /// Stays null unless assigned.
            /// </summary>
            public ExpGenListFilter filter;
        }

        public class ExpGenListFilter
        {
            public string expori;
            public string explabel;
            public string exptype;
            public string expsubtype;
            /// <summary>
            /// Both values of this pair are strings, so no ordering between them is checked here.
            /// </summary>
            public string expendjobbegin;
            public string expendjobend;
        }
    }
}
