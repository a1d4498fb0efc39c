/*
 * Holds a multi-level delimited record as a list of fields split on 'þ', with values inside a
 * field separated by 'ý' and subvalues by 'ü'. Positions are 1-based. Extract, Replace, Insert,
 * Delete and Remove split the field into lists, change them, and join them back into the field
 * string. StringValue joins the fields again for storage or transport. Lower and Raise shift
 * characters near the top of the 8-bit range by one position, moving a string down or up a
 * delimiter level.
 */
using System;
using System.Collections.Generic;
namespace NoDotNet
{
	public class NetDynArray
	{
		private string AM = 'þ'.ToString();
		private string VM = 'ý'.ToString();
		private string SM = 'ü'.ToString();
		private string TM = 'û'.ToString();

		/// <summary>
		/// This and the other constructors that never call SetValue leave the empty list from the
		/// field initializer, so Dcount() is 0. By contrast, new NetDynArray("") holds one empty
		/// field.
		/// </summary>
		public NetDynArray()
		{
			
		}

		public NetDynArray(NetSession session)
		{
			
		}
		/// <summary>
		/// Each entry is one field's raw text, still holding any 'ý' and 'ü' marks.
		/// </summary>
		private List<String> record = new List<String>();

		/// <summary>
		/// Replaces all contents; String.Split always yields at least one element, so "" becomes a
		/// single empty field.
		/// </summary>
		public void SetValue(string value)
		{
			record = new List<String>(value.Split('þ'));
		}
		public NetDynArray(string value)
		{
			record = new List<String>(value.Split('þ'));
		}

		/// <summary>
		/// The byte argument is ignored, and the array starts with no fields.
		/// </summary>
		public NetDynArray(byte value)
		{
			
		}

		public NetDynArray(NetSession session, string value)
		{
			SetValue(value);
		}

		/// <summary>
		/// ISO-8859-1 maps each byte to the char with the same code, so delimiter bytes become the
		/// 'þ', 'ý' and 'ü' chars that Split looks for.
		/// </summary>
		public NetDynArray(NetSession session, byte[] value)
		{
			SetValue(System.Text.Encoding.GetEncoding("iso-8859-1").GetString(value));
		}

		public string StringValue
		{
			get
			{
				return string.Join(this.AM, record);
			}
		}

		/// <summary>
		/// Every char from 249 to 255 drops by one, so 'þ' becomes 'ý' and 'ý' becomes 'ü'. The
		/// concatenation produces a new string for the pointer edits to write into, and
		/// Substring(1) removes the added "a".
		/// </summary>
		public static string Lower(string value)
		{
			string val2 = "a" + value;
			int l = val2.Length;
			unsafe
			{
				fixed (char* hey = val2)
				{
					for (int i = 0; i < l; i++)
					{
						if (hey[i] > ((char)248) && hey[i] <= 255)
						{
							*(hey + i) = (char)((ushort)*(hey + i) - 0x1);
						}
					}
				}
			}
			return val2.Substring(1);
		}

		/// <summary>
		/// Every char from 248 to 254 rises by one, so 'ü' becomes 'ý' and 'ý' becomes 'þ'. Char
		/// 255 is left alone.
		/// </summary>
		public static string Raise(string value)
		{
			string val2 = "a" + value;
			int l = val2.Length;
			unsafe
			{
				fixed (char* hey = val2)
				{
					for (int i = 0; i < l; i++)
					{
						if (hey[i] > ((char)247) && hey[i] < 255)
						{
							*(hey + i) = (char)((ushort)*(hey + i) + 0x1);
						}
					}
				}
			}
			return val2.Substring(1);
		}

		/// <summary>
		/// Counts 'þ' marks, which is one less than the field count: "aþbþc" gives 2.
		/// </summary>
		public int Count()
		{
			return StringValue.Length - StringValue.Replace(AM, string.Empty).Length;
		}

		/// <summary>
		/// Non-numeric or empty pieces make Convert.ToDecimal throw, and that piece is skipped. So
		/// "1þxþ2.5" sums to 3.5.
		/// </summary>
		public decimal Sum()
		{
			decimal result = 0;
			string[] values = StringValue.Split('þ');
			foreach (string s in values)
			{
				try
				{
					result += Convert.ToDecimal(s);
				}
				catch (Exception)
				{
				}
			}
			return result;
		}

        /// <summary>
        /// Splits the field on 'ý' and sums the numeric values the same way. A missing or empty
        /// field returns 0.
        /// </summary>
        public decimal Sum(int attribute)
        {
            if (this[attribute] == "")
                return 0;
            decimal result = 0;
            string[] values = this[attribute].ToString().Split('ý');
            foreach (string s in values)
            {
                try
                {
                    result += Convert.ToDecimal(s);
                }
                catch (Exception)
                {
                }
            }
            return result;
        }

		/// <summary>
		/// Sums the 'ü' subvalues of one value and skips any that do not parse.
		/// </summary>
		public decimal Sum(int attribute, int multivalue)
		{
			decimal result = 0;
			string[] values = this[attribute, multivalue].ToString().Split('ü');
			foreach (string s in values)
			{
				try
				{
					result += Convert.ToDecimal(s);
				}
				catch (Exception)
				{
				}
			}
			return result;
		}

		/// <summary>
		/// Counts 'ý' marks in the field with no bounds check, so fieldNo must be between 1 and
		/// Dcount() or the list index throws.
		/// </summary>
		public int Count(int fieldNo)
		{
			return record[fieldNo - 1].Length - record[fieldNo - 1].Replace(VM, string.Empty).Length;
		}

		/// <summary>
		/// Counts the 'ü' marks in one value. Both indexes must exist, or an index exception is
		/// thrown.
		/// </summary>
		public int Count(int fieldNo, int valueNo)
		{
			string val = record[fieldNo - 1].Split('ý')[valueNo - 1];
			return val.Length - val.Replace(SM, string.Empty).Length;
		}

		public int Dcount()//Number of attributes a record has
		{
			return record.Count;
		}

		/// <summary>
		/// Adds one to the mark count unless the field is empty: "aýb" gives 2, "" gives 0. A
		/// fieldNo of 0 or less is not caught and throws.
		/// </summary>
		public int Dcount(int fieldNo)
		{
			if (fieldNo > record.Count)
				return 0;
			int count = record[fieldNo - 1].Length - record[fieldNo - 1].Replace(VM, string.Empty).Length;
            if (record[fieldNo - 1] != "") count++;
			return count;
		}

		/// <summary>
		/// Counts subvalues in the same way; a valueNo past the last value returns 0.
		/// </summary>
		public int Dcount(int fieldNo, int valueNo)//Number of subvalues attribute has
		{
			if (fieldNo > record.Count)
				return 0;
			string[] attr = record[fieldNo - 1].Split('ý');
			if (valueNo > attr.Length)
				return 0;
			int val = attr[valueNo - 1].Length - attr[valueNo - 1].Replace(SM, string.Empty).Length;
            if (attr[valueNo - 1] != "") val++;
			return val;
		}

		/// <summary>
		/// Out-of-range positions are ignored silently at every level.
		/// </summary>
		public void Delete(int fieldNo)
		{
			if (fieldNo < 1 || fieldNo > record.Count)
				return;
			record.RemoveAt(fieldNo - 1);
		}

		public void Delete(int fieldNo, int valueNo)
		{
			if (fieldNo < 1 || fieldNo > record.Count)
				return;
			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));
			if (valueNo < 1 || valueNo > attr.Count)
				return;
			attr.RemoveAt(valueNo - 1);
			record[fieldNo - 1] = string.Join(this.VM, attr);
		}


		public void Delete(int fieldNo, int valueNo, int subNo)
		{
			if (fieldNo < 1 || fieldNo > record.Count)
				return;
			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));
			if (valueNo < 1 || valueNo > attr.Count)
				return;
			List<string> val = new List<string>(attr[valueNo - 1].Split('ü'));
			if (subNo < 1 || subNo > val.Count)
				return;
			val.RemoveAt(subNo - 1);
			attr[valueNo - 1] = string.Join(this.SM, val);
			record[fieldNo - 1] = string.Join(this.VM, attr);
		}




        /// <summary>
        /// An out-of-range position gives an empty array instead of throwing.
        /// </summary>
        public NetDynArray Extract(int fieldNo)
        {
            if (fieldNo < 1 || fieldNo > record.Count)
                return new NetDynArray("");
            return new NetDynArray(record[fieldNo - 1]);
		}

		public NetDynArray Extract(int fieldNo, int valueNo)
		{
			if (fieldNo < 1 || fieldNo > record.Count)
				return new NetDynArray("");
			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));
			if (valueNo < 1 || valueNo > attr.Count)
				return new NetDynArray("");
			return new NetDynArray(attr[valueNo - 1]);
		}
		public NetDynArray Extract(int fieldNo, int valueNo, int subNo)
		{
			if (fieldNo < 1 || fieldNo > record.Count)
				return new NetDynArray("");
			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));
			if (valueNo < 1 || valueNo > attr.Count)
				return new NetDynArray("");
			List<string> val = new List<string>(attr[valueNo - 1].Split('ü'));
			if (subNo < 1 || subNo > val.Count)
				return new NetDynArray("");
			return new NetDynArray(val[subNo - 1]);
		}

		/// <summary>
		/// Pads to fieldNo-1 fields and then inserts, shifting later fields up. On [""],
		/// Insert(3,"x") gives ["","","x"].
		/// </summary>
		public void Insert(int fieldNo, string value)
		{
			if (fieldNo < 1)
				return;
			while (record.Count < fieldNo-1)
			{
                record.Add("");
			}
            record.Insert(fieldNo-1,value);
		}

		/// <summary>
		/// The record is padded to fieldNo before valueNo is checked, so an invalid valueNo still
		/// leaves the record extended.
		/// </summary>
		public void Insert(int fieldNo, int valueNo, string value)
		{
			if (fieldNo < 1)
				return;
			while (record.Count < fieldNo)
			{
                record.Add("");
			}
			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));
			if (valueNo < 1)
				return;
			while (attr.Count < valueNo - 1)
			{
                attr.Add("");
			}
            attr.Insert(valueNo - 1, value);
			record[fieldNo - 1] = string.Join(this.VM, attr);
		}

		/// <summary>
		/// The value list is padded to valueNo because the subvalue goes inside that existing
		/// value. The subvalue list is padded only to subNo-1 before the insert.
		/// </summary>
		public void Insert(int fieldNo, int valueNo, int subNo, string value)
		{
			if (fieldNo < 1)
				return;
			while (record.Count < fieldNo)
			{
                record.Add("");
			}
			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));
			if (valueNo < 1)
				return;
			while (attr.Count < valueNo)
			{
                attr.Add("");
			}
			if (subNo < 1)
				return;
			List<string> val = new List<string>(attr[valueNo - 1].Split('ü'));
			while (val.Count < subNo - 1)
			{
                val.Add("");
			}
            val.Insert(subNo - 1, value);
			attr[valueNo - 1] = string.Join(this.SM, val);
			record[fieldNo - 1] = string.Join(this.VM, attr);
		}

		/// <summary>
		/// Measures the extracted text, delimiters included, so an out-of-range position has length
		/// 0.
		/// </summary>
		public int Length(int fieldNo)
		{
			return (Extract(fieldNo).StringValue.Length);
		}
		public int Length(int fieldNo, int valueNo)
		{
			return (Extract(fieldNo,valueNo).StringValue.Length);
		}
		public int Length(int fieldNo, int valueNo, int subNo)
		{
			return (Extract(fieldNo,valueNo,subNo).StringValue.Length);
		}

        /// <summary>
        /// Returns the removed piece, or an empty array when the position is out of range; in that
        /// case nothing changes.
        /// </summary>
        public NetDynArray Remove(int fieldNo)
        {
            if (fieldNo < 1 || fieldNo > record.Count)
                return new NetDynArray("");
            NetDynArray attrVal = new NetDynArray(record[fieldNo - 1]);
            record.RemoveAt(fieldNo - 1);
            return attrVal;
        }

        public NetDynArray Remove(int fieldNo, int valueNo)
		{
			if (fieldNo < 1 || fieldNo > record.Count)
				return new NetDynArray("");
			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));
			if (valueNo < 1 || valueNo > attr.Count)
				return new NetDynArray("");
			NetDynArray attrVal = new NetDynArray(attr[valueNo - 1]);
			attr.RemoveAt(valueNo - 1);
			record[fieldNo - 1] = string.Join(this.VM, attr);
			return attrVal;
		}

		public NetDynArray  Remove(int fieldNo, int valueNo, int subNo)
		{
			if (fieldNo < 1 || fieldNo > record.Count)
				return new NetDynArray("");
			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));
			if (valueNo < 1 || valueNo > attr.Count)
				return new NetDynArray("");
			List<string> val = new List<string>(attr[valueNo - 1].Split('ü'));
			if (subNo < 1 || subNo > val.Count)
				return new NetDynArray("");
			NetDynArray attrVal = new NetDynArray(val[subNo - 1]);
			val.RemoveAt(subNo - 1);
			attr[valueNo - 1] = string.Join(this.SM, val);
			record[fieldNo - 1] = string.Join(this.VM, attr);
			return attrVal;
		}


		/// <summary>
		/// Pads with empty fields so any position from 1 upward can be written. On ["a"],
		/// Replace(3,"x") gives ["a","","x"].
		/// </summary>
		public void Replace(int fieldNo, string value)
		{
			if (fieldNo < 1)
				return;
			while (record.Count < fieldNo)
			{
                record.Add("");
			}
			record[fieldNo - 1] = value;
		}


		/// <summary>
		/// Pads at both levels. On "a", Replace(2,3,"x") makes field 2 "ýýx".
		/// </summary>
		public void Replace(int fieldNo, int valueNo, string value)
		{
			if (fieldNo < 1)
				return;
			while (record.Count < fieldNo)
			{
                record.Add("");
			}

			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));
			if (valueNo < 1)
				return;

			while (attr.Count < valueNo)
			{
                attr.Add("");
			}

			attr[valueNo - 1] = value;
			record[fieldNo - 1] = string.Join(this.VM, attr);
		}

		public void Replace(int fieldNo, int valueNo, int subNo, string value)
		{
			if (fieldNo < 1)
				return;
			while (record.Count < fieldNo)
			{
                record.Add("");
			}
			List<string> attr = new List<string>(record[fieldNo - 1].Split('ý'));

			if (valueNo < 1)
				return;
			while (attr.Count < valueNo)
			{
                attr.Add("");
			}

			if (subNo < 1)
				return;

			List<string> val = new List<string>(attr[valueNo - 1].Split('ü'));
			while (val.Count < subNo)
			{
                val.Add("");
			}
			val[subNo - 1] = value;
			attr[valueNo - 1] = string.Join(this.SM, val);
			record[fieldNo - 1] = string.Join(this.VM, attr);
		}

		/// <summary>
		/// Reading goes through Extract, so a missing field reads as ""; writing goes through
		/// Replace, which pads. Assigning null throws at value.ToString().
		/// </summary>
		public string this[int fieldNo]
		{
			get
			{
				return Extract(fieldNo).ToString();
			}
			set
			{
				Replace(fieldNo, value.ToString());
			}
		}

		public string this[int fieldNo, int valueNo]
		{
			get
			{
				return Extract(fieldNo, valueNo).ToString();
			}
			set
			{
				Replace(fieldNo, valueNo, value.ToString());
			}
		}

		public string this[int fieldNo, int valueNo, int subNo]
		{
			get
			{
				return Extract(fieldNo, valueNo, subNo).ToString();
			}
			set
			{
				Replace(fieldNo, valueNo, subNo, value.ToString());
			}
		}

		/// <summary>
		/// Returns the same 'þ'-joined text as StringValue, which the indexers use to turn an
		/// extracted piece into a string.
		/// </summary>
		public override string ToString()
		{
			return StringValue;
		}
	}
}
