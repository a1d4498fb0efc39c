/*
 * Represents one server file reached through a shared MessageController, turning each file
 * operation into a request message. The constructor opens the file using the lock and release
 * strategies copied from NetSession's static settings. Read methods send the file name, the record
 * id, the three strategies and an optional field selector, then store the outcome on the instance
 * in RecordID, Record, RecordString, FileStatus and RecordLocked. Overloads without a record id
 * reuse the stored RecordID, so a typical cycle is Read, change Record, then Write(). Status "0"
 * means success throughout, and "2" from a read marks the record as locked.
 */
using System;
namespace NoDotNet
{
    public class NetFile
    {
        string name;
        int type;
        int status;
        bool fileOpen = false;
        public bool RecordLocked = false;
        /// <summary>
        /// Shared with the NetSession that made this file, so every file, list and subroutine of
        /// one session uses the same connection.
        /// </summary>
        MessageController msg;
        /// <summary>
        /// Holds the last successfully read record; a read that fails leaves it as it was.
        /// </summary>
        private NetDynArray record;
        private string recordId;
        public string FileName { get { return name; } set { name = value; } }
        public int FileStatus { get { return status; } set { status = value; } }
        public int FileType { get { return type; } set { type = value; } }
        public bool IsFileOpen { get { return fileOpen; } set { fileOpen = value; } }
        public NetDynArray Record { get { return record; } set { record = value; } }
        public string RecordID { get { return recordId; } set { recordId = value; } }
        public string RecordString { get; set; }
        /// <summary>
        /// The three strategies are copied from NetSession's statics when the file is built; later
        /// changes to those statics do not reach this instance.
        /// </summary>
        public int NetFileLockStrategy { get; set; }
        public int NetFileReleaseStrategy { get; set; }
        public int NetFileBlockingStrategy { get; set; }
        /// <summary>
        /// Sends OpenFile with the name, lock strategy and release strategy. A status other than
        /// "0" throws NetFileException, which NetSession.CreateNetFile rethrows as an invalid-name
        /// error.
        /// </summary>
        public NetFile(string fileName, MessageController nMsg)
        {
            // Starts from an empty record, so Write() has a value to send even before any read.
            record = new NetDynArray("");
            NetFileLockStrategy = NetSession.LockStrategy;
            NetFileReleaseStrategy = NetSession.ReleaseStrategy;
            NetFileBlockingStrategy = NetSession.BlockingStrategy;
            msg = nMsg;
            string[] message = new string[3];
            this.FileName = fileName;
            this.IsFileOpen = false;
            message[0] = fileName; message[1] = NetFileLockStrategy.ToString(); message[2] = NetFileReleaseStrategy.ToString();
            string[] result = this.msg.SendMessage(NetSession.MessageType.OpenFile, message);
            if (result[0] != "0")
            {
                throw new NetFileException();
            }
            else
            {
                this.IsFileOpen = true;
            }
              
        }
        /// <summary>
        /// Sends the same OpenFile request as the constructor, for example after Close. Unlike the
        /// constructor, a refusal here throws a plain Exception.
        /// </summary>
        public void Open()
        {
            string[] message = new string[3]; message[0] = FileName; message[1] = NetFileLockStrategy.ToString(); message[2] = NetFileReleaseStrategy.ToString();
            string[] result = this.msg.SendMessage(NetSession.MessageType.OpenFile, message);
            if (result[0] != "0")
            {
                throw new Exception();
            }
            else
            {
                this.IsFileOpen = true;
            }
        }
        /// <summary>
        /// Reads each id with its own request. An exception for one id, including the file being
        /// closed, stores an empty array with RecordStatus 1, and the loop goes on. Each Read also
        /// overwrites RecordID and Record, so afterwards they hold the last id read.
        /// </summary>
        public NetDataSet ReadRecords(string[] recordIds)
        {
            
            NetDataSet records = new NetDataSet();
            foreach (string rId in recordIds)
            {
                try
                {
                    
                    NetDynArray nDyn = this.Read(rId);
                    records.Add(rId, nDyn);
                    // Read has just set FileStatus from the reply's status, so a locked record is
                    // stored with status 2 and an empty array.
                    records[rId].RecordStatus = FileStatus;
                }
                catch(Exception ex)
                {
                    NetDynArray nDyn = new NetDynArray();
                    records.Add(rId, nDyn);
                    records[rId].RecordStatus = 1;
                }
            }
            return records;
        }

        /// <summary>
        /// Same per-id loop as the id-only overload, but reads only the listed field numbers of
        /// each record.
        /// </summary>
        public NetDataSet ReadRecords(string[] recordIds, int[] fieldNumbers)
        {

            NetDataSet records = new NetDataSet();
            foreach (string rId in recordIds)
            {
                try
                {
                    NetDynArray nDyn = this.ReadFields(rId, fieldNumbers);
                    records.Add(rId, nDyn);
                    records[rId].RecordStatus = FileStatus;
                }
                catch(Exception ex)
                {
                    NetDynArray nDyn = new NetDynArray();
                    records.Add(rId, nDyn);
                    records[rId].RecordStatus = 1;
                }
            }
            return records;
        }

        /// <summary>
        /// Same per-id loop, but reads only the named fields of each record.
        /// </summary>
        public NetDataSet ReadRecords(string[] recordIds, string[] fieldNames)
        {
            NetDataSet records = new NetDataSet();
            foreach (string rId in recordIds)
            {
                try
                {
                    NetDynArray nDyn = this.ReadNamedFields(rId, fieldNames);
                    records.Add(rId, nDyn);
                    records[rId].RecordStatus = FileStatus;
                }
                catch(Exception ex)
                {
                    NetDynArray nDyn = new NetDynArray();
                    records.Add(rId, nDyn);
                    records[rId].RecordStatus = 1;
                }
            }
            return records;
        }
        /// <summary>
        /// Uses the RecordID left by the last read or assignment.
        /// </summary>
        public NetDynArray ReadNamedField(string fieldName)
        {
            return this.ReadNamedField(this.recordId, fieldName);
        }
        /// <summary>
        /// Throws when IsFileOpen is false. On status "0", Record and RecordString take the
        /// returned text, and a separate NetDynArray built from the same text is returned, so
        /// editing the returned value does not change Record.
        /// </summary>
        public NetDynArray ReadNamedField(string recordId, string fieldName)
        {
            if (!fileOpen)
            {
                throw new NetFileException("File is Closed");
            }
            string[] message = new string[6];
            this.RecordID = recordId;
            message[0] = this.FileName;
            message[1] = this.RecordID;
            message[2] = NetFileLockStrategy.ToString();
            message[3] = NetFileReleaseStrategy.ToString();
            message[4] = NetFileBlockingStrategy.ToString();
            message[5] = fieldName;
            // message[5] is the selector; the five entries before it follow the same order in
            // every read request.
            string[] result = this.msg.SendMessage(NetSession.MessageType.ReadNamedField, message);
            RecordString = "";
            RecordLocked = false;
            // Prefixing "0" lets an empty status parse as 0: "2" becomes "02", which is 2, and ""
            // becomes "0". A status that is not all digits throws FormatException.
            FileStatus = Convert.ToInt32("0" + result[0]);
            if (result[0] == "0")
            {
                RecordString = result[1];
                this.Record = new NetDynArray(result[1]);
                return new NetDynArray(result[1]);
            }
            else
            {
                // Status 2 means the record is locked; other non-zero statuses show only in
                // FileStatus.
                if (result[0] == "2")
                {
                    RecordLocked = true;
                }
                return new NetDynArray("");
            }
        }

        public NetDynArray ReadNamedFields(string[] fieldNames)
        {
            return this.ReadNamedFields(this.recordId, fieldNames);
        }
        /// <summary>
        /// Field names are joined with "|"; for example, {"NAME","CITY"} is sent as "NAME|CITY".
        /// The reply is handled as in ReadNamedField.
        /// </summary>
        public NetDynArray ReadNamedFields(string recordId, string[] fieldNames)
        {
            if (!fileOpen)
            {
                throw new NetFileException("File is Closed");
            }
            string[] message = new string[6];
            this.RecordID = recordId;
            message[0] = this.FileName;
            message[1] = this.RecordID;
            message[2] = NetFileLockStrategy.ToString();
            message[3] = NetFileReleaseStrategy.ToString();
            message[4] = NetFileBlockingStrategy.ToString();
            message[5] = string.Join("|", fieldNames);
            string[] result = this.msg.SendMessage(NetSession.MessageType.ReadNamedFields, message);
            RecordString = "";
            RecordLocked = false;
            FileStatus = Convert.ToInt32("0" + result[0]);

            if (result[0] == "0")
            {
                RecordString = result[1];
                this.Record = new NetDynArray(result[1]);
                return new NetDynArray(result[1]);
            }
            else
            {
                if (result[0] == "2")
                {
                    RecordLocked = true;
                }
                return new NetDynArray("");
            }

        }
        public NetDynArray ReadFields(int[] fieldNumbers)
        {
            return this.ReadFields(this.recordId, fieldNumbers);
        }
        /// <summary>
        /// Field numbers are joined with commas; for example, {1,4,7} is sent as "1,4,7".
        /// </summary>
        public NetDynArray ReadFields(string recordId, int[] fieldNumbers)
        {
            if (!fileOpen)
            {
                throw new NetFileException("File is Closed");
            }
            string[] message = new string[6];
            this.RecordID = recordId;
            message[0] = this.FileName;
            message[1] = this.RecordID;
            message[2] = NetFileLockStrategy.ToString();
            message[3] = NetFileReleaseStrategy.ToString();
            message[4] = NetFileBlockingStrategy.ToString();
            message[5] = String.Join(",", fieldNumbers);
            string[] result = this.msg.SendMessage(NetSession.MessageType.ReadFields, message);
            RecordString = "";
            RecordLocked = false;
            FileStatus = Convert.ToInt32("0" + result[0]);
            if (result[0] == "0")
            {
                RecordString = result[1];
                this.Record = new NetDynArray(result[1]);
                return new NetDynArray(result[1]);
            }
            else
            {
                if (result[0] == "2")
                {
                    RecordLocked = true;
                }
                return new NetDynArray("");
            }
        }

        public NetDynArray ReadField(int fieldNumber)
        {
            return this.ReadField(this.recordId, fieldNumber);
        }
        /// <summary>
        /// Reads a single field by number, with the same status handling as the other reads.
        /// </summary>
        public NetDynArray ReadField(string recordId, int fieldNumber)
        {
            if (!fileOpen)
            {
                throw new NetFileException("File is Closed");
            }
            string[] message = new string[6];
            this.RecordID = recordId;
            message[0] = this.FileName;
            message[1] = this.RecordID;
            message[2] = NetFileLockStrategy.ToString();
            message[3] = NetFileReleaseStrategy.ToString();
            message[4] = NetFileBlockingStrategy.ToString();
            message[5] = fieldNumber.ToString();
            string[] result = this.msg.SendMessage(NetSession.MessageType.ReadField, message);
            RecordString = "";
            RecordLocked = false;
            FileStatus = Convert.ToInt32("0" + result[0]);
            if (result[0] == "0")
            {
                RecordString = result[1];
                this.Record = new NetDynArray(result[1]);
                return new NetDynArray(result[1]);
            }
            else
            {
                if (result[0] == "2")
                {
                    RecordLocked = true;
                }
                return new NetDynArray("");
            }
        }
        /// <summary>
        /// Sets RecordID before reading, so later id-less calls such as Write() and DeleteRecord()
        /// act on this record.
        /// </summary>
        public NetDynArray Read(string recordId)
        {
            this.RecordID = recordId;
            return this.Read();
        }
        /// <summary>
        /// Reads the whole record named by RecordID. The request has no selector, only the five
        /// common entries.
        /// </summary>
        public NetDynArray Read()
        {
            if (!fileOpen)
            {
                throw new NetFileException("File is Closed");
            }
            string[] message = new string[5];
            message[0] = this.FileName; message[1] = this.RecordID;
            message[2] = NetFileLockStrategy.ToString();
            message[3] = NetFileReleaseStrategy.ToString();
            message[4] = NetFileBlockingStrategy.ToString();

            string[] result = this.msg.SendMessage(NetSession.MessageType.ReadRecord, message);
            RecordString = "";
            RecordLocked = false;
            FileStatus = Convert.ToInt32("0" + result[0]);
            if (result[0] == "0")
            {
                RecordString = result[1];
                this.Record = new NetDynArray(result[1]);
                return new NetDynArray(result[1]);
            }
            else
            {
                if (result[0] == "2")
                {
                    RecordLocked = true;
                }
                return new NetDynArray("");
            }

        }
        /// <summary>
        /// Throws when the file is closed; the server's reply is not checked.
        /// </summary>
        public void ClearFile()
        {
            if (!fileOpen)
            {
                throw new NetFileException("File is Closed");
            }
            string[] message = new string[1];
            message[0] = this.FileName;
            string[] result = this.msg.SendMessage(NetSession.MessageType.ClearFile, message);
            
        }
        /// <summary>
        /// Marks the file closed whatever the reply says; after that, the reads throw until Open
        /// succeeds.
        /// </summary>
        public void Close()
        {
            string[] message = new string[1];
            message[0] = this.FileName;
            string[] result = this.msg.SendMessage(NetSession.MessageType.CloseFile, message);
            this.IsFileOpen = false;

        }
        public void DeleteRecord()
        {
            this.DeleteRecord(this.RecordID);
        }
        /// <summary>
        /// Sent without checking IsFileOpen or the reply; Record and RecordID stay as they were.
        /// </summary>
        public void DeleteRecord(string recordId)
        {
            string[] message = new string[2];
            message[0] = this.FileName;
            message[1] = recordId;
            string[] result = this.msg.SendMessage(NetSession.MessageType.DeleteRecord, message);
      
        }
        public bool IsRecordLocked()
        {
            return this.IsRecordLocked(this.recordId);
        }
        /// <summary>
        /// Any status other than "0" counts as locked, so an error reply also returns true.
        /// </summary>
        public bool IsRecordLocked(string recordId)
        {
            string[] message = new string[2];
            message[0] = this.FileName;
            message[1] = recordId;
            string[] result = this.msg.SendMessage(NetSession.MessageType.IsRecordLocked, message);
            if (result[0] == "0")
            {
                return false;
            }
            else return true;

        }
        /// <summary>
        /// LockFile and UnLockFile send only the file name and ignore the reply.
        /// </summary>
        public void LockFile()
        {
            string[] message = new string[1];
            message[0] = this.FileName;
            string[] result = this.msg.SendMessage(NetSession.MessageType.LockFile, message);
        }
        public void UnLockFile()
        {
            string[] message = new string[1];
            message[0] = this.FileName;
            string[] result = this.msg.SendMessage(NetSession.MessageType.UnLockFile, message);
        }
        
        /// <summary>
        /// Sends the file name, record id and iTypeId. On "0" it returns result[1] as a dynamic
        /// array, otherwise it throws; Record and RecordID are left unchanged.
        /// </summary>
        public NetDynArray iType(string recordId, string iTypeId)
        {
            string[] message = new string[3];
            message[0] = this.FileName;
            message[1] = recordId;
            message[2] = iTypeId;
            string[] result = this.msg.SendMessage(NetSession.MessageType.iType, message);
            if (result[0] == "0")
            {
                return new NetDynArray(result[1]);
            }
            else throw new NetFileException("Itype Record Not Found");
        }
        public void LockRecord(int lockType)
        {
            this.LockRecord(this.RecordID, lockType);
        }
        /// <summary>
        /// lockType only gates the request: values outside 1 to 2 return at once without sending,
        /// and lockType is not part of the message. A non-zero status throws.
        /// </summary>
        public void LockRecord(string recordId, int lockType)
        {
            if ((lockType < 1) || lockType > 2)
            {
                return;
            }
            string[] message = new string[2];
            message[0] = this.FileName;
            message[1] = recordId;
            string[] result = this.msg.SendMessage(NetSession.MessageType.LockRecord, message);
            if (result[0] != "0")
            {
                throw new NetFileException("This record is already locked");
            }
        }
        public void UnLockRecord(int lockType)
        {
            this.UnLockRecord(this.RecordID, lockType);
        }
        /// <summary>
        /// Uses the same gate on lockType as LockRecord; the reply is ignored.
        /// </summary>
        public void UnLockRecord(string recordId, int lockType)
        {
            if ((lockType < 1) || lockType > 2)
            {
                return;
            }
            string[] message = new string[2];
            message[0] = this.FileName;
            message[1] = recordId;
            string[] result = this.msg.SendMessage(NetSession.MessageType.UnLockRecord, message);
            
        }
        /// <summary>
        /// Writes Record under RecordID, both normally left by the last read.
        /// </summary>
        public void Write()
        {
            this.Write(this.RecordID);
        }

        public void Write(string recordId)
        {
            this.Write(recordId, this.Record.StringValue);
        }
        public void Write(string recordId, NetDynArray record)
        {
            this.Write(recordId, record.StringValue);
        }
        /// <summary>
        /// All Write overloads end here. SendMessage turns char 255 in the record into char 254
        /// before sending, and a non-zero status throws NetFileException.
        /// </summary>
        public void Write(string recordId, string record)
        {
            string[] message = new string[3];
            message[0] = this.FileName;
            message[1] = recordId;
            message[2] = record;
            string[] result = this.msg.SendMessage(NetSession.MessageType.Write, message);
            if (result[0] != "0")
            {
                throw new NetFileException("Record not written");
            }
        }
    }
}
