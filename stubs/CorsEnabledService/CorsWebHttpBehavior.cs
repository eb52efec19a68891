// Part of the stand-in for the CorsEnabledService WCF hosting library: the web endpoint behavior that adds the CORS
// reply headers to every answer and answers the OPTIONS preflight of any address of the endpoint.
using System;
using System.Net;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;
using System.ServiceModel.Web;

namespace CorsEnabledService
{
    #region Endpoint behavior
    internal class CorsWebHttpBehavior : WebHttpBehavior
    {
        internal const string _PREFLIGHT_OPERATION_ = "CorsPreflight";

        public override void ApplyDispatchBehavior(ServiceEndpoint p_oEndpoint, EndpointDispatcher p_oEndpointDispatcher)
        {
            base.ApplyDispatchBehavior(p_oEndpoint, p_oEndpointDispatcher);

            DispatchRuntime l_oRuntime = p_oEndpointDispatcher.DispatchRuntime;

            // OPTIONS requests go to the preflight operation; the others as WebHttpBehavior routes them.
            l_oRuntime.OperationSelector = new CorsOperationSelector(l_oRuntime.OperationSelector, p_oEndpoint.Address.Uri);

            DispatchOperation l_oPreflight = new DispatchOperation(l_oRuntime, _PREFLIGHT_OPERATION_, "urn:CorsEnabledService/" + _PREFLIGHT_OPERATION_, "urn:CorsEnabledService/" + _PREFLIGHT_OPERATION_ + "Response");
            l_oPreflight.Invoker = new PreflightInvoker();
            l_oPreflight.Formatter = new PreflightFormatter();
            l_oRuntime.Operations.Add(l_oPreflight);

            l_oRuntime.MessageInspectors.Add(new CorsMessageInspector());

            // Error answers made by the error handlers do not pass the message inspectors: this handler, the last
            // one, adds the CORS headers to them.
            p_oEndpointDispatcher.ChannelDispatcher.ErrorHandlers.Add(new CorsErrorHandler());
        }
    }
    #endregion

    #region Operation selector
    internal class CorsOperationSelector : IDispatchOperationSelector
    {
        private readonly IDispatchOperationSelector m_oInner;
        private readonly string m_strBasePath;

        internal CorsOperationSelector(IDispatchOperationSelector p_oInner, Uri p_oBaseUri)
        {
            m_oInner = p_oInner;
            m_strBasePath = p_oBaseUri.AbsolutePath.TrimEnd('/');
        }

        public string SelectOperation(ref Message p_oMessage)
        {
            object l_oProperty;
            if (p_oMessage.Properties.TryGetValue(HttpRequestMessageProperty.Name, out l_oProperty)
                && String.Equals(((HttpRequestMessageProperty)l_oProperty).Method, "OPTIONS", StringComparison.OrdinalIgnoreCase))
            {
                return CorsWebHttpBehavior._PREFLIGHT_OPERATION_;
            }

            // The base address itself, without its trailing '/': Mono's UriTemplate matches the empty template only
            // with the '/', so the '/' is added (e.g. GET <host>/api-docs).
            Uri l_oTo = p_oMessage.Headers.To;
            if (l_oTo != null && String.Equals(l_oTo.AbsolutePath, m_strBasePath, StringComparison.OrdinalIgnoreCase))
            {
                UriBuilder l_oTarget = new UriBuilder(l_oTo);
                l_oTarget.Path = l_oTarget.Path + "/";
                p_oMessage.Headers.To = l_oTarget.Uri;
            }
            return m_oInner.SelectOperation(ref p_oMessage);
        }
    }
    #endregion

    #region Preflight operation
    internal class PreflightInvoker : IOperationInvoker
    {
        public object[] AllocateInputs()
        {
            return new object[0];
        }

        public object Invoke(object p_oInstance, object[] p_tabInputs, out object[] p_tabOutputs)
        {
            p_tabOutputs = new object[0];
            return null;
        }

        public IAsyncResult InvokeBegin(object p_oInstance, object[] p_tabInputs, AsyncCallback p_oCallback, object p_oState)
        {
            throw new NotSupportedException();
        }

        public object InvokeEnd(object p_oInstance, out object[] p_tabOutputs, IAsyncResult p_oResult)
        {
            throw new NotSupportedException();
        }

        public bool IsSynchronous
        {
            get { return true; }
        }
    }

    internal class PreflightFormatter : IDispatchMessageFormatter
    {
        public void DeserializeRequest(Message p_oMessage, object[] p_tabParameters)
        {
        }

        // An empty 200 answer granting the method and headers the caller asks for.
        public Message SerializeReply(MessageVersion p_oVersion, object[] p_tabParameters, object p_oResult)
        {
            Message l_oReply = Message.CreateMessage(MessageVersion.None, null);
            HttpResponseMessageProperty l_oResponse = new HttpResponseMessageProperty();
            l_oResponse.StatusCode = HttpStatusCode.OK;
            l_oResponse.SuppressEntityBody = true;

            HttpRequestMessageProperty l_oRequest = CorsMessageInspector.m_GetRequest();
            string l_strMethod = l_oRequest == null ? null : l_oRequest.Headers["Access-Control-Request-Method"];
            string l_strHeaders = l_oRequest == null ? null : l_oRequest.Headers["Access-Control-Request-Headers"];
            l_oResponse.Headers["Access-Control-Allow-Methods"] = String.IsNullOrEmpty(l_strMethod) ? "GET, POST, PUT, DELETE, OPTIONS" : l_strMethod;
            if (!String.IsNullOrEmpty(l_strHeaders))
            {
                l_oResponse.Headers["Access-Control-Allow-Headers"] = l_strHeaders;
            }
            l_oResponse.Headers["Access-Control-Max-Age"] = "1728000";
            l_oReply.Properties[HttpResponseMessageProperty.Name] = l_oResponse;
            return l_oReply;
        }
    }
    #endregion

    #region Reply headers
    internal class CorsMessageInspector : IDispatchMessageInspector
    {
        public object AfterReceiveRequest(ref Message p_oRequest, IClientChannel p_oChannel, InstanceContext p_oInstanceContext)
        {
            return null;
        }

        public void BeforeSendReply(ref Message p_oReply, object p_oCorrelationState)
        {
            m_AddHeaders(p_oReply);
        }

        internal static void m_AddHeaders(Message p_oReply)
        {
            if (p_oReply == null)
            {
                return;
            }
            HttpResponseMessageProperty l_oResponse;
            object l_oProperty;
            if (p_oReply.Properties.TryGetValue(HttpResponseMessageProperty.Name, out l_oProperty))
            {
                l_oResponse = (HttpResponseMessageProperty)l_oProperty;
            }
            else
            {
                l_oResponse = new HttpResponseMessageProperty();
                p_oReply.Properties[HttpResponseMessageProperty.Name] = l_oResponse;
            }
            l_oResponse.Headers["Access-Control-Allow-Origin"] = "*";
        }

        internal static HttpRequestMessageProperty m_GetRequest()
        {
            object l_oProperty;
            if (OperationContext.Current != null
                && OperationContext.Current.IncomingMessageProperties.TryGetValue(HttpRequestMessageProperty.Name, out l_oProperty))
            {
                return (HttpRequestMessageProperty)l_oProperty;
            }
            return null;
        }
    }
    #endregion

    #region Error answers
    internal class CorsErrorHandler : IErrorHandler
    {
        public bool HandleError(Exception p_oError)
        {
            return false;
        }

        public void ProvideFault(Exception p_oError, MessageVersion p_oVersion, ref Message p_oFault)
        {
            // An operation that set an error status (403 and its HResult header) before throwing
            // answers with that status and those headers.
            WebOperationContext l_oContext = WebOperationContext.Current;
            if (l_oContext != null && l_oContext.OutgoingResponse.StatusCode != HttpStatusCode.OK && l_oContext.OutgoingResponse.StatusCode != 0)
            {
                HttpResponseMessageProperty l_oResponse = new HttpResponseMessageProperty { StatusCode = l_oContext.OutgoingResponse.StatusCode };
                foreach (string l_strHeader in l_oContext.OutgoingResponse.Headers.AllKeys)
                {
                    l_oResponse.Headers[l_strHeader] = l_oContext.OutgoingResponse.Headers[l_strHeader];
                }
                p_oFault = Message.CreateMessage(p_oVersion, (string)null);
                p_oFault.Properties[HttpResponseMessageProperty.Name] = l_oResponse;
            }
            // A fault that no other handler answered (thrown by the service's constructor or operation) answers 500.
            else if (p_oFault == null)
            {
                HttpResponseMessageProperty l_oResponse = new HttpResponseMessageProperty { StatusCode = HttpStatusCode.InternalServerError };
                p_oFault = Message.CreateMessage(p_oVersion, (string)null);
                p_oFault.Properties[HttpResponseMessageProperty.Name] = l_oResponse;
            }
            CorsMessageInspector.m_AddHeaders(p_oFault);
        }
    }
    #endregion
}
