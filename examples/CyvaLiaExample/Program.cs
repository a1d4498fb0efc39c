// Connects to the running database (stubs/MVServer on 127.0.0.1:9003) through CyvaLia and calls a subroutine.
using System;
using CyvaLia;

class Program
{
    static void Main()
    {
        Console.WriteLine("CyvaLia version " + About.Version());
        // Credentials are set on the session before OpenSession, which takes only host and
        // account.
        onSession session = new onSession();
        session.setUsername("demo");
        session.setPassword("demo");
        session.OpenSession("127.0.0.1", "DEMO");
        // Outcomes are read from getReturnCode, where "00000" means success.
        Console.WriteLine("Open: " + session.getReturnCode() + " active=" + session.isActive());

        // The count fixes the number of arguments, addressed by zero-based index; after Call,
        // argument 1 holds the reply.
        onSession.Subroutine sub = session.InitSubroutine("BAWEBEXECNET", 2);
        sub.SetArg(0, "<screenData><req><customer>1001</customer></req></screenData>");
        sub.SetArg(1, "");
        sub.Call();
        Console.WriteLine("Call: " + session.getReturnCode() + " reply=" + sub.GetArg(1));
        session.CloseSession();

        onSession wrong = new onSession();
        wrong.setUsername("demo");
        wrong.setPassword("wrong");
        wrong.OpenSession("127.0.0.1", "DEMO");
        // A refused logon gives code "00001" and a text from getReturnErrmsg.
        Console.WriteLine("Wrong password: " + wrong.getReturnCode() + " " + wrong.getReturnErrmsg());
    }
}
