// Stand-in for the outside library that tests which SSL/TLS versions a server accepts; no
// registry serves it. Only the members SslVersionChecker calls are here. It does the work with
// the framework's SslStream: one handshake for each protocol version it offers, through an HTTP
// proxy (CONNECT) when ProxName is set, and it keeps the versions the server accepts.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Text;
using System.Threading;

public class FullTest
{
    // Protocol version numbers as they go on the wire.
    static readonly int[] Versions = { M.SSLv3, M.TLSv10, M.TLSv11, M.TLSv12 };

    public FullTest()
    {
        ServerPort = 443;
    }

    public string ServerName { get; set; }
    public int ServerPort { get; set; }
    /// <summary>Read timeout of each connection, in milliseconds.</summary>
    public int ReadTimeout { get; set; }
    /// <summary>Wait between two connections, in milliseconds.</summary>
    public int ConnectionWait { get; set; }
    /// <summary>Kept for the callers; SslStream sends its own ClientHello extensions.</summary>
    public bool AddECExt { get; set; }
    public string ProxName { get; set; }
    public int ProxPort { get; set; }

    public Report Run()
    {
        var report = new Report();
        foreach (int version in Versions)
        {
            string cipher = Handshake(version);
            if (cipher != null)
            {
                report.CipherSuites[version] = cipher;
            }
            Thread.Sleep(ConnectionWait);
        }
        return report;
    }

    /// <summary>The cipher the server chose for this version, or null when it refused it.</summary>
    string Handshake(int version)
    {
        try
        {
            using (TcpClient client = Connect())
            using (var ssl = new SslStream(client.GetStream(), false, (sender, certificate, chain, errors) => true))
            {
                ssl.ReadTimeout = ReadTimeout > 0 ? ReadTimeout : Timeout.Infinite;
                ssl.AuthenticateAsClient(ServerName, null, M.Protocol(version), false);
                // A client may settle on another version than the one offered.
                if (ssl.SslProtocol != M.Protocol(version))
                {
                    return null;
                }
                return string.Format("{0} {1} {2}", ssl.CipherAlgorithm, ssl.HashAlgorithm, ssl.KeyExchangeAlgorithm);
            }
        }
        catch (Exception)
        {
            return null;
        }
    }

    TcpClient Connect()
    {
        if (string.IsNullOrEmpty(ProxName))
        {
            return Timed(new TcpClient(ServerName, ServerPort));
        }

        TcpClient client = Timed(new TcpClient(ProxName, ProxPort));
        NetworkStream stream = client.GetStream();
        byte[] connect = Encoding.ASCII.GetBytes(string.Format("CONNECT {0}:{1} HTTP/1.0\r\nHost: {0}:{1}\r\n\r\n", ServerName, ServerPort));
        stream.Write(connect, 0, connect.Length);

        // The proxy's reply ends with an empty line; the tunnel starts after it.
        var reply = new StringBuilder();
        while (!reply.ToString().EndsWith("\r\n\r\n"))
        {
            int b = stream.ReadByte();
            if (b < 0)
            {
                throw new IOException("The proxy closed the connection");
            }
            reply.Append((char)b);
        }
        string status = reply.ToString().Split(' ')[1];
        if (status != "200")
        {
            throw new IOException("The proxy refused CONNECT: " + status);
        }
        return client;
    }

    TcpClient Timed(TcpClient client)
    {
        client.ReceiveTimeout = ReadTimeout;
        return client;
    }
}

public class Report
{
    public Report()
    {
        CipherSuites = new SortedDictionary<int, string>();
    }

    /// <summary>The cipher chosen for each protocol version that the server accepted.</summary>
    public SortedDictionary<int, string> CipherSuites { get; private set; }
}

public static class M
{
    public const int SSLv3 = 0x0300;
    public const int TLSv10 = 0x0301;
    public const int TLSv11 = 0x0302;
    public const int TLSv12 = 0x0303;

    public static string VersionString(int version)
    {
        switch (version)
        {
            case SSLv3: return "SSLv3";
            case TLSv10: return "TLSv1.0";
            case TLSv11: return "TLSv1.1";
            case TLSv12: return "TLSv1.2";
            default: return string.Format("UNKNOWN_VERSION:0x{0:X4}", version);
        }
    }

    internal static SslProtocols Protocol(int version)
    {
        switch (version)
        {
            case SSLv3: return SslProtocols.Ssl3;
            case TLSv10: return SslProtocols.Tls;
            case TLSv11: return SslProtocols.Tls11;
            default: return SslProtocols.Tls12;
        }
    }
}
