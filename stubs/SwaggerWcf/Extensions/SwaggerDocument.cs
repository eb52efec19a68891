// Part of the stand-in for the SwaggerWcf library (namespace SwaggerWcf.Extensions): builds the API description
// from the services opened in this process through CorsEnabledServiceHost, reading their contracts (UriTemplate and
// HTTP method of each operation) and the SwaggerWcf attributes on them.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.ServiceModel.Description;
using System.ServiceModel.Web;
using System.Web.Script.Serialization;

using CorsEnabledService;
using SwaggerWcf.Attributes;

namespace SwaggerWcf.Extensions
{
    internal static class SwaggerDocument
    {
        internal static string m_Build(string p_strHost)
        {
            SortedDictionary<string, Dictionary<string, object>> l_dicPaths = new SortedDictionary<string, Dictionary<string, object>>(StringComparer.Ordinal);
            SortedSet<string> l_oTags = new SortedSet<string>(StringComparer.Ordinal);

            List<CorsEnabledServiceHost> l_lstHosts;
            lock (CorsEnabledServiceHost.m_lstOpenedHosts)
            {
                l_lstHosts = CorsEnabledServiceHost.m_lstOpenedHosts.ToList();
            }

            foreach (CorsEnabledServiceHost l_oHost in l_lstHosts)
            {
                Type l_oServiceType = l_oHost.Description.ServiceType;
                if (l_oServiceType == typeof(SwaggerWcfEndpoint))
                {
                    continue;
                }
                foreach (ServiceEndpoint l_oEndpoint in l_oHost.Description.Endpoints)
                {
                    string l_strBasePath = l_oEndpoint.Address.Uri.AbsolutePath.TrimEnd('/');
                    foreach (OperationDescription l_oOperation in l_oEndpoint.Contract.Operations)
                    {
                        m_AddOperation(l_dicPaths, l_oTags, l_oServiceType, l_strBasePath, l_oOperation);
                    }
                }
            }

            Dictionary<string, object> l_dicDoc = new Dictionary<string, object>();
            l_dicDoc["swagger"] = "2.0";
            // The program that hosts the services names the API.
            Assembly l_oProgram = Assembly.GetEntryAssembly();
            l_dicDoc["info"] = new Dictionary<string, object>
            {
                { "title", l_oProgram != null ? l_oProgram.GetName().Name : AppDomain.CurrentDomain.FriendlyName },
                { "version", l_oProgram != null ? l_oProgram.GetName().Version.ToString() : "" }
            };
            if (!String.IsNullOrEmpty(p_strHost))
            {
                l_dicDoc["host"] = p_strHost;
            }
            l_dicDoc["tags"] = l_oTags.Select(l_strTag => new Dictionary<string, object> { { "name", l_strTag } }).ToList();
            l_dicDoc["paths"] = l_dicPaths;

            JavaScriptSerializer l_oSerializer = new JavaScriptSerializer();
            l_oSerializer.MaxJsonLength = int.MaxValue;
            return l_oSerializer.Serialize(l_dicDoc);
        }

        private static void m_AddOperation(SortedDictionary<string, Dictionary<string, object>> p_dicPaths, SortedSet<string> p_oTags,
            Type p_oServiceType, string p_strBasePath, OperationDescription p_oOperation)
        {
            MethodInfo l_oContractMethod = p_oOperation.SyncMethod ?? p_oOperation.BeginMethod;
            if (l_oContractMethod == null)
            {
                return;
            }
            MethodInfo l_oServiceMethod = m_GetServiceMethod(p_oServiceType, l_oContractMethod);

            // HTTP method and template, as WebHttpBehavior reads them (POST and the operation name by default).
            string l_strMethod = "POST";
            string l_strTemplate = null;
            WebGetAttribute l_oGet = l_oContractMethod.GetCustomAttribute<WebGetAttribute>();
            WebInvokeAttribute l_oInvoke = l_oContractMethod.GetCustomAttribute<WebInvokeAttribute>();
            if (l_oGet != null)
            {
                l_strMethod = "GET";
                l_strTemplate = l_oGet.UriTemplate;
            }
            else if (l_oInvoke != null)
            {
                l_strMethod = String.IsNullOrEmpty(l_oInvoke.Method) ? "POST" : l_oInvoke.Method;
                l_strTemplate = l_oInvoke.UriTemplate;
            }
            if (l_strTemplate == null)
            {
                l_strTemplate = p_oOperation.Name;
            }

            List<SwaggerWcfTagAttribute> l_lstTags = m_GetAttributes<SwaggerWcfTagAttribute>(l_oContractMethod, l_oServiceMethod);
            if (l_lstTags.Any(l_oTag => l_oTag.HideFromSpec))
            {
                return;
            }
            SwaggerWcfPathAttribute l_oPath = m_GetAttributes<SwaggerWcfPathAttribute>(l_oContractMethod, l_oServiceMethod).FirstOrDefault();

            string l_strPath = p_strBasePath + "/" + l_strTemplate.TrimStart('/');
            int l_iQuery = l_strPath.IndexOf('?');
            if (l_iQuery >= 0)
            {
                l_strPath = l_strPath.Substring(0, l_iQuery);
            }

            Dictionary<string, object> l_dicPathItem;
            if (!p_dicPaths.TryGetValue(l_strPath, out l_dicPathItem))
            {
                l_dicPathItem = new Dictionary<string, object>();
                p_dicPaths[l_strPath] = l_dicPathItem;
            }

            Dictionary<string, object> l_dicOperation = new Dictionary<string, object>();
            l_dicOperation["operationId"] = p_oOperation.Name;
            if (l_lstTags.Count > 0)
            {
                l_dicOperation["tags"] = l_lstTags.Select(l_oTag => l_oTag.TagName).Distinct().ToList();
                foreach (SwaggerWcfTagAttribute l_oTag in l_lstTags)
                {
                    p_oTags.Add(l_oTag.TagName);
                }
            }
            if (l_oPath != null)
            {
                l_dicOperation["summary"] = l_oPath.Summary;
                l_dicOperation["description"] = l_oPath.Description;
            }
            l_dicPathItem[l_strMethod.ToLowerInvariant()] = l_dicOperation;
        }

        // The method of the service class that implements the contract method.
        private static MethodInfo m_GetServiceMethod(Type p_oServiceType, MethodInfo p_oContractMethod)
        {
            Type l_oContract = p_oContractMethod.DeclaringType;
            if (l_oContract == null || !l_oContract.IsInterface || !l_oContract.IsAssignableFrom(p_oServiceType))
            {
                return null;
            }
            InterfaceMapping l_oMap = p_oServiceType.GetInterfaceMap(l_oContract);
            int l_iIndex = Array.IndexOf(l_oMap.InterfaceMethods, p_oContractMethod);
            return l_iIndex < 0 ? null : l_oMap.TargetMethods[l_iIndex];
        }

        private static List<T> m_GetAttributes<T>(MethodInfo p_oContractMethod, MethodInfo p_oServiceMethod) where T : Attribute
        {
            List<T> l_lstAttributes = p_oContractMethod.GetCustomAttributes<T>(true).ToList();
            if (p_oServiceMethod != null)
            {
                l_lstAttributes.AddRange(p_oServiceMethod.GetCustomAttributes<T>(true));
            }
            return l_lstAttributes;
        }
    }
}
