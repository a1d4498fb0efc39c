/*
 * Tests NoDotNet against the running database: logon, subroutines, commands with paged output and
 * prompts, XML listings, file reads and locks across two sessions, select lists, and Iconv/Oconv.
 * Two tests use one-off TCP servers that send fixed bytes to MessageController, checking how
 * replies are cut and how closed connections fail. Records written here carry unique keys and are
 * deleted in the same test.
 */
using System;
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using NoDotNet;
using Xunit;

public class NoDotNetTests : IClassFixture<MVServerFixture>
{
    /// <summary>
    /// The attribute mark that joins fields in the records read and written below.
    /// </summary>
    const char AM = (char)254;

    /// <summary>
    /// "netbasic" is the default session type; a "qm" session fails to open below.
    /// </summary>
    static NetSession Open(string password = "demo", string account = "DEMO", string type = "netbasic")
    {
        return NetObjects.OpenSession("127.0.0.1", "demo", password, account, type);
    }

    [Fact]
    public void LogonChecksPasswordAndAccount()
    {
        NetSession session = Open();
        Assert.True(session.IsActive);
        // After Close, the same object can Open again and become active.
        session.Close();
        session.Open();
        Assert.True(session.IsActive);
        Assert.True(session.HeatBeat());
        session.Close();
        // Logon failures throw NetSessionException carrying the server's message.
        Assert.Equal("Invalid user name or password", Assert.Throws<NetSessionException>(() => Open("wrong")).Message);
        Assert.StartsWith("Invalid Account Setup", Assert.Throws<NetSessionException>(() => Open("demo", "NOSUCH")).Message);
        // A later session logs on to its own host only, not to one an earlier session named.
        Assert.Throws<NetSessionException>(() => new NetSession("127.0.0.1", "DEMO", "demo", "wrong"));
        Assert.Throws<NetSessionException>(() => new NetSession("127.0.0.2", "DEMO", "demo", "demo"));
        // Without the QM client library there is no QM session, and the caller is told.
        Assert.Throws<NetSessionException>(() => Open(type: "qm"));
    }

    /// <summary>A server on a port of its own that answers once with these bytes and closes.</summary>
    static MessageController Answering(string answer)
    {
        // Port 0 lets the system choose a free port for this server.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        Task.Run(() =>
        {
            using (TcpClient client = listener.AcceptTcpClient())
            {
                // ISO-8859-1 maps each character to one byte, so the test text reaches the client
                // byte for byte.
                byte[] data = Encoding.GetEncoding("iso-8859-1").GetBytes(answer);
                client.GetStream().Write(data, 0, data.Length);
            }
            listener.Stop();
        });
        return new MessageController("127.0.0.1", ((IPEndPoint)listener.LocalEndpoint).Port);
    }

    [Fact]
    public void RepliesEndAtTheirLengthAndAClosedConnectionIsAnError()
    {
        // Wait bounds the test at 20 seconds, so a read that never ends fails the assert instead
        // of hanging.
        Assert.True(Task.Run(() =>
        {
            // The trailing "NEXT" lies past the reply's stated length and is not returned.
            Assert.Equal(new[] { "0", "ok" }, Answering("00000000040\u0001okNEXT").GetResponse());
            // A reply that stops short before the connection closes throws SocketException.
            Assert.Throws<SocketException>(() => Answering("00000000").GetResponse());
            // Sending to a server that closes without answering also throws SocketException.
            Assert.Throws<SocketException>(() => Answering("").SendMessage(NetSession.MessageType.HeatBeat, new string[1]));
        }).Wait(20000));
    }

    [Fact]
    public void SubroutineTakesArgumentsAndHandsBackItsReply()
    {
        NetSession session = Open();
        NetSubroutine sub = session.CreateNetSubroutine("BAWEBEXECNET", 2);
        sub.SetArg(0, "<screenData><req><amount>42.50</amount></req></screenData>");
        sub.SetArg(1, "");
        sub.Call();
        Assert.StartsWith("<screenData>", sub.GetArg(1));
        Assert.Contains("\"amount\":\"42.50\"", sub.GetArg(1));

        // An unknown subroutine and a wrong argument count each throw NetSubroutinException with
        // the server's text.
        Assert.StartsWith("Subroutine not cataloged", Assert.Throws<NetSubroutinException>(() => session.CreateNetSubroutine("NOSUCHSUB", 2).Call()).Message);
        Assert.Equal("Invalid no of arguments passed", Assert.Throws<NetSubroutinException>(() => session.CreateNetSubroutine("BAWEBEXECNET", 3).Call()).Message);
        session.Close();
    }

    [Fact]
    public void CommandPagesItsResponseAndTakesAReply()
    {
        NetSession session = Open();
        NetCommand whole = session.CreateNetCommand();
        whole.Command = "LIST CUSTOMERS NAME CITY";
        whole.Execute();
        Assert.Contains("1001 Alice Smith London", whole.Response);

        NetCommand paged = session.CreateNetCommand();
        // With blocks of 16, Execute returns only the first part and leaves the status at
        // CommandInProgress.
        paged.CommandBlockSize = 16;
        paged.Command = whole.Command;
        paged.Execute();
        Assert.Equal((int)NetSession.ClientCommandStatus.CommandInProgress, paged.CommandStatus);
        var text = new StringBuilder(paged.Response);
        // NextBlock runs at least once, since the status after Execute was still in progress, and
        // the joined blocks must equal the unpaged output.
        do
        {
            paged.NextBlock();
            text.Append(paged.Response);
        } while (paged.CommandStatus == (int)NetSession.ClientCommandStatus.CommandInProgress);
        Assert.Equal(whole.Response, text.ToString());

        NetCommand clear = session.CreateNetCommand();
        clear.Command = "CLEAR.FILE CUSTOMERS";
        clear.Execute();
        // The command stops at its prompt, and Reply("N") answers it, so the file is not cleared.
        Assert.Equal((int)NetSession.ClientCommandStatus.CommandInProgress, clear.CommandStatus);
        clear.Reply("N");
        Assert.Equal("File \"CUSTOMERS\" not cleared.", clear.Response);

        NetCommand unknown = session.CreateNetCommand();
        unknown.Command = "FROBNICATE";
        unknown.Execute();
        // An unknown verb sets SystemReturnCode to 1 rather than throwing.
        Assert.Equal(1, unknown.SystemReturnCode);

        NetXML xml = session.CreateNetXML();
        xml.GenerateXML("LIST CUSTOMERS NAME");
        var doc = new XmlDocument();
        doc.LoadXml(xml.XMLString);
        // The XML has a ROOT element with one element per record, named after the file, with the
        // key in _ID and each field as an attribute.
        Assert.Equal("Alice Smith", doc.SelectSingleNode("/ROOT/CUSTOMERS[@_ID='1001']/@NAME").Value);
        session.Close();
    }

    [Fact]
    public void FileWritesReadsLocksAndDeletes()
    {
        NetSession session = Open();
        NetSession other = Open();
        NetFile file = session.CreateNetFile("CUSTOMERS");
        string id = "T" + Guid.NewGuid().ToString("N");
        file.Write(id, "Eve Stone" + AM + "Hull" + AM + "700");
        Assert.Equal("Hull", file.ReadField(id, 2).StringValue);
        Assert.Equal("Eve Stone" + AM + "700", file.ReadFields(id, new[] { 1, 3 }).StringValue);
        Assert.Equal("Hull" + AM + "Eve Stone", file.ReadNamedFields(id, new[] { "CITY", "NAME" }).StringValue);
        // iType evaluates the LABEL dictionary entry, which joins the name and city fields.
        Assert.Equal("Eve Stone, Hull", file.iType(id, "LABEL").StringValue);

        file.LockRecord(id, 1);
        NetFile theirs = other.CreateNetFile("CUSTOMERS");
        Assert.True(theirs.IsRecordLocked(id));
        // A read blocked by another session's lock returns "" and sets RecordLocked, without
        // throwing.
        Assert.Equal("", theirs.Read(id).StringValue);
        Assert.True(theirs.RecordLocked);
        Assert.Throws<NetFileException>(() => theirs.LockRecord(id, 1));
        Assert.Throws<NetFileException>(() => theirs.Write(id, "Mallory"));
        file.UnLockRecord(id, 1);
        Assert.False(theirs.IsRecordLocked(id));
        // Once unlocked, the other session reads again and RecordLocked clears.
        Assert.Equal("Hull", theirs.ReadField(id, 2).StringValue);
        Assert.False(theirs.RecordLocked);

        // Each record of a set carries its own read status; positions count from 1 to the last.
        NetDataSet set = file.ReadRecords(new[] { id, "NOSUCH" });
        // Status 0 marks a record that was read and 1 a missing one.
        Assert.Equal(0, set.GetRecordStatus(1));
        Assert.Equal(1, set.GetRecordStatus(2));
        // Both moves succeed on this two-record set.
        Assert.True(set.Relative(1));
        Assert.True(set.Relative(1));

        file.Close();
        file.Open();
        Assert.True(file.IsFileOpen);
        file.DeleteRecord(id);
        // Reading a deleted record returns "" rather than throwing.
        Assert.Equal("", file.Read(id).StringValue);
        // An unknown file throws as soon as it is created.
        Assert.Throws<NetFileException>(() => session.CreateNetFile("NOSUCHFILE"));
        session.Close();
        other.Close();
    }

    [Fact]
    public void SelectListsWalkFormAndSave()
    {
        NetSession session = Open();
        NetSelectList list = session.CreateNetSelectList(2);
        list.Select(session.CreateNetFile("MASTER"));
        Assert.False(list.LastRecordRead);
        Assert.Equal("A1", list.Next());
        // Here MASTER selects a single id, so one Next reaches the end of the list.
        Assert.True(list.LastRecordRead);

        list.FormList(new[] { "1003", "1001" });
        // ReadList returns the formed ids in the order given, joined by attribute marks.
        Assert.Equal("1003" + AM + "1001", list.ReadList().StringValue);

        NetCommand command = session.CreateNetCommand();
        command.Command = "SELECT CUSTOMERS";
        command.Execute();
        Assert.True(command.CommandAtSelected >= 3);
        command.Command = "SAVE.LIST ALLCUST";
        command.Execute();
        // SAVE.LIST stores the list made by SELECT, and GetList loads it again by name.
        list.GetList("ALLCUST");
        Assert.Equal("1001", list.Next());
        session.Close();
    }

    /// <summary>
    /// Each row gives external text, a conversion code and the internal value, and the two must
    /// convert into each other both ways.
    /// </summary>
    [Theory]
    [InlineData("25 Dec 2026", "D", "21544")]
    [InlineData("25/12/26", "D2/", "21544")]
    [InlineData("31/12/1967", "D4/", "0")]
    [InlineData("13:45", "MT", "49500")]
    [InlineData("01:45:30PM", "MTHS", "49530")]
    [InlineData("-12.34", "MD2", "-1234")]
    [InlineData("1,234.50", "MD2,", "123450")]
    public void IconvUndoesOconv(string external, string code, string internalValue)
    {
        Assert.Equal(internalValue, NetObjects.Iconv(external, code));
        Assert.Equal(external, NetObjects.Oconv(internalValue, code));
    }

    [Fact]
    public void DecimalsKeepTheirPointUnderACommaCultureAndFieldTakesLongSeparators()
    {
        CultureInfo culture = CultureInfo.CurrentCulture;
        try
        {
            // de-DE writes a comma as its decimal separator, but Oconv still writes a point.
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            Assert.Equal("123.45", NetObjects.Oconv("12345", "MD2"));
            Assert.Equal("123.45", NetObjects.Oconv("12345", "MR2"));
        }
        finally
        {
            // Restoring the culture in finally keeps the change from leaking into other tests.
            CultureInfo.CurrentCulture = culture;
        }
        // The delimiter may be longer than one character: from piece 2, two pieces are returned
        // with their separator.
        Assert.Equal("b::c", Conversion.FIELD("a::b::c", "::", 2, 2));
    }
}
