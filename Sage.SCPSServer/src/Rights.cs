/*
 * Defines the request and response shapes for an LDAP object check exposed by the Rights service.
 * The request class holds connection and schema settings. Each setting has Swagger metadata for
 * documentation and DataAnnotations rules for validating incoming values. The defaults describe a
 * directory rooted at dc=maxcrc,dc=com, with cn-named person entries and groupOfNames groups that
 * list their members. The response class returns an Erreur with two counts and a flag.
 */
using System;
using System.Runtime.Serialization;
using System.ServiceModel.Activation;
using Sage.SCPSServer;
using System.Web.Configuration;
using BLEs;
using Environment = BLEs.Environment;
using System.Web;
using System.ComponentModel.DataAnnotations;
using SwaggerWcf.Attributes;
using DevTrends.WCFDataAnnotations;
using System.DirectoryServices;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Net.Mail;
using System.DirectoryServices.AccountManagement;
using System.Security.Principal;
using System.Security;
using System.ServiceModel;

namespace Sage.SCPSServer
{
    public partial class Rights : IRights
    {
        #region Services
        public partial class DataParamsCheckObjectsLDAP
        {
            /// <summary>
            /// Range 1 to 65535 covers every valid TCP port number, and 389 is the standard
            /// unencrypted LDAP port used when the caller omits the value.
            /// </summary>
            [SwaggerWcfPropertyAttribute(Example = "389", Required = false, Description = "Port, 389 is the default value")]
            [DataMember]
            [Range(1, 65535, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            public int iLDAPServerPort { get; set; } = 389;

            /// <summary>
            /// The initializer -1 is not among the values 1, 2 and 3 listed for
            /// EnsureElementInList, so the caller must send this field to supply an accepted value.
            /// </summary>
            [SwaggerWcfPropertyAttribute(Example = "3", Required = true, Description = "Login credentials : 1 for anonymous, 2 for current nt user, 3 for custom value")]
            [DataMember]
            [EnsureElementInList(new string[] { "1", "2", "3" }, ErrorMessage = "Value for {0} is incorrect.")]
            public int iLDAPServerCredentialsType { get; set; } = -1;

            /// <summary>
            /// Required rejects null and, by default, empty strings. StringLength caps the DN at
            /// 128 characters, while the attribute and class names below are capped at 50.
            /// </summary>
            [SwaggerWcfPropertyAttribute(Example = "dc=maxcrc,dc=com", Required = true, Description = "DN Base, 'dc = maxcrc, dc = com' is the default value")]
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string sLDAPServerBaseDN { get; set; } = "dc=maxcrc,dc=com";

            [SwaggerWcfPropertyAttribute(Example = "cn", Required = true, Description = "User ID attribute, 'cn' is the default value")]
            [DataMember]
            [Required]
            [StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string sLDAPServerUserIDName { get; set; } = "cn";

            [SwaggerWcfPropertyAttribute(Example = "person", Required = true, Description = "User objectClass, 'person' is the default value")]
            [DataMember]
            [Required]
            [StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string sLDAPServerUserObjectClass { get; set; } = "person";

            [SwaggerWcfPropertyAttribute(Example = "groupOfNames", Required = true, Description = "Group objectClass, 'groupOfNames' is the default value")]
            [DataMember]
            [Required]
            [StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string sLDAPServerGroupObjectClass { get; set; } = "groupOfNames";

            /// <summary>
            /// Names the attribute on a group entry that holds its members, read together with the
            /// group objectClass above.
            /// </summary>
            [SwaggerWcfPropertyAttribute(Example = "member", Required = true, Description = "Group members attribute, 'member' is the default value")]
            [DataMember]
            [Required]
            [StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string sLDAPServerGroupMemberAttribute { get; set; } = "member";
        }

        /// <summary>
        /// Uses plain public fields with no DataMember or validation attributes, unlike the request
        /// class.
        /// </summary>
        public class RetourParamsCheckObjectsLDAP
        {
            public Erreur error;
            public int iNbUsers;
            public int iNbGroups;
            public Boolean bGroupMemberOk;
        }
        #endregion
    }
}
