// Stand-in for the site's SQL Server "Lockdown" (not the real server, which is not to be had here).
// Speaks enough TDS 7.4 for the program's SqlClient: SSRP on UDP 1434 for the named instance,
// TCP 1433, PRELOGIN without encryption, LOGIN7 for user sa, SQL batches, sp_executesql, and
// transaction requests. Each catalog is a SQLite file in the data folder, made on first start from
// schema-<catalog>.sql and seed-<catalog>.sql (catalog TFSiteDB<n> uses schema-TFSiteDB.sql).
//
// Settings: --password <sa password> (default "lockdown"), --data <folder> (default "./data"),
// --instance <name> (default "pridelor"), --host <address to listen on> (default: loopback).
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace LockdownServer;

public static class Program
{
    public static string Password = "lockdown";
    public static string DataFolder = "data";
    public static string Instance = "pridelor";
    public const int TcpPort = 1433;
    public const int BrowserPort = 1434;

    public static int Main(string[] args)
    {
        IPAddress[] hosts = { IPAddress.Loopback, IPAddress.IPv6Loopback };
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            switch (args[i])
            {
                case "--password": Password = args[i + 1]; break;
                case "--data": DataFolder = args[i + 1]; break;
                case "--instance": Instance = args[i + 1]; break;
                case "--host": hosts = new[] { IPAddress.Parse(args[i + 1]) }; break;
                default: Console.Error.WriteLine("unknown setting " + args[i]); return 2;
            }
        }
        Catalogs.Prepare();
        foreach (IPAddress host in hosts)
        {
            TcpListener listener = new TcpListener(host, TcpPort);
            listener.Start();
            new Thread(() => Accept(listener)) { IsBackground = true }.Start();
        }
        new Thread(() => Browser(hosts[0])) { IsBackground = true }.Start();
        Console.WriteLine("Lockdown stand-in: instance " + Instance + " on TCP " + TcpPort + ", browser on UDP " + BrowserPort + ", data in " + Path.GetFullPath(DataFolder));
        Thread.Sleep(Timeout.Infinite);
        return 0;
    }

    private static void Accept(TcpListener listener)
    {
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() =>
            {
                try { new Session(client.GetStream()).Run(); }
                catch (Exception ex) when (ex is IOException || ex is EndOfStreamException || ex is SocketException) { }
                catch (Exception ex) { Console.Error.WriteLine(ex); }
                finally { client.Close(); }
            }) { IsBackground = true }.Start();
        }
    }

    /// <summary>SSRP: answers CLNT_UCAST_INST (0x04) for this instance with its TCP port.</summary>
    private static void Browser(IPAddress host)
    {
        using UdpClient udp = new UdpClient(new IPEndPoint(host, BrowserPort));
        while (true)
        {
            IPEndPoint from = null;
            byte[] request = udp.Receive(ref from);
            if (request.Length < 2 || request[0] != 0x04) continue;
            string name = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd('\0');
            if (!name.Equals(Instance, StringComparison.OrdinalIgnoreCase)) continue;
            byte[] text = Encoding.ASCII.GetBytes("ServerName;" + Dns.GetHostName() + ";InstanceName;" + Instance +
                ";IsClustered;No;Version;10.0.1600.22;tcp;" + TcpPort + ";;");
            byte[] response = new byte[3 + text.Length];
            response[0] = 0x05;
            BitConverter.GetBytes((ushort)text.Length).CopyTo(response, 1);
            text.CopyTo(response, 3);
            udp.Send(response, response.Length, from);
        }
    }
}
