// Connects to the running database (stubs/MVServer on 127.0.0.1:9003) and shows NoDotNet's jobs.
using System;
using NoDotNet;

class Program
{
    static void Main()
    {
        // Arguments are host, user, password and account; a bad logon throws NetSessionException.
        NetSession session = NetObjects.OpenSession("127.0.0.1", "demo", "demo", "DEMO");
        Console.WriteLine("Session active: " + session.IsActive);

        NetFile file = session.CreateNetFile("CUSTOMERS");
        // Fields of a record are joined by character 254; the reads below swap it for '^' to
        // print.
        file.Write("2001", "Dana Lee" + (char)254 + "Bath" + (char)254 + "4200");
        Console.WriteLine("Read back 2001: " + file.Read("2001").StringValue.Replace((char)254, '^'));
        // The named fields come back in the order asked for, joined by character 254.
        Console.WriteLine("NAME and CITY of 1001: " + file.ReadNamedFields("1001", new[] { "NAME", "CITY" }).StringValue.Replace((char)254, '^'));

        NetSelectList list = session.CreateNetSelectList(1);
        list.Select(file);
        // LastRecordRead turns true once Next has returned the last id.
        while (!list.LastRecordRead)
            Console.WriteLine("Selected id: " + list.Next());

        NetCommand command = session.CreateNetCommand();
        command.Command = "LIST CUSTOMERS NAME BALANCE";
        command.Execute();
        Console.WriteLine("LIST said:\n" + command.Response);

        NetSubroutine sub = session.CreateNetSubroutine("BAWEBEXECNET", 2);
        sub.SetArg(0, "<screenData><req><city>Bath</city></req></screenData>");
        sub.SetArg(1, "");
        sub.Call();
        Console.WriteLine("BAWEBEXECNET replied: " + sub.GetArg(1));

        // Iconv turns external text into the internal form and Oconv turns it back.
        string day = NetObjects.Iconv("25/12/2026", "D4/");
        Console.WriteLine("Iconv 25/12/2026 D4/ = " + day + ", Oconv back = " + NetObjects.Oconv(day, "D4/"));
        // MD2 scales by two decimal places, so "12.34" becomes "1234" and "1234" prints as
        // "12.34".
        Console.WriteLine("Iconv 12.34 MD2 = " + NetObjects.Iconv("12.34", "MD2") + ", Oconv 1234 MD2 = " + NetObjects.Oconv("1234", "MD2"));

        // Removes the record written above.
        file.DeleteRecord("2001");
        NetObjects.CloseSession(session);
    }
}
