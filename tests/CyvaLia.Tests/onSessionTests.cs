/*
 * Tests CyvaLia's onSession against the running database, where every outcome is read from return
 * codes and messages, not from exceptions. Open sets the credentials before OpenSession and does
 * no checking, so each test asserts what it expects.
 */
using CyvaLia;
using Xunit;

public class onSessionTests : IClassFixture<MVServerFixture>
{
    static onSession Open(string password, string account = "DEMO")
    {
        var session = new onSession();
        session.setUsername("demo");
        session.setPassword(password);
        session.OpenSession("127.0.0.1", account);
        return session;
    }

    [Fact]
    public void OpenSessionReportsItsOutcomeInReturnCodes()
    {
        onSession good = Open("demo");
        // "00000" means the session opened, and CloseSession makes isActive false.
        Assert.Equal("00000", good.getReturnCode());
        Assert.True(good.isActive());
        good.CloseSession();
        Assert.False(good.isActive());

        onSession wrong = Open("wrong");
        // A bad password gives "00001" with a message, and the session stays inactive.
        Assert.Equal("00001", wrong.getReturnCode());
        Assert.Equal("Invalid user name or password", wrong.getReturnErrmsg());
        Assert.False(wrong.isActive());

        onSession noAccount = Open("demo", "NOSUCH");
        // An unknown account gives "99995" and names the account in the message.
        Assert.Equal("99995", noAccount.getReturnCode());
        Assert.Equal("Invalid account:NOSUCH", noAccount.getReturnErrmsg());
    }

    [Fact]
    public void SubroutineCallHandsBackTheReplyOrTheError()
    {
        onSession session = Open("demo");
        onSession.Subroutine sub = session.InitSubroutine("BAWEBEXECNET", 2);
        sub.SetArg(0, "<screenData><req><customer>1002</customer></req></screenData>");
        sub.SetArg(1, "");
        sub.Call();
        Assert.Equal("00000", session.getReturnCode());
        Assert.Contains("\"customer\":\"1002\"", sub.GetArg(1));

        // An uncataloged subroutine does not throw; the failure shows only in the session's return
        // code and message.
        session.InitSubroutine("NOSUCHSUB", 2).Call();
        Assert.Equal("00001", session.getReturnCode());
        Assert.StartsWith("Subroutine not cataloged", session.getReturnErrmsg());
        session.CloseSession();
    }
}
