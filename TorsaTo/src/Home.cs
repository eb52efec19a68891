using SwaggerWcf.Attributes;
using System;
using System.Collections.Specialized;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Text;

namespace TorsaTo
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/DTSHome")]
    public class Home : IHome
    {
        // Debug mode
        public static bool Debug = false;

        public Home()
        {
        }

        ~Home()
        {
            Trace.Flush();
        }

        #region Methods

        [SwaggerWcfTag("DTSHome")]
        public Stream Areyouready()
        {
            string strResponse = "Ok";

            return new MemoryStream(Encoding.UTF8.GetBytes(strResponse));
        }

        /// <summary>
        /// Redirects the browser to the widget page of the web site, with the session posted in the form
        /// (redirectusr, redirectwkgrp, redirectauth) handed back in the headers SageUser, SageWkGrp and SageAuth.
        /// </summary>
        [SwaggerWcfTag("DTSHome", false)]
        public void HomePage(String widget, Stream data)
        {
            if (Debug)
            {
                Console.WriteLine("HomePage method has been called");
            }

            // Web site : the referer when websitehost holds a '*', else websitehostdefault
            NameValueCollection liste_source = (NameValueCollection)ConfigurationManager.GetSection("ApplicationSettings");
            string strWebsitehost = "";
            if (liste_source["websitehost"].ToString().Contains("*"))
            {
                WebHeaderCollection coll = WebOperationContext.Current.IncomingRequest.Headers;
                if (coll.AllKeys.Contains("Referer") && !String.IsNullOrWhiteSpace(coll["Referer"]))
                {
                    Uri url_comp = new Uri(coll["Referer"]);
                    strWebsitehost = url_comp.Scheme + "://" + url_comp.Host + ((url_comp.Port == 80) ? "" : ":" + url_comp.Port.ToString());
                }
                else
                {
                    strWebsitehost = liste_source["websitehostdefault"].ToString();
                }
            }
            else
            {
                strWebsitehost = liste_source["websitehostdefault"].ToString();
            }

            // Form posted by the portal
            string strResponse = new StreamReader(data).ReadToEnd();
            NameValueCollection nvcResponse = new NameValueCollection();
            foreach (string keyValues in strResponse.Split(new char[] { '&' }))
            {
                if (keyValues.IndexOf('=') > -1)
                {
                    string[] splitValues = keyValues.Split(new char[] { '=' });
                    nvcResponse.Add(splitValues[0], splitValues[1]);
                }
                else
                {
                    nvcResponse.Add(keyValues, string.Empty);
                }
            }

            WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Found;
            WebOperationContext.Current.OutgoingResponse.Headers.Add("SageUser", nvcResponse["redirectusr"]);
            WebOperationContext.Current.OutgoingResponse.Headers.Add("SageWkGrp", nvcResponse["redirectwkgrp"]);
            WebOperationContext.Current.OutgoingResponse.Headers.Add("SageAuth", nvcResponse["redirectauth"]);
            WebOperationContext.Current.OutgoingResponse.Headers.Add("Location", strWebsitehost + "/SCDTS/index.html#" + widget);
        }

        #endregion
    }
}
