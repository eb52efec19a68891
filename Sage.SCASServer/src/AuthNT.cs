using System.ServiceModel;
using SwaggerWcf.Attributes;

namespace Sage.SCASServer
{
    /// <summary>
    /// The authentication service hosted under its second address ("Auth" -> "AuthNT").
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/AuthNT")]
    public class AuthNT : Auth
    {
    }
}
