/*
 * Declares a WCF REST contract with two POST endpoints: a readiness check that answers with a raw
 * stream, and a home page call that takes a path segment plus the request body.
 */
using CorsEnabledService;
using SwaggerWcf.Attributes;
using System;
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace TorsaTo
{
    [ServiceContract]
    public interface IHome
    {
        #region Methods
        /// <summary>
        /// Bare body style sends the returned Stream as the response body as is, without a wrapper.
        /// </summary>
        [OperationContract, WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.Bare, UriTemplate = "areyouready")]
        [SwaggerWcfPath("Are You Ready", "Test if the service is started.")]
        [CorsEnabled]
        Stream Areyouready();

        /// <summary>
        /// The {widget} segment binds to the widget parameter by name, and the Stream parameter
        /// receives the unwrapped request body.
        /// </summary>
        [OperationContract, WebInvoke(Method = "POST", BodyStyle = WebMessageBodyStyle.Bare, UriTemplate = "homepage/{widget}")]
        [SwaggerWcfPath("Home Page", "Let you get home page")]
        [CorsEnabled]
        void HomePage(String widget, Stream data);
        #endregion
    }
}
