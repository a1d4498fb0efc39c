using System;
using CaldeVel;
using Xunit;

public class connDatabaseTests : IClassFixture<MVServerFixture>
{
    static connDatabase Open(string password = "demo")
    {
        var db = new connDatabase();
        db.open("127.0.0.1", 3471, "DEMO", "demo", password);
        return db;
    }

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
        Assert.True(db.isExpired());
        Assert.True(db.getEnvironment().IsTrialVersion());
        Assert.True(db.close());
        Assert.False(db.isConnected());

        var refused = new connDatabase();
        Assert.Equal(connDatabase.kDatabase_InvalidCredentials, refused.open("127.0.0.1", 3471, "DEMO", "demo", "wrong"));
        Assert.False(refused.isConnected());
    }

    [Fact]
    public void ExpiredLicenceOpensOnlyMasterButCallsWork()
    {
        connDatabase db = Open();
        Assert.Equal("The trial period has been expired", Assert.Throws<Exception>(() => db.getTable("CUSTOMERS")).Message);
        string[] reply = db.call("BAWEBEXECNET", new[] { "<screenData><req><code>X9</code></req></screenData>", "" });
        Assert.Contains("\"code\":\"X9\"", reply[1]);
        Assert.Equal("-1", db.call("NOSUCHSUB", ""));
        db.close();
    }

    [Fact]
    public void MasterItemWritesReadsAndDeletes()
    {
        connDatabase db = Open();
        connTable master = db.getTable("MASTER");
        string id = "W" + Guid.NewGuid().ToString("N").Substring(0, 8);
        WriteMaster(master, id, "Widget", "1999");
        connItem back = master.getItem(id);
        Assert.False(back.IsNew);
        Assert.Equal("Widget", back["DESCRIPTION"].getValue());
        Assert.Equal("1999", back["AMOUNT"].getValue());

        connDatabase other = Open();
        connTable theirs = other.getTable("MASTER");
        Assert.False(master.getItem(id, true).IsNew);
        Assert.False(theirs.ReadU(id));
        Assert.True(theirs.isLocked);
        master.getItem(id).release();

        Assert.True(master.DeleteItem(master.getItem(id)));
        Assert.True(master.getItem(id).IsNew);
        db.close();
        other.close();
    }

    [Fact]
    public void RecordsetFiltersSortsAndPages()
    {
        connDatabase db = Open();
        connTable master = db.getTable("MASTER");
        for (int i = 1; i <= 5; i++)
            WriteMaster(master, "P" + i, "Page " + i, (70000 + i).ToString());
        connRecordset rows = db.select("MASTER", "AMOUNT > \"70000\"", "BY.DSND AMOUNT", "ID AMOUNT", 2);
        Assert.Equal(5, rows.getRecordCount());
        string seen = "";
        do seen += rows.getRecord().getField("ID").getValue() + " ";
        while (rows.moveNext());
        Assert.Equal("P5 P4 P3 P2 P1 ", seen);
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
        db.RollBack(transaction);
        Assert.True(master.getItem("TX1").IsNew);

        transaction = db.BeginTransaction();
        WriteMaster(master, "TX2", "Kept", "2");
        db.Commit(transaction);
        Assert.Equal("Kept", master.getItem("TX2")["DESCRIPTION"].getValue());
        master.DeleteItem(master.getItem("TX2"));
        db.close();
    }
}
