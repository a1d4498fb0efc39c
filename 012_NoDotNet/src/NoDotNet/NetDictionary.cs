/*
 * Gives access to a named dictionary file through a MessageController. Each operation packs its
 * arguments into a string array, sends it with a NetSession.MessageType, and reads the status from
 * result[0], where "0" is success. Read operations keep the last reply in RecordString and Record,
 * and set RecordLocked when the status is "2". The constructor copies the session's lock, release
 * and blocking strategies and opens the file at once; Close and Open toggle IsFileOpen, which the
 * read and clear calls check first. The parameterless overloads act on RecordID, which
 * Read(string) sets.
 */
using System;

namespace NoDotNet
{
	public class NetDictionary
	{
		private MessageController msg;
		public string FileName { get; set; }
		public int FileStatus { get; set; }
		public int FileType { get; set; }
		public bool IsFileOpen { get; set; }
		public bool RecordLocked = false;
		public NetDynArray Record { get; set; }
		public string RecordID { get; set; }
		public string RecordString { get; set; }

		public int NetFileLockStrategy { get; set; }
		public int NetFileReleaseStrategy { get; set; }
		public int NetFileBlockingStrategy { get; set; }
		/// <summary>
		/// Opens straight away and throws a plain Exception if the status is not "0". The open
		/// message carries the bare name, while FileName and every later message use the "DICT."
		/// prefix.
		/// </summary>
		public NetDictionary(string fileName, MessageController nMsg) // Open
		{
			Record = new NetDynArray("");
			// The strategies are copied once here, so later changes to the NetSession values do
			// not affect this instance.
			NetFileLockStrategy = NetSession.LockStrategy;
			NetFileReleaseStrategy = NetSession.ReleaseStrategy;
			NetFileBlockingStrategy = NetSession.BlockingStrategy;
			msg = nMsg;
			string[] msgParams = new string[] { fileName, NetFileLockStrategy.ToString() , NetFileReleaseStrategy.ToString() };
			FileName = "DICT." + fileName;
			IsFileOpen = false;
			string[] result = msg.SendMessage(NetSession.MessageType.OpenDictionary, msgParams);
			if (result[0] != "0")
				throw new Exception();
			IsFileOpen = true;
		}
		public void Open()
		{
			// Recovers the bare name from "DICT.name", dots and all: "DICT.A.B" sends "A.B".
			string[] msgParams = new string[] { FileName.Substring(5), NetFileLockStrategy.ToString(), NetFileReleaseStrategy.ToString() };
			string[] result = msg.SendMessage(NetSession.MessageType.OpenDictionary, msgParams);
			if (result[0] != "0")
				throw new Exception();
			IsFileOpen = true;

		}
		/// <summary>
		/// Uses RecordID, so it reads whichever record Read(string) or a direct assignment set
		/// last.
		/// </summary>
		public NetDynArray ReadNamedField( string fieldName)
		{
			return ReadNamedField(this.RecordID, fieldName);
		}

		/// <summary>
		/// Sends one field name with the current strategies. On "0", Record and the returned array
		/// are separate instances built from the same string, so editing one does not change the
		/// other. On failure, RecordString is emptied but Record keeps its previous contents.
		/// </summary>
		public NetDynArray ReadNamedField(string recordId, string fieldName)
		{
			if (!this.IsFileOpen) 
				throw new NetFileException("File is Closed");

			string[] msgParams = new string[] { this.FileName, recordId, NetFileLockStrategy.ToString() , NetFileReleaseStrategy.ToString() , NetFileBlockingStrategy.ToString() , fieldName};	

			string[] result = msg.SendMessage(NetSession.MessageType.ReadNamedField, msgParams);

			RecordString = "";
			RecordLocked = false;
			if (result[0] == "0")
			{
				RecordString = result[1];
				Record = new NetDynArray( result[1]);
				return new NetDynArray(result[1]);
			}
			else
			{
				// Status "2" marks the record as locked; any other non-zero status just returns an
				// empty array.
				if (result[0] == "2")
					RecordLocked = true;
				return new NetDynArray("");
			}
		}
		public NetDynArray ReadNamedFields( string[] fieldNames)
		{
			return ReadNamedFields(this.RecordID, fieldNames);
		}


		/// <summary>
		/// Joins the names with "|" and sends them under the same ReadNamedField message type, so
		/// {"A","B"} goes out as "A|B". Reply handling matches ReadNamedField.
		/// </summary>
		public NetDynArray ReadNamedFields( string recordId, string[] fieldNames)
		{
			if (!this.IsFileOpen) 
				throw new NetFileException("File is Closed");
			string fields = string.Join("|", fieldNames);
			string[] msgParams = new string[] { this.FileName, recordId, NetFileLockStrategy.ToString() , NetFileReleaseStrategy.ToString() , NetFileBlockingStrategy.ToString() , fields};	

			string[] result = msg.SendMessage(NetSession.MessageType.ReadNamedField, msgParams);

			RecordString = "";
			RecordLocked = false;
			if (result[0] == "0")
			{
				RecordString = result[1];
				Record = new NetDynArray( result[1]);
				return new NetDynArray(result[1]);
			}
			else
			{
				if (result[0] == "2")
					RecordLocked = true;
				return new NetDynArray("");
			}
		}
		public NetDynArray ReadFields( int[] fieldNumbers)
		{
			return ReadFields(this.RecordID, fieldNumbers);
		}

		public NetDynArray ReadFields(string recordId,  int[] fieldNumbers)
		{
			if (!this.IsFileOpen) 
				throw new NetFileException("File is Closed");

			// Field numbers are joined with commas, so {1, 3} is sent as "1,3".
			string[] msgParams = new string[] { this.FileName, recordId, NetFileLockStrategy.ToString() , NetFileReleaseStrategy.ToString() , NetFileBlockingStrategy.ToString() , string.Join(",", fieldNumbers)};	

			string[] result = msg.SendMessage(NetSession.MessageType.ReadFields, msgParams);

			RecordString = "";
			RecordLocked = false;
			if (result[0] == "0")
			{
				RecordString = result[1];
				Record = new NetDynArray( result[1]);
				return new NetDynArray(result[1]);
			}
			else
			{
				if (result[0] == "2")
					RecordLocked = true;
				return new NetDynArray("");
			}
		}
		public NetDynArray ReadField( int fieldNumber)
		{
			return ReadField(this.RecordID, fieldNumber);
		}

		public NetDynArray ReadField(string recordId,  int fieldNumber)
		{
			if (!this.IsFileOpen) 
				throw new NetFileException("File is Closed");

			string[] msgParams = new string[] { this.FileName, recordId, NetFileLockStrategy.ToString() , NetFileReleaseStrategy.ToString() , NetFileBlockingStrategy.ToString() , (fieldNumber).ToString()};	

			string[] result = msg.SendMessage(NetSession.MessageType.ReadField, msgParams);

			RecordString = "";
			RecordLocked = false;
			if (result[0] == "0")
			{
				RecordString = result[1];
				Record = new NetDynArray( result[1]);
				return new NetDynArray(result[1]);
			}
			else
			{
				if (result[0] == "2")
					RecordLocked = true;
				return new NetDynArray("");
			}
		}
		/// <summary>
		/// Stores recordId in RecordID before reading, so a later Write(), DeleteRecord() or
		/// LockRecord(int) without an id targets this record.
		/// </summary>
		public NetDynArray Read( string recordId)
		{
			RecordID = recordId;
			return Read();
		}

		public NetDynArray Read()
		{
			if (!this.IsFileOpen) 
				throw new NetFileException("File is Closed");

			string[] msgParams = new string[] { this.FileName, this.RecordID, NetFileLockStrategy.ToString() , NetFileReleaseStrategy.ToString() , NetFileBlockingStrategy.ToString() };

			string[] result = msg.SendMessage(NetSession.MessageType.ReadRecord, msgParams);

			RecordString = "";
			RecordLocked = false;
			if (result[0] == "0")
			{
				RecordString = result[1];
				Record = new NetDynArray(result[1]);
				return new NetDynArray(result[1]);
			}
			else
			{
				if (result[0] == "2")
					RecordLocked = true;
				return new NetDynArray("");
			}
		}
		/// <summary>
		/// The reply is not checked; only a closed file raises an error.
		/// </summary>
		public void ClearFile()
		{
			if (!this.IsFileOpen) 
				throw new NetFileException("File is Closed");

			string[] msgParams = new string[] { this.FileName};

			string[] result = msg.SendMessage(NetSession.MessageType.ClearFile, msgParams);

		}

		/// <summary>
		/// IsFileOpen becomes false whatever the reply holds, so reads throw NetFileException until
		/// Open is called.
		/// </summary>
		public void Close()
		{
			string[] msgParams = new string[] { this.FileName};

			string[] result = msg.SendMessage(NetSession.MessageType.CloseFile, msgParams);

			IsFileOpen = false;
		}
		public void DeleteRecord()
		{
			DeleteRecord(RecordID);
		}

		/// <summary>
		/// Unlike the read methods, this does not check IsFileOpen, and the reply is ignored.
		/// </summary>
		public void DeleteRecord(string recordId)
		{
			string[] msgParams = new string[] { this.FileName, recordId};

			string[] result = msg.SendMessage(NetSession.MessageType.DeleteRecord, msgParams);

		}

		public bool IsRecordLocked() 
		{
			return IsRecordLocked(RecordID);
		}

		/// <summary>
		/// Any status other than "0" counts as locked, including failures.
		/// </summary>
		public bool IsRecordLocked(string recordId)
		{
			string[] msgParams = new string[] { this.FileName, recordId};

			string[] result = msg.SendMessage(NetSession.MessageType.IsRecordLocked, msgParams);

			if (result[0] == "0")
				return false; 
			else
				return true;
		}
		public void LockFile()
		{
			string[] msgParams = new string[] { this.FileName};

			string[] result = msg.SendMessage(NetSession.MessageType.LockFile, msgParams);

		}

		public void UnLockFile()
		{
			string[] msgParams = new string[] { this.FileName};

			string[] result = msg.SendMessage(NetSession.MessageType.UnLockFile, msgParams);

		}

		public void LockRecord(int lockType)
		{
			LockRecord(this.RecordID, lockType);
		}

		/// <summary>
		/// A lockType outside 1..2 returns without sending anything; a valid lockType is not
		/// included in the message. A non-zero reply throws NetFileException.
		/// </summary>
		public void LockRecord(string recordId, int lockType)
		{
			if (lockType < 1 || lockType > 2)
				return;
			string[] msgParams = new string[] { this.FileName, recordId};

			string[] result = msg.SendMessage(NetSession.MessageType.LockRecord, msgParams);

			if (result[0] != "0")
				throw new NetFileException("This record is already locked");
		}

		public void UnLockRecord(int lockType)
		{
			UnLockRecord(this.RecordID, lockType);
		}

		/// <summary>
		/// Same lockType filter as LockRecord; the reply is not checked.
		/// </summary>
		public void UnLockRecord(string recordId, int lockType)
		{
			if (lockType < 1 || lockType > 2)
				return;
			string[] msgParams = new string[] { this.FileName, recordId};

			string[] result = msg.SendMessage(NetSession.MessageType.UnLockRecord, msgParams);
		}

        /// <summary>
        /// The chain runs Write() to Write(RecordID) to Write(RecordID, Record.StringValue), so the
        /// current Record is saved under the current id.
        /// </summary>
        public void Write()
        {
            Write(this.RecordID);
        }

        public void Write(string recordId)
        {
            Write(recordId, this.Record.StringValue);
        }

        public void Write(string recordId, NetDynArray record)
        {
            Write(recordId, record.StringValue);
        }

        /// <summary>
        /// Sends the flattened record string and throws NetFileException unless the status is "0".
        /// </summary>
        public void Write(string recordId, string record)
        {
            string[] msgParams = new string[] { this.FileName, recordId, record };

            string[] result = msg.SendMessage(NetSession.MessageType.Write, msgParams);
            if (result[0] != "0")
                throw new NetFileException("Record not written");
        }

    }
}
