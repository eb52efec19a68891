// Stand-in for DevTrends.WCFDataAnnotations.ValidateDataAnnotationsBehaviorAttribute of the DevTrends.WCFDataAnnotations
// library (not served by NuGet): a service behavior that validates, before each operation runs, the operation's
// arguments (and the objects they hold) with their System.ComponentModel.DataAnnotations attributes, and answers
// HTTP 400 (Bad Request) with the validation messages when one fails.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.DataAnnotations;
using System.Net;
using System.Runtime.Serialization.Json;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;
using System.ServiceModel.Web;

namespace DevTrends.WCFDataAnnotations
{
    #region Service behavior
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
    public class ValidateDataAnnotationsBehaviorAttribute : Attribute, IServiceBehavior
    {
        public void AddBindingParameters(ServiceDescription p_oServiceDescription, ServiceHostBase p_oServiceHostBase, Collection<ServiceEndpoint> p_colEndpoints, BindingParameterCollection p_oBindingParameters)
        {
        }

        // Each operation of the service validates its arguments before it runs (the operation behavior wraps the
        // operation's invoker once the invoker is set).
        public void Validate(ServiceDescription p_oServiceDescription, ServiceHostBase p_oServiceHostBase)
        {
            foreach (ServiceEndpoint l_oEndpoint in p_oServiceDescription.Endpoints)
            {
                foreach (OperationDescription l_oOperation in l_oEndpoint.Contract.Operations)
                {
                    if (!l_oOperation.Behaviors.Contains(typeof(DataAnnotationsOperationBehavior)))
                    {
                        l_oOperation.Behaviors.Add(new DataAnnotationsOperationBehavior());
                    }
                }
            }
        }

        public void ApplyDispatchBehavior(ServiceDescription p_oServiceDescription, ServiceHostBase p_oServiceHostBase)
        {
            foreach (ChannelDispatcherBase l_oChannelDispatcherBase in p_oServiceHostBase.ChannelDispatchers)
            {
                ChannelDispatcher l_oChannelDispatcher = l_oChannelDispatcherBase as ChannelDispatcher;
                if (l_oChannelDispatcher != null)
                {
                    l_oChannelDispatcher.ErrorHandlers.Add(new DataAnnotationsErrorHandler());
                }
            }
        }
    }
    #endregion

    #region Operation behavior
    internal class DataAnnotationsOperationBehavior : IOperationBehavior
    {
        public void AddBindingParameters(OperationDescription p_oOperationDescription, BindingParameterCollection p_oBindingParameters)
        {
        }

        public void ApplyClientBehavior(OperationDescription p_oOperationDescription, ClientOperation p_oClientOperation)
        {
        }

        public void ApplyDispatchBehavior(OperationDescription p_oOperationDescription, DispatchOperation p_oDispatchOperation)
        {
            if (p_oDispatchOperation.Invoker != null && !(p_oDispatchOperation.Invoker is DataAnnotationsInvoker))
            {
                p_oDispatchOperation.Invoker = new DataAnnotationsInvoker(p_oDispatchOperation.Invoker);
            }
        }

        public void Validate(OperationDescription p_oOperationDescription)
        {
        }
    }
    #endregion

    #region Validating invoker
    internal class DataAnnotationsInvoker : IOperationInvoker
    {
        private readonly IOperationInvoker m_oInner;

        internal DataAnnotationsInvoker(IOperationInvoker p_oInner)
        {
            m_oInner = p_oInner;
        }

        public object[] AllocateInputs()
        {
            return m_oInner.AllocateInputs();
        }

        public object Invoke(object p_oInstance, object[] p_tabInputs, out object[] p_tabOutputs)
        {
            m_ValidateInputs(p_tabInputs);
            return m_oInner.Invoke(p_oInstance, p_tabInputs, out p_tabOutputs);
        }

        public IAsyncResult InvokeBegin(object p_oInstance, object[] p_tabInputs, AsyncCallback p_oCallback, object p_oState)
        {
            m_ValidateInputs(p_tabInputs);
            return m_oInner.InvokeBegin(p_oInstance, p_tabInputs, p_oCallback, p_oState);
        }

        public object InvokeEnd(object p_oInstance, out object[] p_tabOutputs, IAsyncResult p_oResult)
        {
            return m_oInner.InvokeEnd(p_oInstance, out p_tabOutputs, p_oResult);
        }

        public bool IsSynchronous
        {
            get { return m_oInner.IsSynchronous; }
        }

        private static void m_ValidateInputs(object[] p_tabInputs)
        {
            List<string> l_lstMessages = new List<string>();
            HashSet<object> l_oSeen = new HashSet<object>();
            if (p_tabInputs != null)
            {
                foreach (object l_oInput in p_tabInputs)
                {
                    m_Validate(l_oInput, l_lstMessages, l_oSeen);
                }
            }
            if (l_lstMessages.Count > 0)
            {
                throw new DataAnnotationsValidationException(String.Join(Environment.NewLine, l_lstMessages));
            }
        }

        // Validates the object's properties, then the objects its properties hold (the DTOs nested in a request).
        private static void m_Validate(object p_oValue, List<string> p_lstMessages, HashSet<object> p_oSeen)
        {
            if (p_oValue == null || p_oValue is string || p_oValue.GetType().IsPrimitive || p_oValue.GetType().IsEnum
                || p_oValue is System.IO.Stream || !p_oSeen.Add(p_oValue))
            {
                return;
            }

            IEnumerable l_colItems = p_oValue as IEnumerable;
            if (l_colItems != null)
            {
                foreach (object l_oItem in l_colItems)
                {
                    m_Validate(l_oItem, p_lstMessages, p_oSeen);
                }
                return;
            }

            Type l_oType = p_oValue.GetType();
            if (l_oType.Namespace != null && l_oType.Namespace.StartsWith("System", StringComparison.Ordinal))
            {
                return;
            }

            List<ValidationResult> l_lstResults = new List<ValidationResult>();
            Validator.TryValidateObject(p_oValue, new ValidationContext(p_oValue, null, null), l_lstResults, true);
            foreach (ValidationResult l_oResult in l_lstResults)
            {
                p_lstMessages.Add(l_oResult.ErrorMessage);
            }

            foreach (System.Reflection.PropertyInfo l_oProperty in l_oType.GetProperties())
            {
                if (l_oProperty.GetIndexParameters().Length == 0 && l_oProperty.CanRead
                    && !l_oProperty.PropertyType.IsValueType && l_oProperty.PropertyType != typeof(string))
                {
                    m_Validate(l_oProperty.GetValue(p_oValue, null), p_lstMessages, p_oSeen);
                }
            }
        }
    }
    #endregion

    #region Validation failure
    internal class DataAnnotationsValidationException : Exception
    {
        internal DataAnnotationsValidationException(string p_strMessage)
            : base(p_strMessage)
        {
        }
    }

    // Turns a validation failure into an HTTP 400 answer whose body is the messages (a JSON string).
    internal class DataAnnotationsErrorHandler : IErrorHandler
    {
        // Nothing more to do with the error than the answer ProvideFault gives (Mono asks for that answer only when
        // no handler has taken the error here).
        public bool HandleError(Exception p_oError)
        {
            return false;
        }

        public void ProvideFault(Exception p_oError, MessageVersion p_oVersion, ref Message p_oFault)
        {
            if (!(p_oError is DataAnnotationsValidationException))
            {
                return;
            }
            p_oFault = Message.CreateMessage(p_oVersion, null, p_oError.Message, new DataContractJsonSerializer(typeof(string)));
            p_oFault.Properties[WebBodyFormatMessageProperty.Name] = new WebBodyFormatMessageProperty(WebContentFormat.Json);
            HttpResponseMessageProperty l_oResponse = new HttpResponseMessageProperty();
            l_oResponse.StatusCode = HttpStatusCode.BadRequest;
            l_oResponse.Headers[HttpResponseHeader.ContentType] = "application/json; charset=utf-8";
            p_oFault.Properties[HttpResponseMessageProperty.Name] = l_oResponse;
        }
    }
    #endregion
}
