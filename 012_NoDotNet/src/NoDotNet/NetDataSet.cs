using System;
using System.Linq;
using System.Collections.Generic;

namespace NoDotNet
{
    /// <summary>
    /// A set of records keyed by record id, with a cursor that counts from 1. Position 0 means
    /// before the first record.
    /// </summary>
    public class NetDataSet
    {
        private int position = 0;
        private Dictionary<string, NetRecord> recordSet = new Dictionary<string, NetRecord>();
        public NetDataSet(NetSession session)
        {

        }

        public NetDataSet()
        {

        }

        /// <summary>
        /// The arguments are not used, and the set starts empty.
        /// </summary>
        public NetDataSet(NetSession session, string[] recordId, byte[] recData, byte[] statusData, byte[] retValData)
        {

        }

        /// <summary>
        /// Returns a value that indicates whether the current position is after the last record. 
        /// </summary>
        public bool AfterLast
        {
            get
            {
                // Absolute and Relative never move the cursor past Count, so only setting
                // CurrentRow directly can make this true.
                if (position > recordSet.Count)
                {
                    return (true);
                }
                return (false);
            }
        }

        /// <summary>
        /// Returns a value that indicates whether the current row is before the first row.
        /// </summary>
        public bool BeforeFirst
        {
            get
            {
                if (position == 0)
                {
                    return (true);
                }
                return (false);
            }
        }

        /// <summary>
        /// Gets or sets the position of the cursor in the NetDataSet
        /// </summary>
        public int CurrentRow
        {
            get
            {
                return this.position;
            }
            set
            {
                // Any value is accepted, with no range check.
                position = value;
            }
        }

        /// <summary>
        ///     Returns the NetDataSet as a delimited byte array
        /// </summary>
        public byte[] DelimitedByteArrayRecord
        {
            get
            {
                String Records = "";
                // Records are joined by Char 255 in the dictionary's own order, which is not
                // guaranteed to be insertion order.
                foreach (NetRecord rec in recordSet.Values)
                {
                    Records += (Char)255 + rec.Record.ToString();
                }
                if (Records != "")
                {
                    // ISO-8859-1 encodes Char 255 as one byte, 0xFF. Characters above 255 become
                    // '?'.
                    return (Byte[])System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(Records.Substring(1));
                }
                return new Byte[0];
            }
        }

        /// <summary>
        ///     Returns the NetDataSet as a delimited string
        /// </summary>
        public string DelimitedRecord
        {
            get
            {
                String Records = "";
                foreach (NetRecord rec in recordSet.Values)
                {
                    Records += (Char)255 + rec.Record.ToString();
                }
                if (Records != "")
                {
                    return Records.Substring(1);
                }
                return "";
            }
        }

        public byte[] DelimitedByteArrayRecordID
        {
            get
            {
                String Records = "";
                foreach (String RecId in recordSet.Keys)
                {
                    Records += (Char)255 + RecId;
                }
                if (Records != "")
                {
                    return (Byte[])System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(Records.Substring(1));
                }
                return new Byte[0];
            }
        }

        public string DelimitedRecordID
        {
            get
            {
                String Records = "";
                foreach (String RecId in recordSet.Keys)
                {
                    Records += (Char)255 + RecId;
                }
                if (Records != "")
                {
                    return Records.Substring(1);
                }
                return "";
            }
        }

        /// <summary>
        /// Returns a value that indicates whether the current row is first row.
        /// </summary>
        public bool First
        {
            get
            {
                if (position == 1)
                {
                    return (true);
                }
                return (false);
            }
        }

        /// <summary>
        ///     Returns the record at the specified index;
        /// </summary>
        /// <param name="Index"></param>
        /// <returns></returns>
        public NetRecord this[int Index]
        {
            get
            {
                // The index counts from 1. An index of 0 or below gets past this check, and
                // ElementAt then throws ArgumentOutOfRangeException rather than
                // NetDataSetException.
                if (Index <= recordSet.Count)
                {
                    // ElementAt walks the values in order each time, so looking up by index costs
                    // time in proportion to the index.
                    return recordSet.Values.ElementAt(Index - 1);
                }
                throw new NetDataSetException();
            }
        }

        /// <summary>
        ///     Returns the record with the specified RecordID Default Property
        /// </summary>
        /// <param name="recordId"></param>
        /// <returns></returns>
        public NetRecord this[string recordId]
        {
            get
            {
                if (recordSet.ContainsKey(recordId))
                {
                    return recordSet[recordId];
                }
                throw new NetDataSetException();
            }
            set
            {
                if (recordSet.ContainsKey(recordId))
                {
                    // The existing record's contents are replaced from value's text, and the
                    // stored object stays the same.
                    recordSet[recordId].Record.SetValue(value.ToString());

                }
                else
                {
                    throw new NetDataSetException();

                }
            }
        }

        /// <summary>
        /// Returns a value that indicates whether the current row is last.
        /// </summary>
        public bool Last
        {
            get
            {
                if (position == recordSet.Count)
                {
                    return (true);
                }
                return (false);
            }
        }


        public int RowCount
        {
            get
            {
                return (recordSet.Count);
            }
        }

        /// <summary>
        ///     Moves the cursor in the NetDataSet to the row at the specified position.
        /// </summary>
        /// <param name="pos"></param>
        /// <returns></returns>
        public bool Absolute(int pos)
        {
            // Zero or negative positions are accepted, and zero puts the cursor before the first
            // record.
            if (pos <= recordSet.Count)
            {
                position = pos;
                return (true);
            }
            return (false);
        }

        /// <summary>
        /// Adds a blank REcord to the Dataset with the specified RecordId
        /// </summary>
        /// <param name="recId">Record ID of the Blank Record to be added</param>
        public void Add(string recId)
        {
            NetRecord rec = new NetRecord();
            // A duplicate id makes Dictionary.Add throw ArgumentException.
            recordSet.Add(recId, rec);
        }

        /// <summary>
        /// Adds the specified Dynamic Array Record with the Record Id to the Dataset
        /// </summary>
        /// <param name="recId">Record ID of the Record to be added</param>
        /// <param name="array">the Record to add</param>
        public void Add(string recId, NetDynArray array)
        {
            NetRecord rec = new NetRecord(recId, array);
            recordSet.Add(recId, rec);
        }

        /// <summary>
        /// Add A NetRecord to the Dataset
        /// </summary>
        /// <param name="record"></param>
        public void Add(string recId, NetRecord record)
        {
            recordSet.Add(recId, record);
        }

        /// <summary>
        /// Adds a String record and the RecordId to the Data Set.
        /// The string is converted into a Dyn Array before adding to the Dataset
        /// </summary>
        public void Add(string recId, string record)
        {
            NetRecord newRec = new NetRecord(recId, new NetDynArray(record));
            recordSet.Add(recId, newRec);
        }

        /// <summary>
        /// Clears the Data Set 
        /// </summary>
        public void Clear()
        {
            recordSet.Clear();
        }

        /// <summary>
        ///         GetRecord returns the record at the Position specified.
        /// </summary>
        /// <param name="pos">Position in the DataSet for the Record</param>
        /// <returns>NetRecord at the Position specified.</returns>
        public NetRecord GetRecord(int pos)
        {
            return this[pos];
        }

        /// <summary>
        /// Get the Record identified by the Record Id.
        /// </summary>
        /// <param name="recId">The RecordId for the Record in the Record Set</param>
        /// <returns>The NetRecord with the ReadId from the RecordSet</returns>
        public NetRecord GetRecord(string recId)
        {
            return this[recId];
        }

        public int GetRecordStatus(int pos)
        {
            // Positions count from 1, as the indexer's do.
            if (pos > 0 && pos <= RowCount)
            {
                return this[pos].RecordStatus;
            }
            return 0;
        }

        public int GetRecordStatus(string recId)
        {
            if (recordSet.ContainsKey(recId))
            {
                return (this[recId].RecordStatus);
            }
            return 0;
        }
        /// <summary>
        /// Move the cursor up or down the specified number of rows.
        /// </summary>
        /// <param name="pos"></param>
        /// <returns>true on success and false for failure</returns>
        public bool Relative(int pos)
        {

            // The target must be a record: above 0 and at most Count.
            if (pos + position <= recordSet.Count && pos + position > 0)
            {
                position += pos;
                return (true);
            }
            return (false);
        }
        /// <summary>
        /// Removes the specified Record Id and its Value from the Data Set
        /// </summary>
        /// <param name="recId"></param>
        public void Remove(string recId)
        {
            // The cursor is not adjusted, so it can end up past the new Count.
            recordSet.Remove(recId);
        }
    }
}
