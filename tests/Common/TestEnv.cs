// Shared by the C# test projects: the repository root, the test database that tests/run starts
// (FCS_ODBC), seed scripts, the start scripts of scripts/, and the loopback stand-in servers.
using System;
using System.Data.Odbc;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;

public static class TestEnv
{
    public static string Root
    {
        get
        {
            string l_strDir = Path.GetDirectoryName(typeof(TestEnv).Assembly.Location);
            while (!File.Exists(Path.Combine(l_strDir, "Suite.slnx"))) l_strDir = Path.GetDirectoryName(l_strDir);
            return l_strDir;
        }
    }

    /// <summary>ODBC string of the test database (started by tests/run).</summary>
    public static string Odbc
    {
        get { return Environment.GetEnvironmentVariable("FCS_ODBC") ?? throw new InvalidOperationException("FCS_ODBC is not set: run the tests through tests/run"); }
    }

    /// <summary>Runs the statements of a script (separated by lines ending with ';').</summary>
    public static void Sql(string p_strScript)
    {
        using (var l_oConn = new OdbcConnection(Odbc))
        {
            l_oConn.Open();
            foreach (string l_strStmt in Regex.Split(p_strScript, @";\s*(\r?\n|$)"))
            {
                if (l_strStmt.Trim().Length == 0) continue;
                using (var l_oCmd = new OdbcCommand(l_strStmt, l_oConn)) l_oCmd.ExecuteNonQuery();
            }
        }
    }

    /// <summary>First column of the first row of a query.</summary>
    public static object Scalar(string p_strSql)
    {
        using (var l_oConn = new OdbcConnection(Odbc))
        {
            l_oConn.Open();
            using (var l_oCmd = new OdbcCommand(p_strSql, l_oConn)) return l_oCmd.ExecuteScalar();
        }
    }

    public const string Workgroup = "WG1";

    /// <summary>
    /// Writes the data-link file that gives workgroup WG1 the test database for every product and points
    /// XDLO_DATALINKS at it; returns its path.
    /// </summary>
    public static string UseDataLinks()
    {
        string l_strFile = Path.Combine(Path.GetTempPath(), "fcs-datalinks-" + Process.GetCurrentProcess().Id + ".xml");
        string l_strConn = System.Security.SecurityElement.Escape(Odbc);
        var l_oXml = new System.Text.StringBuilder("<datalinks><workgroup name=\"" + Workgroup + "\">");
        foreach (string l_strProduct in new[] { "CS", "BCP", "P5", "NEXT", "PDS", "U2", "NFS", "DWH" })
            l_oXml.Append("<product name=\"" + l_strProduct + "\" dba=\"" + l_strConn + "\" dbo=\"" + l_strConn + "\" users=\"" + l_strConn + "\"/>");
        File.WriteAllText(l_strFile, l_oXml.Append("</workgroup></datalinks>").ToString());
        Environment.SetEnvironmentVariable("XDLO_DATALINKS", l_strFile);
        return l_strFile;
    }

    /// <summary>
    /// Runs a program with the environment variables p_aEnv (name, value pairs); its output, or a failure with its
    /// output and errors when it ends with an error.
    /// </summary>
    public static string Exec(string p_strFile, string p_strArgs, params string[] p_aEnv)
    {
        ProcessStartInfo l_oInfo = new ProcessStartInfo(p_strFile, p_strArgs);
        l_oInfo.UseShellExecute = false;
        l_oInfo.RedirectStandardOutput = true;
        l_oInfo.RedirectStandardError = true;
        for (int i = 0; i + 1 < p_aEnv.Length; i += 2)
        {
            l_oInfo.EnvironmentVariables[p_aEnv[i]] = p_aEnv[i + 1];
        }
        using (Process l_oProcess = Process.Start(l_oInfo))
        {
            var l_oErr = l_oProcess.StandardError.ReadToEndAsync();
            string l_strOut = l_oProcess.StandardOutput.ReadToEnd();
            l_oProcess.WaitForExit();
            if (l_oProcess.ExitCode != 0)
            {
                throw new Exception(p_strFile + " " + p_strArgs + " failed: " + l_strOut + l_oErr.Result);
            }
            return l_strOut;
        }
    }

    /// <summary>Runs scripts/p_strScript with its arguments and the environment variables p_aEnv (name, value pairs).</summary>
    public static string Script(string p_strScript, string[] p_aEnv, params string[] p_aArgs)
    {
        return Exec("bash", "\"" + Path.Combine(Root, "scripts", p_strScript) + "\" \"" + string.Join("\" \"", p_aArgs) + "\"", p_aEnv);
    }

    private static readonly Random m_oRandom = new Random();

    /// <summary>
    /// A free port of the loopback below the ephemeral range (which outgoing connections take), whose next port is free
    /// too: the DTS start puts its outside-API stand-in on the server's port + 1.
    /// </summary>
    public static int FreePort()
    {
        while (true)
        {
            int l_iPort;
            lock (m_oRandom) l_iPort = m_oRandom.Next(10000, 20000);
            if (m_IsFree(l_iPort) && m_IsFree(l_iPort + 1)) return l_iPort;
        }
    }

    private static bool m_IsFree(int p_iPort)
    {
        try
        {
            var l_oListener = new TcpListener(IPAddress.Loopback, p_iPort);
            l_oListener.Start();
            l_oListener.Stop();
            return true;
        }
        catch (SocketException)
        {
            return false;
        }
    }

    /// <summary>Starts the outside-API stand-in on a free port with the data files of p_strDataDir; returns its base URL.</summary>
    public static string StartServers(string p_strDataDir)
    {
        int l_iPort = FreePort();
        var l_oProcess = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(Root, "stubs/servers/bin/Debug/servers.exe") + "\" " + l_iPort + " \"" + p_strDataDir + "\"")
        { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
        l_oProcess.StandardOutput.ReadLine();
        EventHandler l_oStop = (s, e) => { try { l_oProcess.Kill(); } catch { } };
        AppDomain.CurrentDomain.ProcessExit += l_oStop;
        AppDomain.CurrentDomain.DomainUnload += l_oStop;
        return "http://127.0.0.1:" + l_iPort;
    }
}
