using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using CaldeVel;
using Xunit;

public class connDatabaseTests : IClassFixture<MVServerFixture>
{
    /// <summary>
    /// Does not check the status open returns; tests that care assert isConnected or compare the
    /// status themselves.
    /// </summary>
    static connDatabase Open(string password = "demo")
    {
        var db = new connDatabase();
        db.open("127.0.0.1", 3471, "DEMO", "demo", password);
        return db;
    }

    /// <summary>
    /// Asserts that setItem returned true, so a failed write fails the calling test at once.
    /// </summary>
    static void WriteMaster(connTable master, string id, string description, string amount)
    {
        connItem item = master.createItem();
        item["ID"].setValue(id);
        item["DESCRIPTION"].setValue(description);
        item["AMOUNT"].setValue(amount);
        Assert.True(master.setItem(item));
    }

    [Fact]
    public void OpenChecksCredentialsAndCloseEndsTheConnection()
    {
        connDatabase db = Open();
        Assert.True(db.isConnected());
        // The server reports both an expired licence and a trial version, and later tests rely on
        // the first.
        Assert.True(db.isExpired());
        Assert.True(db.getEnvironment().IsTrialVersion());
        Assert.Equal("127.0.0.1", db.Host);
        Assert.Equal(3471, db.Port);
        Assert.Equal("DEMO", db.DataBaseName);
        Assert.Equal("demo", db.User);
        Assert.True(db.close());
        Assert.False(db.isConnected());

        var refused = new connDatabase();
        // A refused logon returns kDatabase_InvalidCredentials and leaves the object unconnected.
        Assert.Equal(connDatabase.kDatabase_InvalidCredentials, refused.open("127.0.0.1", 3471, "DEMO", "demo", "wrong"));
        Assert.False(refused.isConnected());
    }

    /// <summary>
    /// A server on a port of its own for a number of connections: each gets the greeting, if any,
    /// then the reply, if any, to the first line it sends, and is closed once the client closes it.
    /// </summary>
    static int Serving(int connections, string greeting, string reply)
    {
        // Port 0 lets the system choose a free port, which is read back from LocalEndpoint and
        // returned.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        // Runs in the background so the caller can connect; connections are accepted one after
        // another, never in parallel.
        Task.Run(() =>
        {
            for (int i = 0; i < connections; i++)
                using (TcpClient client = listener.AcceptTcpClient())
                {
                    var stream = client.GetStream();
                    var writer = new StreamWriter(stream, Encoding.Default) { AutoFlush = true, NewLine = "\n" };
                    if (greeting != null) writer.WriteLine(greeting);
                    // With no reply, disposing the client closes the connection straight after the
                    // greeting.
                    if (reply == null) continue;
                    var reader = new StreamReader(stream, Encoding.Default);
                    reader.ReadLine();
                    writer.WriteLine(reply);
                    // Reads until the client closes, so this side never closes a connection the
                    // client is still using.
                    while (reader.ReadLine() != null) { }
                }
            // Stops listening once the last connection is served, so later connects are refused.
            listener.Stop();
        });
        return ((IPEndPoint)listener.LocalEndpoint).Port;
    }

    [Fact]
    public void OpenFailsOnAReplyWithoutReasonAndRetriesTelnetOnNewConnections()
    {
        // Wait bounds the whole test at 30 seconds: if open hangs, Wait returns false and the
        // assert fails instead of blocking.
        Assert.True(Task.Run(() =>
        {
            // The greeting is accepted, but "!!HUH¡¡" carries no reason, and open answers with
            // kDatabase_SocketError.
            Assert.Equal(connDatabase.kDatabase_SocketError, new connDatabase().open("127.0.0.1", Serving(1, "!!OK\u00a1\u00a1", "!!HUH\u00a1\u00a1"), "DEMO", "demo", "demo"));
            // Each telnet attempt gets a new connection, which this server closes before its login prompt.
            Assert.Equal(connDatabase.kDatabase_WrongTelnet, new connDatabase().open("127.0.0.1", Serving(5, null, null), "DEMO", "demo", "demo", "", "tuser", "tpass"));
        }).Wait(30000));
    }

    [Fact]
    public void ExpiredLicenceOpensOnlyMasterButCallsWork()
    {
        connDatabase db = Open();
        // With the licence expired, opening any table other than MASTER throws a plain Exception
        // with this message.
        Assert.Equal("The trial period has been expired", Assert.Throws<Exception>(() => db.getTable("CUSTOMERS")).Message);
        string[] reply = db.call("BAWEBEXECNET", new[] { "<screenData><req><code>X9</code></req></screenData>", "" });
        Assert.Contains("\"code\":\"X9\"", reply[1]);
        // With a single string argument, call returns a string, and "-1" for an uncataloged
        // subroutine.
        Assert.Equal("-1", db.call("NOSUCHSUB", ""));
        db.close();
    }

    [Fact]
    public void MasterItemWritesReadsAndDeletes()
    {
        connDatabase db = Open();
        connTable master = db.getTable("MASTER");
        // A key cut from a new GUID keeps reruns from meeting records left by earlier runs.
        string id = "W" + Guid.NewGuid().ToString("N").Substring(0, 8);
        WriteMaster(master, id, "Widget", "1999");
        connItem back = master.getItem(id);
        Assert.False(back.IsNew);
        Assert.Equal("Widget", back["DESCRIPTION"].getValue());
        Assert.Equal("1999", back["AMOUNT"].getValue());
        Assert.Equal(1.123456789012345, back["AMOUNT"].toDouble("1.123456789012345"));

        connDatabase other = Open();
        connTable theirs = other.getTable("MASTER");
        // getItem with true locks the record for this connection, so the second connection's ReadU
        // fails, sets isLocked and cannot Write.
        Assert.False(master.getItem(id, true).IsNew);
        Assert.False(theirs.ReadU(id));
        Assert.True(theirs.isLocked);
        Assert.False(theirs.Write(id, "Mallory"));
        // release frees the lock taken above.
        master.getItem(id).release();

        // The item's own key is deleted, not the table's current record.
        connItem widget = master.getItem(id);
        WriteMaster(master, id + "B", "Other", "1");
        // Reading the second record makes it the table's current one, which the delete below must
        // ignore.
        master.getItem(id + "B");
        Assert.True(master.DeleteItem(widget));
        Assert.True(master.getItem(id).IsNew);
        Assert.False(master.getItem(id + "B").IsNew);
        master.DeleteItem(master.getItem(id + "B"));
        db.close();
        other.close();
    }

    [Fact]
    public void RecordsetFiltersSortsAndPages()
    {
        connDatabase db = Open();
        connTable master = db.getTable("MASTER");
        // Amounts 70001 to 70005 all pass the selection below.
        for (int i = 1; i <= 5; i++)
            WriteMaster(master, "P" + i, "Page " + i, (70000 + i).ToString());
        // The trailing 2 does not cap the count or the walk: all five rows are counted and visited
        // in descending order.
        connRecordset rows = db.select("MASTER", "AMOUNT > \"70000\"", "BY.DSND AMOUNT", "ID AMOUNT", 2);
        Assert.Equal(5, rows.getRecordCount());
        string seen = "";
        do seen += rows.getRecord().getField("ID").getValue() + " ";
        while (rows.moveNext());
        Assert.Equal("P5 P4 P3 P2 P1 ", seen);
        // Spaces around the field list leave the result unchanged.
        Assert.Equal(5, db.select("MASTER", "AMOUNT > \"70000\"", "BY.DSND AMOUNT", " ID AMOUNT ", 2).getRecordCount());
        for (int i = 1; i <= 5; i++)
            master.DeleteItem(master.getItem("P" + i));
        db.close();
    }

    [Fact]
    public void TransactionRollsBackOrCommits()
    {
        connDatabase db = Open();
        connTable master = db.getTable("MASTER");
        connTransStatus transaction = db.BeginTransaction();
        Assert.True(transaction.TransactionSuccess);
        WriteMaster(master, "TX1", "Undone", "1");
        // RollBack undoes the write made inside the transaction, so TX1 reads back as new.
        db.RollBack(transaction);
        Assert.True(master.getItem("TX1").IsNew);

        transaction = db.BeginTransaction();
        WriteMaster(master, "TX2", "Kept", "2");
        // Commit keeps TX2, which is then deleted so the next run starts clean.
        db.Commit(transaction);
        Assert.Equal("Kept", master.getItem("TX2")["DESCRIPTION"].getValue());
        master.DeleteItem(master.getItem("TX2"));
        db.close();
    }
}
