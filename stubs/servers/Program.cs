// Stand-in for the outside web APIs the suite calls (Afterbanks, the bank APIs of BBVA ES and Natixis, ...): one small
// HTTP program on the loopback that answers the calls the code makes from data files.
//   mono servers.exe PORT DATADIR
// DATADIR holds one data file per API (afterbanks.json, bbvaes.json, natixis.json, ...); a missing file leaves that API empty.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace Servers
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2) { Console.Error.WriteLine("usage: servers.exe PORT DATADIR"); return 2; }
            string l_strData = args[1];
            var l_oApis = new List<IApi> { new Afterbanks(Path.Combine(l_strData, "afterbanks.json")),
                                           new Bbvaes(Path.Combine(l_strData, "bbvaes.json")), new Natixis(l_strData) };
            var l_oListener = new HttpListener();
            l_oListener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
            l_oListener.Start();
            Console.WriteLine("servers listening on 127.0.0.1:" + args[0]);
            while (true)
            {
                HttpListenerContext l_oCtx = l_oListener.GetContext();
                try
                {
                    string l_strBody = new StreamReader(l_oCtx.Request.InputStream, Encoding.UTF8).ReadToEnd();
                    Reply l_oReply = null;
                    foreach (IApi l_oApi in l_oApis)
                        if ((l_oReply = l_oApi.Answer(l_oCtx.Request.HttpMethod, l_oCtx.Request.Url.AbsolutePath, l_oCtx.Request, l_strBody)) != null) break;
                    if (l_oReply == null) l_oReply = new Reply(404, "text/plain", "not found");
                    Send(l_oCtx, l_oReply);
                }
                catch (Exception e)
                {
                    Send(l_oCtx, new Reply(500, "text/plain", e.Message));
                }
            }
        }

        private static void Send(HttpListenerContext p_oCtx, Reply p_oReply)
        {
            byte[] l_arrBytes = Encoding.UTF8.GetBytes(p_oReply.Body ?? "");
            p_oCtx.Response.StatusCode = p_oReply.Status;
            p_oCtx.Response.ContentType = p_oReply.ContentType;
            foreach (KeyValuePair<string, string> l_oHeader in p_oReply.Headers)
                p_oCtx.Response.AddHeader(l_oHeader.Key, l_oHeader.Value);
            p_oCtx.Response.ContentLength64 = l_arrBytes.Length;
            p_oCtx.Response.OutputStream.Write(l_arrBytes, 0, l_arrBytes.Length);
            p_oCtx.Response.Close();
        }

        /// <summary>Form fields of a body sent as application/x-www-form-urlencoded (values as sent, not decoded).</summary>
        public static Dictionary<string, string> Form(string p_strBody)
        {
            var l_oFields = new Dictionary<string, string>();
            foreach (string l_strPair in p_strBody.Split('&'))
            {
                int l_iEq = l_strPair.IndexOf('=');
                if (l_iEq > 0) l_oFields[l_strPair.Substring(0, l_iEq)] = l_strPair.Substring(l_iEq + 1);
            }
            return l_oFields;
        }
    }

    public class Reply
    {
        public int Status; public string ContentType; public string Body;
        public Dictionary<string, string> Headers = new Dictionary<string, string>();
        public Reply(int p_iStatus, string p_strContentType, string p_strBody) { Status = p_iStatus; ContentType = p_strContentType; Body = p_strBody; }
    }

    public interface IApi
    {
        /// <summary>The reply to a request of this API, or null when the path is not this API's.</summary>
        Reply Answer(string p_strMethod, string p_strPath, HttpListenerRequest p_oRequest, string p_strBody);
    }
}
