using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

/// <summary>
/// Starts the stand-in database (stubs/MVServer, built beside the tests) unless one already listens
/// on 127.0.0.1:9003. It is left running, since other test projects may be using it at the same time.
/// One test class at a time has its data (they write and select the same files): the others wait for
/// its lock, port 8647 of 127.0.0.1, on which one process only can listen.
/// </summary>
public class MVServerFixture : IDisposable
{
    readonly TcpListener dataLock = new TcpListener(IPAddress.Loopback, 8647);

    public MVServerFixture()
    {
        for (int i = 0; i < 1200; i++)
        {
            try { dataLock.Start(); break; }
            catch (SocketException) { Thread.Sleep(500); }
        }
        if (Listening()) return;
        var server = new Process();
        server.StartInfo.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MVServer.exe");
        server.StartInfo.UseShellExecute = false;
        server.StartInfo.RedirectStandardOutput = true;
        server.Start();
        for (int i = 0; i < 100 && !Listening(); i++) Thread.Sleep(100);
    }

    public void Dispose()
    {
        dataLock.Stop();
    }

    static bool Listening()
    {
        try { using (new TcpClient("127.0.0.1", 9003)) return true; }
        catch (SocketException) { return false; }
    }
}
