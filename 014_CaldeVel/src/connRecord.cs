/*
 * Holds one row's fields together with its key field and owning table. Update fetches the table
 * item for the key and copies each field's value into it by name, then writes the item back with
 * connTable.setItem. It refuses an exploded record or one without a key, and returns false when
 * the table reports a lock.
 */
using System;
using System.Collections.Generic;

namespace CaldeVel
{
	/// <devdoc>
	/// Class that represents a record of a table
	/// </devdoc>
	public sealed class connRecord
	{
		private connField[] fields;
		private connField keyField;
		private connTable m_table;
		private bool _isExploded;

		internal connRecord()
		{
		}

		internal connRecord(connField[] Fields)
		{
			fields = Fields;
		}

		internal void setKey(connField Key) { keyField = Key; }
		internal void setTable(connTable table) { m_table = table; }

		[Obsolete("Use the Table property")]
		public connTable get_table() { return m_table; }
		public connTable Table { get { return m_table; } }

		internal void setIsExploded(bool value) { this._isExploded = value; }
		
		public connField[] getFields() { return fields; }

		[Obsolete("Use the Indexed property")]
        public connField getField(int position)
        {
            // A position equal to the length passes this check, and the array access below then
            // throws IndexOutOfRangeException itself.
            if (position < 0 || position > fields.Length)
                throw new System.IndexOutOfRangeException();
			
			return fields[position];
		}

        [Obsolete("Use the Indexed form")]
        public connField getField(string Name)
		{
			// Both sides are upper-cased, so the match ignores case; the first match wins, and
			// null means no field has that name.
			Name = Name.ToUpper();
			for (int i = 0; i < fields.Length; i++)
			{
				if (fields[i].getName().ToUpper().CompareTo(Name) == 0)
					return fields[i];
			}
			return null;
		}

		/// <summary>
		/// Updates the fields of the record in the table
		/// </summary>
		/// <returns>True if the update was successful</returns>
		public bool Update()
		{
			if (this._isExploded)
				throw new InvalidOperationException("Can not update a recordset that is Exploded");

            if (keyField == null)
                throw new InvalidOperationException("Can not update a recordset that does not contains a primarykey");

			connItem item = m_table.getItem(keyField.getValue(), true);
			// The lock state is read after the item is fetched; false means no field was written.
			if (m_table.isLocked)
				return false;

			
			for (int i = 0; i < fields.Length; i++)
			{
				string name = fields[i].getName();
				connField field = item.getField(name);
				// Copies each value into a new string before storing it in the item.
				field.setValue(new System.Text.StringBuilder(fields[i].getValue()).ToString());
			}
			
			m_table.setItem(item);
			return true;
		}

        /// <summary>
        /// Both indexers delegate to the obsolete getField overloads and behave the same way.
        /// </summary>
        public connField this[int Index]
        {
            get
            {
                return getField(Index);
            }
        }

        public connField this[string Name]
        {
            get
            {
                return getField(Name);
            }
        }

        public List<connField> Fields
        {
            get
            {
                List<connField> m_List = new List<connField>();
                try
                {
                    // The list is a new container, but its connField objects are the record's own.
                    // A record built without fields makes AddRange throw, and an empty list is
                    // returned instead.
                    m_List.AddRange(this.fields);
                }
                catch
                {
                    return new List<connField>();
                }
                return m_List;
            }
        }
	}
}
