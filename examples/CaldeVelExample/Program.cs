// Connects to the running database (stubs/MVServer, CaldeVel's protocol on 127.0.0.1:3471) and shows CaldeVel's jobs.
using System;
using CaldeVel;

class Program
{
    static void Main()
    {
        var db = new connDatabase();
        // open takes host, port, account, user and password and returns a status code instead of
        // throwing; the tests compare it with connDatabase constants such as
        // kDatabase_InvalidCredentials.
        int status = db.open("127.0.0.1", 3471, "DEMO", "demo", "demo");
        Console.WriteLine("open: " + status + ", connected " + db.isConnected() + ", licence expired " + db.isExpired());
        connEnvironment environment = db.getEnvironment();
        Console.WriteLine("server date " + environment.getServerDate() + " " + environment.getServerTime() + ", trial " + environment.IsTrialVersion() + ", user " + environment.getServerUserNumber());

        // call takes the subroutine name and an argument array and returns the arguments after the
        // call, so the subroutine's output is read from element 1, passed in as "".
        string[] reply = db.call("BAWEBEXECNET", new[] { "<screenData><req><item>B7</item></req></screenData>", "" });
        Console.WriteLine("BAWEBEXECNET replied: " + reply[1]);

        connTable master = db.getTable("MASTER");
        connItem item = master.createItem();
        item["ID"].setValue("B7");
        item["DESCRIPTION"].setValue("Second item");
        item["AMOUNT"].setValue("2550");
        Console.WriteLine("write B7: " + master.setItem(item));
        connItem back = master.getItem("B7");
        Console.WriteLine("read B7: " + back["DESCRIPTION"].getValue() + ", " + back["AMOUNT"].getValue());

        // The arguments are file, selection, sort and field list; BY.DSND returns rows in
        // descending AMOUNT order.
        connRecordset rows = db.select("MASTER", "AMOUNT > \"500\"", "BY.DSND AMOUNT", "ID DESCRIPTION AMOUNT");
        Console.WriteLine("select: " + rows.getRecordCount() + " rows");
        // getRecord gives the current row, starting at the first, and moveNext returns false once
        // past the last.
        do
        {
            connRecord row = rows.getRecord();
            Console.WriteLine("  " + row.getField("ID").getValue() + " " + row.getField("DESCRIPTION").getValue() + " " + row.getField("AMOUNT").getValue());
        } while (rows.moveNext());

        connTransStatus transaction = db.BeginTransaction();
        Console.WriteLine("transaction " + transaction.TransactionId + " begun: " + transaction.TransactionSuccess);
        Console.WriteLine("delete B7: " + master.DeleteItem(master.getItem("B7")));
        db.Commit(transaction);
        // getItem on a key with no record still returns an item, marked IsNew, which shows the
        // committed delete.
        Console.WriteLine("after commit, B7 is new: " + master.getItem("B7").IsNew);

        // While the licence reports expired, getTable throws for any table but MASTER.
        try { db.getTable("CUSTOMERS"); }
        catch (Exception e) { Console.WriteLine("CUSTOMERS: " + e.Message); }
        db.close();
    }
}
