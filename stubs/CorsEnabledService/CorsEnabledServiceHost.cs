// Stand-in for CorsEnabledService.CorsEnabledServiceHost of the CorsEnabledService WCF hosting library (not served
// by NuGet): a ServiceHost that, when opened, exposes each [ServiceContract] the service implements as a
// WebHttpBinding endpoint on every base address (transport security for https addresses), with WebHttpBehavior,
// large quotas, the CORS reply headers on every answer and the OPTIONS preflight answered.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.Xml;

[assembly: InternalsVisibleTo("SwaggerWcf")]

namespace CorsEnabledService
{
    public class CorsEnabledServiceHost : ServiceHost
    {
        #region Members
        private readonly Type m_oServiceType;

        // One host per further base address, opened and closed with this one: Mono's HTTP transport gives the
        // second address of one host (same path, other scheme or port) the listener of the first, so it would not
        // listen.
        private readonly List<CorsEnabledServiceHost> m_lstCompanions = new List<CorsEnabledServiceHost>();

        // The hosts open in this process, so that the API description (SwaggerWcf) can list their operations.
        internal static readonly List<CorsEnabledServiceHost> m_lstOpenedHosts = new List<CorsEnabledServiceHost>();
        #endregion

        #region Constructor
        public CorsEnabledServiceHost(Type p_oServiceType, params Uri[] p_tabBaseAddresses)
            : base(p_oServiceType, p_tabBaseAddresses == null ? new Uri[0] : p_tabBaseAddresses.Take(1).ToArray())
        {
            m_oServiceType = p_oServiceType;
            if (p_tabBaseAddresses != null)
            {
                foreach (Uri l_oBaseAddress in p_tabBaseAddresses.Skip(1))
                {
                    m_lstCompanions.Add(new CorsEnabledServiceHost(p_oServiceType, l_oBaseAddress));
                }
            }
        }
        #endregion

        #region Open / Close
        protected override void OnOpening()
        {
            if (Description.Endpoints.Count == 0)
            {
                foreach (Type l_oContract in m_GetContracts(m_oServiceType))
                {
                    foreach (Uri l_oBaseAddress in BaseAddresses)
                    {
                        WebHttpBinding l_oBinding = new WebHttpBinding(
                            l_oBaseAddress.Scheme == Uri.UriSchemeHttps ? WebHttpSecurityMode.Transport : WebHttpSecurityMode.None);
                        l_oBinding.MaxReceivedMessageSize = int.MaxValue;
                        l_oBinding.MaxBufferSize = int.MaxValue;
                        l_oBinding.MaxBufferPoolSize = int.MaxValue;
                        l_oBinding.ReaderQuotas = XmlDictionaryReaderQuotas.Max;

                        // its web encoding reads a JSON request without body as "{}" (EmptyBodyEncoding)
                        CustomBinding l_oCustomBinding = new CustomBinding(l_oBinding);
                        int l_iEncoding = l_oCustomBinding.Elements.IndexOf(l_oCustomBinding.Elements.Find<MessageEncodingBindingElement>());
                        l_oCustomBinding.Elements[l_iEncoding] = new EmptyBodyEncodingBindingElement((MessageEncodingBindingElement)l_oCustomBinding.Elements[l_iEncoding]);

                        ServiceEndpoint l_oEndpoint = AddServiceEndpoint(l_oContract, l_oCustomBinding, l_oBaseAddress);
                        l_oEndpoint.Behaviors.Add(new CorsWebHttpBehavior());
                    }
                }
            }
            // No service help page on the base addresses: a GET there belongs to the service's own operations.
            ServiceDebugBehavior l_oDebug = Description.Behaviors.Find<ServiceDebugBehavior>();
            if (l_oDebug != null)
            {
                l_oDebug.HttpHelpPageEnabled = false;
                l_oDebug.HttpsHelpPageEnabled = false;
            }

            // The service behaviors the service class carries as attributes (e.g. data annotation validation) are
            // part of the description, as the .NET ServiceHost puts them there; Mono's leaves them out.
            foreach (object l_oAttribute in m_oServiceType.GetCustomAttributes(true))
            {
                IServiceBehavior l_oBehavior = l_oAttribute as IServiceBehavior;
                if (l_oBehavior != null && !Description.Behaviors.Contains(l_oBehavior.GetType()))
                {
                    Description.Behaviors.Add(l_oBehavior);
                }
            }
            base.OnOpening();
        }

        protected override void OnOpen(TimeSpan p_oTimeout)
        {
            base.OnOpen(p_oTimeout);
            foreach (CorsEnabledServiceHost l_oCompanion in m_lstCompanions)
            {
                l_oCompanion.Open(p_oTimeout);
            }
        }

        protected override void OnClose(TimeSpan p_oTimeout)
        {
            foreach (CorsEnabledServiceHost l_oCompanion in m_lstCompanions)
            {
                if (l_oCompanion.State == CommunicationState.Opened)
                {
                    l_oCompanion.Close(p_oTimeout);
                }
            }
            base.OnClose(p_oTimeout);
        }

        protected override void OnAbort()
        {
            foreach (CorsEnabledServiceHost l_oCompanion in m_lstCompanions)
            {
                l_oCompanion.Abort();
            }
            base.OnAbort();
        }

        protected override void OnOpened()
        {
            base.OnOpened();
            lock (m_lstOpenedHosts)
            {
                m_lstOpenedHosts.Add(this);
            }
        }

        protected override void OnClosed()
        {
            lock (m_lstOpenedHosts)
            {
                m_lstOpenedHosts.Remove(this);
            }
            base.OnClosed();
        }
        #endregion

        #region Private methods
        // The [ServiceContract] interfaces the service implements (the class itself when it carries the attribute),
        // leaving out those another of them already inherits.
        private static List<Type> m_GetContracts(Type p_oServiceType)
        {
            List<Type> l_lstAll = p_oServiceType.GetInterfaces()
                .Where(l_oItf => l_oItf.IsDefined(typeof(ServiceContractAttribute), false))
                .ToList();
            List<Type> l_lstContracts = l_lstAll
                .Where(l_oItf => !l_lstAll.Any(l_oOther => l_oOther != l_oItf && l_oItf.IsAssignableFrom(l_oOther)))
                .ToList();
            if (l_lstContracts.Count == 0 && p_oServiceType.IsDefined(typeof(ServiceContractAttribute), true))
            {
                l_lstContracts.Add(p_oServiceType);
            }
            if (l_lstContracts.Count == 0)
            {
                throw new InvalidOperationException("Service type " + p_oServiceType.FullName + " implements no [ServiceContract].");
            }
            return l_lstContracts;
        }
        #endregion
    }
}
