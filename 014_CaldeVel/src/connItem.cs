using System;
using System.Collections;

namespace CaldeVel {
    ///<summary>
    /// connItem is the class that manages a Table row, giving support for the access to all item attributes
    ///</summary>
    ///<remarks>
    /// This object is usually obtained from the connTable object, using the createItem() method
    ///</remarks>
    public sealed class connItem:ICloneable {
        /// <summary>Positions of the handle and the indexes in the RM-delimited open reply.</summary>
        public enum RECNO { Handle = 1, Indexes = 2 }
        /// <summary>
        /// Holds the raw row text received through setValue and Build; getValue rewrites it from
        /// changed fields before returning it.
        /// </summary>
        connConstants constantes = new connConstants();
        connFunctions funciones = new connFunctions();
        private string handle="";
        private string handleDict;
        private connField[] fields;
        private connIndexes indices;
        private string value;
        private connFileManager FuncFiles;
        private bool nuevo=true;
        private bool LockedInServer;

        private connTable m_Table;
        private bool m_Writet ;
        private Hashtable m_Duplicated;
        private Hashtable m_ItemsByName;

        /// <summary>
        /// Contructor
        /// </summary>
        internal connItem() {
            handleDict = "";
            this.m_Writet = false;
            this.LockedInServer = false;

        }

        internal connItem(string todosRegistros) {
            this.Build(todosRegistros);
            this.m_Writet = false;
            this.LockedInServer = false;
        }

        /// <summary>
        /// The Fields collection
        /// </summary>
        public connField this[int Index] {
            get {
                return this.getField(Index);
            }
        }

        /// <summary>
        ///  The Field Collection
        /// </summary>
        /// Example:
        /// <code>
        /// MyItem["Name"]
        /// </code>
        public connField this[string Name] {
            get {
                return this.getField(Name);
            }
        }


        /// <summary>
        /// Builds the field list from a dictionary block. The block's first record-mark field holds
        /// the field count, and each entry after that describes one field.
        /// </summary>
        private void Build(string Dicts) { //builds table
            m_Duplicated = new Hashtable();
            m_ItemsByName = new Hashtable();

            this.handleDict="";
            value = Dicts;
            // A count of zero leaves an empty fields array and empty lookup tables, so every
            // by-name or by-column lookup returns null.
            String sCa= funciones.field(Dicts,connConstants.RM,1);
            string did;
            int ndict=int.Parse(sCa);
            fields= new connField[ndict];
            if (ndict == 0) return;
            string[] words;
            string[] dictinfo;
            string mvarray;
            string createtype;
            int colnumber;
            // Entry i of the field list comes from segment i+1, because segment 0 holds the count.
            words=Dicts.Split('\u0081');

            for (int i =0; i<ndict; i++) {
                did=words[i+1];
                // Attribute 21 of each entry is forced to "S" before the entry is split into its
                // parts.
                did = funciones.replace(did,21,"S");
                // Positions used below: 0 name, 1 type, 2 column number, 3 create type, 9 no-dups,
                // 10 no-nulls, 11 conversion, 12 formula, 13 structure, 14 header, 15 allow-null,
                // 16 read-only, 18 detail set, 19 detail-set controller.
                dictinfo=did.Split('\u00FE');
                fields[i]= new connField(this);
                fields[i].setName(dictinfo[0]);
                fields[i].setType(dictinfo[1]);

                // Only type "D" fields map to a stored column. Every other type gets column -1,
                // which setValue and getValue skip.
                if (dictinfo[1].CompareTo("D") == 0) {
                    try {
                        fields[i].setColumnNumber(int.Parse(dictinfo[2]));
                        fields[i].setFormula("");
                        fields[i].setD3ColumnNumber(fields[i].getColumnNumber());
                    }catch (Exception ) {
                        // A column number that will not parse stops the whole build. The slots
                        // from this field onward stay null, which is why setValue and getValue
                        // skip null fields.
                        break;
                    }
                }else {
                    fields[i].setColumnNumber(-1);
                    // For non-"D" fields the server column number is still recorded, but it is
                    // never used to place the value in the row.
                    fields[i].setD3ColumnNumber(funciones.toInteger(dictinfo[2]));
                    fields[i].setFormula(dictinfo[12]);
                }
                // setConversion sets the date, time or numeric flag from the conversion code. The
                // create-type checks below run later, so they override it when they match.
                fields[i].setConversion(dictinfo[11]);
                fields[i].setDisplayName(dictinfo[14]);
                // The alignment is "L" for create type "A" and "R" otherwise. Attribute 8 of the
                // entry is appended so setJustification can read the width from it.
                mvarray="R";
                createtype=dictinfo[3];
                if (createtype.Equals("A")) mvarray="L";
                mvarray += funciones.extract(did,8);
                fields[i].setJustification(mvarray);

                fields[i].setMultivalue(dictinfo[13]);

                if (createtype.Equals("D"))  fields[i].setIsDate(true);
                if (createtype.Equals("N"))  fields[i].setIsNumeric(true);
                if (createtype.Equals("A"))  fields[i].setIsAlphaNumeric(true);
                if (createtype.Equals("H"))  fields[i].setIsTime(true);
                createtype=dictinfo[9];
                // Only the exact text "SI" turns these flags on; anything else, including empty,
                // turns them off.
                if (createtype.CompareTo("SI") == 0) fields[i].setNoDups(true);
                else fields[i].setNoDups(false);
                createtype=dictinfo[10];
                if (createtype.CompareTo("SI") == 0) fields[i].setNoNulls( true);
                else fields[i].setNoNulls(false);
                fields[i].setIndexed(false);
                fields[i].setPrimaryIndex(false);
                fields[i].setAllowDBNull(dictinfo[15]);
                fields[i].setReadOnly(dictinfo[16]);

                // Fields that share a column number are grouped together. All non-"D" fields share
                // the key -1, so they form a single group.
                colnumber=fields[i].getColumnNumber();

                if (m_Duplicated[colnumber] == null){
                    DuplicatedItems tmp=new DuplicatedItems();
                    tmp.Duplicated.Add(fields[i]);

                    m_Duplicated.Add(colnumber,tmp);
                }else {
                    DuplicatedItems tmp=(DuplicatedItems)m_Duplicated[colnumber];
                    tmp.Duplicated.Add(fields[i]);
                }

                // Hashtable.Add throws on a name already present, so two fields with the same name
                // make Build fail at this point.
                m_ItemsByName.Add(fields[i].getName(),i);

                // Older dictionaries may lack entries 18 and 19. The empty catch keeps the
                // defaults when the index is out of range.
                try {
                    fields[i].DetailSetName = dictinfo[18];    //detail set name
                    fields[i].setIsColumnControler(dictinfo[19]);//set if the column controls the detail set
                }catch {}
            }
        }

        internal void setHandleDict(string value) {
            handleDict = value;
        }

        internal string getHandleDict() {
            return handleDict;
        }

        /// <summary>
        /// Clones a object
        /// </summary>
        object ICloneable.Clone() {
            return this.Clone();
        }
        /// <summary>
        /// Clones a connItem
        /// </summary>
         public  connItem Clone(){
            // With no owning table, the clone is a MemberwiseClone given copies of the fields and of
            // their column groups, so edits to it stay in it. With a table, the clone gets its own
            // fields from createItem.
            connItem dst;

            if (m_Table == null) {
                dst=(connItem)MemberwiseClone();
                dst.fields = new connField[fields.Length];
                dst.m_Duplicated = new Hashtable();
                for (int i = 0; i < fields.Length; i++) {
                    dst.fields[i] = (connField)fields[i].Clone();
                    dst.fields[i].Item = dst;
                    int col = dst.fields[i].getColumnNumber();
                    if (dst.m_Duplicated[col] == null) dst.m_Duplicated.Add(col, new DuplicatedItems());
                    ((DuplicatedItems)dst.m_Duplicated[col]).Duplicated.Add(dst.fields[i]);
                }
            }else {
                dst = m_Table.createItem();
            }
            // Reading the value first runs getValue, so pending field edits are folded into the
            // copied text.
            dst.setValue(String.Copy(getValue()));

            return dst;
        }

        /// <summary>
        /// get the Item fields
        /// </summary>
        [Obsolete("Obsolete, use the Fields attribute")]
        public  connField[] getFields(){
            return fields;
        }

        internal void setFields(connField[] value) {
            fields = value;
        }
        /// <summary>
        /// The Field collection
        /// </summary>
        public connField[] Fields {
            get {
                return fields;
            }
            internal set {
                fields = value;
            }
        }

        /// <summary>
        /// The value of the Item
        /// </summary>
        public string Value {
            get {
                return this.getValue();
            }
            set {
                this.setValue(value);
            }
        }

        /// <summary>
        /// The value of the Item
        /// </summary>
        internal void setValue(string value) {
            // Column 0 maps to attribute 1, hence the +1. Values set here go straight into Valor,
            // so HasChanged stays false for these fields.
            this.value = value;
            for (int i= 0; i< fields.Length; i++) {
                connField fie=getFieldAt(i);
                if (fie==null) continue;
                if (fie.getColumnNumber() != -1) {
                    string valo= funciones.extract(value,fie.getColumnNumber()+1);
                    fie.Valor = valo;
                }
            }

        }
        /// <summary>
        /// Gets the Value of the item
        /// </summary>
        internal string getValue() {
            // Writes back only the fields whose HasChanged flag is set. Unchanged fields keep
            // whatever the stored row text already holds.
            connField fi;

            for (int i= 0; i< fields.Length; i++) {
                fi=fields[i];
                if (fi == null) continue;
                if ( (fi.getColumnNumber() != -1) && fi.HasChanged ) {
                    string sValor = fi.getValue();
                    value = funciones.replace(value, fi.getColumnNumber()+1 ,sValor);
                }//if
            }//for
            return value;
        }

        /// <summary>
        /// The Value of the item without the primary key in F0
        /// </summary>
        public string Record {
            get {
                string recor= getValue();
                // The empty check keeps delete from being called on an empty row.
                if (recor.Length == 0) return "";
                return funciones.delete(recor,1);
            }
            set {
                // The current key is put in front as attribute 1, so the key survives a Record
                // assignment.
                setValue(ItemID +connConstants.AM+ value);
            }
        }
        /// <summary>
        /// The primary key value
        /// </summary>
        public string ItemID {
            get {
                // This is the field at column number 0, the first one registered for it, not the
                // field at array position 0.
                return this.getField(0).getValue();
            }
            set{
                getField(0).setValue(value);
            }
        }

        /// <summary>
        /// check if the item have been modified but no yet saved to the database
        /// </summary>
        public bool Updated {
            get {
                return m_Writet;
            }
        }
         /// <summary>
        /// Shows if the item is locked in the server using pessimistic locking
        /// </summary>
        public bool Locked {
            get {
                // Requires a successful write as well as the server lock flag. A "-2" reply sets
                // the lock flag without marking the item as written.
                return (LockedInServer && m_Writet);
            }
        }

        internal Hashtable DuplicatedItems {
            get {
                return m_Duplicated;
            }
        }

        /// <summary>
        /// Get the field at the specified Index
        /// </summary>
        /// <param name="Index">Position of the column</param>
        public connField getFieldAt(int Index) {
            // Negative indexes throw here. Indexes past the end are left to the array access,
            // which throws too.
            if (Index > fields.Length || Index <0)     throw new IndexOutOfRangeException("The Index is aout of Range");
            return fields[Index];
        }
        /// <summary>
        /// Get the Field By column number
        /// </summary>
        /// <param name="ColumnNumber">The Column Number</param>
        public connField getField(int ColumnNumber) {
            try {
                // Returns the first field registered for that column number, or null when no field
                // uses it.
                DuplicatedItems tmp = (DuplicatedItems)m_Duplicated[ColumnNumber];

                return (connField)tmp.Duplicated[0];
            }catch {
            }
            return null;
        }

        /// <summary>
        /// Gets the field by Column  Name
        /// </summary>
        /// <param name="ColumnName">The Column name</param>
        public connField getField (string ColumnName) {
            try {
                // An unknown name makes the unboxing cast fail, and the catch turns that into a
                // null result.
                int index = (int)m_ItemsByName[ColumnName];

                return (connField)fields[index];

            } catch {
            }
            return null;
        }


        /// <summary>
        /// Gets the primary key
        /// </summary>
        public connField getPrimaryKey() {
            // Takes the first field at column 0 and falls back to the column-0 lookup. A null slot
            // left by an aborted Build throws here.
            for (int i =0;i < fields.Length;i++)
                if (fields[i].AMC == 0) return fields[i];
            return this.getField(0);
        }

        /// <summary>
        /// Writes the item in the server
        /// </summary>
        public  bool write(){
            try {
                return Iwrite(false);
            }catch (Exception er) {
                // The original exception is wrapped, and its ToString text becomes the new
                // message.
                throw new Exception(er.ToString());
            }
        }

        /// <summary>
        /// Write the item in the server, but don't releases it
        /// </summary>
        public bool writeu(){
            try {
                return Iwrite(true);
            }catch (Exception er) {
                throw new Exception(er.ToString());
            }
        }

        /// <summary>
        /// Passing false writes and releases the lock (optimistic). Passing true writes and keeps
        /// the lock (pessimistic). A reply of "-1" is a failure. A reply of "-2" means the record
        /// is locked on the server, and the call returns false.
        /// </summary>
        private  bool Iwrite(bool LockType){

            string pk = this.getField(0).getValue();
            // Writing with an empty key is refused before any server call.
            if (pk.Length == 0) throw new Exception("The primary Key of the table can not be null or empty");
            string thevalue=this.getValue();
            // The key travels as its own argument, so attribute 1 is stripped from the record
            // body.
            thevalue = funciones.delete (thevalue,1);   //the key is not writed
            if (!LockType) { //optimistic locking
                string respw = FuncFiles.write(handle,pk,thevalue);
                if (respw.Equals("-1")) return false;
                if (respw.Equals("-2")) {
                    LockedInServer = true;
                    return false;
                }
                m_Writet = true;
                LockedInServer=false;
                return true;
            }else { //pessimistic locking
                string resWu= FuncFiles.writeu(handle,pk,thevalue);
                if (resWu.Equals("-1")) return false;
                if (resWu.Equals("-2")) {
                    LockedInServer = true;
                    return false;
                }
                LockedInServer = true;
                m_Writet = true;
                return true;
            }
        }

        internal void setHandle(string value) {
            handle=value;

        }

        internal void setFileManager(connFileManager value) {
            FuncFiles=value;
        }

        /// <summary>
        /// The table that owns the item
        /// </summary>
        public connTable Table {
            get {
                return m_Table;
            }
        }

        internal void setTable(connTable value) {
            m_Table=value;
        }

        /// <summary>
        /// Release the Item
        /// </summary>
        public void release() {
            // Releases by the current key value, so changing ItemID before calling this releases a
            // different record.
            FuncFiles.release(handle,this.getField(0).getValue());
        }

        internal void setIsNew(bool nuevo){
            this.nuevo=nuevo;
        }

        /// <summary>
        /// Shows if the item is a new item or a previously existing item
        /// </summary>
        public bool IsNew {
            get {
                return nuevo;
            }
        }
        /// <summary>
        /// Indicates if the item is locked in the server after do a write using pessimistic locking
        /// </summary>
        public bool ItemLockedInServer {
            get {
                return LockedInServer;
            }
        }

        internal void setItemLocked(bool value) {
            LockedInServer = value;
        }

    }
}
