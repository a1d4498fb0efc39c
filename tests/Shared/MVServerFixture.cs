using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;

/// <summary>
/// Starts the stand-in database (stubs/MVServer, built beside the tests) unless one already listens
/// on 127.0.0.1:9003. It is left running, since other test projects may be using it at the same time.
/// </summary>
public class MVServerFixture
{
    public MVServerFixture()
    {
        if (Listening()) return;
        var server = new Process();
        server.StartInfo.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MVServer.exe");
        server.StartInfo.UseShellExecute = false;
        server.StartInfo.RedirectStandardOutput = true;
        server.Start();
        for (int i = 0; i < 100 && !Listening(); i++) Thread.Sleep(100);
    }

    static bool Listening()
    {
        try { using (new TcpClient("127.0.0.1", 9003)) return true; }
        catch (SocketException) { return false; }
    }
}
