/*
 * Plain data holder pairing a record id with its dynamic array and two integer status values; it
 * sends no messages.
 */
namespace NoDotNet
{
	public class NetRecord
	{
        public NetRecord()
        {

        }
        public NetRecord(string recordId, NetDynArray record)
        {
            this.RecordID = recordId;
            this.Record = record;
        }
        public NetDynArray Record { get; set; }
        public string RecordID { get; set; }
        public int RecordReturnValue { get; set; }
        public int RecordStatus { get; set; }
    }
}
