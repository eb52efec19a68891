using System.Collections.Generic;

namespace Sage.fcs.client.Public
{
    #region Products
    public class ProductList
    {
        public string code = null;
        public int id = 0;
        public string name = null;
        public int nbrproject = 0;
    }

    public class ApifmtProductListRep
    {
        public Erreur error = null;
        public List<ProductList> products = null;
    }
    #endregion

    #region Families and formats
    public class ApifmtFamily
    {
        public int id = 0;
        public string code = null;
        public string name = null;
    }

    public class ApifmtFamilyListRep
    {
        public Erreur error = null;
        public List<ApifmtFamily> families = null;
    }

    public class ApifmtFormat
    {
        public int id = 0;
        public string code = null;
        public string name = null;
    }

    public class ApifmtFormatListRep
    {
        public Erreur error = null;
        public List<ApifmtFormat> formats = null;
    }
    #endregion

    #region Projects
    public class ApifmtProjectType
    {
        public int id = 0;
    }

    public class ProjectList
    {
        public string code = null;
        public string name = null;
        public string licence = null;
        public List<ApifmtProjectType> types = null;
        public ApifmtFamily family = null;
        public ApifmtFormat format = null;
        public int productid = 0;
        public int nbrwork = 0;
    }

    public class ProjectListRep
    {
        public Erreur error = null;
        public List<ProjectList> projects = null;
    }
    #endregion

    #region Works
    public class ApifmtTask
    {
        public string name = null;
        public string param = null;
    }

    public class WorkList
    {
        public string code = null;
        public string name = null;
        public string version = null;
        public int worktype = -1;
        public List<ApifmtTask> tasks = null;
    }

    public class WorkListRep
    {
        public Erreur error = null;
        public List<WorkList> works = null;
    }
    #endregion
}
