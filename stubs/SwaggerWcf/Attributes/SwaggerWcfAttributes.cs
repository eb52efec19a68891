// Stand-in for the attributes of the SwaggerWcf library (namespace SwaggerWcf.Attributes): they describe services,
// operations and data members for the API description served by SwaggerWcfEndpoint.
using System;

namespace SwaggerWcf.Attributes
{
    #region Service
    /// <summary>
    /// Marks a service class as described, under its base path (e.g. "/DTSPAY").
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
    public class SwaggerWcfAttribute : Attribute
    {
        public SwaggerWcfAttribute()
        {
        }

        public SwaggerWcfAttribute(string p_strBasePath)
        {
            BasePath = p_strBasePath;
        }

        public string BasePath { get; set; }
    }
    #endregion

    #region Operations
    /// <summary>
    /// Files an operation under a tag (group); a hidden tag leaves the operation out of the description.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method | AttributeTargets.Class, AllowMultiple = true)]
    public class SwaggerWcfTagAttribute : Attribute
    {
        public SwaggerWcfTagAttribute(string p_strName, bool hide = false)
        {
            TagName = p_strName;
            HideFromSpec = hide;
        }

        public string TagName { get; private set; }

        public bool HideFromSpec { get; private set; }
    }

    /// <summary>
    /// Summary and description of an operation.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = false)]
    public class SwaggerWcfPathAttribute : Attribute
    {
        public SwaggerWcfPathAttribute(string p_strSummary, string p_strDescription)
        {
            Summary = p_strSummary;
            Description = p_strDescription;
        }

        public string Summary { get; private set; }

        public string Description { get; private set; }
    }
    #endregion

    #region Data members
    /// <summary>
    /// Description of a data member: example value (a string or a string array), required flag, text, pattern.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = false)]
    public class SwaggerWcfPropertyAttribute : Attribute
    {
        public object Example { get; set; }

        public bool Required { get; set; }

        public string Description { get; set; }

        public string Pattern { get; set; }
    }
    #endregion
}
