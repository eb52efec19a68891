// Shared by the C# test projects: the HTTP calls the tests make to the servers they start (redirects are not
// followed, error statuses come back as replies), and what the tests read in the servers' JSON replies.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;

public static class TestHttp
{
    public class Reply
    {
        public int Status;
        public WebHeaderCollection Headers;
        public string Body;
        public Dictionary<string, object> Json { get { return new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(Body); } }
    }

    /// <summary>
    /// Sends p_strBody (none when null) with the headers p_aHeaders (name, value pairs); the reply, whatever its status.
    /// </summary>
    public static Reply Send(string p_strMethod, string p_strUrl, string p_strBody, string p_strContentType, params string[] p_aHeaders)
    {
        HttpWebRequest l_oRequest = (HttpWebRequest)WebRequest.Create(p_strUrl);
        l_oRequest.Method = p_strMethod;
        l_oRequest.AllowAutoRedirect = false;
        for (int i = 0; i + 1 < p_aHeaders.Length; i += 2)
        {
            l_oRequest.Headers.Add(p_aHeaders[i], p_aHeaders[i + 1]);
        }
        if (p_strBody != null)
        {
            byte[] l_aBody = Encoding.UTF8.GetBytes(p_strBody);
            l_oRequest.ContentType = p_strContentType;
            l_oRequest.ContentLength = l_aBody.Length;
            using (Stream l_oStream = l_oRequest.GetRequestStream())
            {
                l_oStream.Write(l_aBody, 0, l_aBody.Length);
            }
        }
        HttpWebResponse l_oResponse;
        try
        {
            l_oResponse = (HttpWebResponse)l_oRequest.GetResponse();
        }
        catch (WebException l_oEx) when (l_oEx.Response != null)
        {
            l_oResponse = (HttpWebResponse)l_oEx.Response;
        }
        using (l_oResponse)
        using (StreamReader l_oReader = new StreamReader(l_oResponse.GetResponseStream()))
        {
            return new Reply { Status = (int)l_oResponse.StatusCode, Headers = l_oResponse.Headers, Body = l_oReader.ReadToEnd() };
        }
    }

    /// <summary>
    /// POST of p_oBody as JSON; the JSON reply, or a failure when the status is not 200.
    /// </summary>
    public static Dictionary<string, object> Post(string p_strUrl, object p_oBody, params string[] p_aHeaders)
    {
        Reply l_oReply = Send("POST", p_strUrl, new JavaScriptSerializer().Serialize(p_oBody), "application/json", p_aHeaders);
        if (l_oReply.Status != 200)
        {
            throw new Exception(p_strUrl + ": HTTP " + l_oReply.Status + " " + l_oReply.Body);
        }
        return l_oReply.Json;
    }

    /// <summary>
    /// The number of the reply's error (0: none).
    /// </summary>
    public static int Error(Dictionary<string, object> p_dicReply)
    {
        return (int)((Dictionary<string, object>)p_dicReply["error"])["number"];
    }

    /// <summary>
    /// Signs in on the SCAS server of p_strAuthUrl (".../SCAS/Auth") with a password; returns the session headers
    /// (SageUser, SageWkGrp, SageAuth).
    /// </summary>
    public static string[] Login(string p_strAuthUrl, string p_strWorkgroup, string p_strUser, string p_strPassword)
    {
        Dictionary<string, object> l_dicReply = Post(p_strAuthUrl + "/login", new { workgroup = p_strWorkgroup, user = p_strUser, password = Convert.ToBase64String(Encoding.UTF8.GetBytes(p_strPassword)), pwdcryptype = "B64" });
        if (Error(l_dicReply) != 0)
        {
            throw new Exception("login " + p_strUser + ": " + ((Dictionary<string, object>)l_dicReply["error"])["description"]);
        }
        return new[] { "SageUser", Uri.EscapeDataString((string)l_dicReply["username"]), "SageWkGrp", p_strWorkgroup, "SageAuth", (string)l_dicReply["authorization"] };
    }
}
