// Stand-in for SwaggerWcf.SwaggerWcfEndpoint of the SwaggerWcf library (not served by NuGet): the service the hosts
// open at "<swaggerhost>/api-docs". A GET on that address answers a Swagger 2.0 JSON document listing the
// operations of the services hosted in this process (path, HTTP method, tags, summary).
using System;
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Text;

using SwaggerWcf.Extensions;

namespace SwaggerWcf
{
    [ServiceContract]
    public interface ISwaggerWcfEndpoint
    {
        [OperationContract, WebGet(UriTemplate = "")]
        Stream GetSwaggerFile();
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    public class SwaggerWcfEndpoint : ISwaggerWcfEndpoint
    {
        public Stream GetSwaggerFile()
        {
            string l_strHost = null;
            if (WebOperationContext.Current != null)
            {
                WebOperationContext.Current.OutgoingResponse.ContentType = "application/json; charset=utf-8";
                Uri l_oRequestUri = WebOperationContext.Current.IncomingRequest.UriTemplateMatch != null
                    ? WebOperationContext.Current.IncomingRequest.UriTemplateMatch.RequestUri
                    : null;
                if (l_oRequestUri != null)
                {
                    l_strHost = l_oRequestUri.Authority;
                }
            }
            return new MemoryStream(Encoding.UTF8.GetBytes(SwaggerDocument.m_Build(l_strHost)));
        }
    }
}
