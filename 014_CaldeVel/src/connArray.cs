using System;
using System.Windows.Forms;
using System.Text;
using System.Collections.Generic;

namespace CaldeVel {
    /// <summary>
    /// connMvArray Manages a MultiValue Variable in memory
    /// </summary>
    /// 
    internal class connMvArray:ICloneable {
        private connFunctions fu = new connFunctions();
        private string _mvArray="";

        /// <summary>
        /// Constructor
        /// </summary>
        public connMvArray() {
            this._mvArray = "";
        }
        /// <summary>
        /// Constructor
        /// </summary>
        public connMvArray(string MvArray) {
            this._mvArray = MvArray;
        }

        /// <summary>
        /// Returns the value of the Multivalue Variables
        /// </summary>
        public string DynamicArray{
            get {
                return this._mvArray;
            }
            set {
                this._mvArray = value;
            }
        }

        /// <summary>
        /// Indexador
        /// </summary>
        public string this[int Amc]{
            get{
                // A position of 0 for the value or sub-value selects the whole enclosing level, as
                // handled by extract.
                return this[Amc,0,0];
            }
            set {
                // A null value throws InvalidOperationException here, before any change is made.
                test(value);
                if (value != null ) this[Amc,0,0]=value;
            }
        }
        /// <summary>
        /// Indexador
        /// </summary>
        public string this[int Amc, int Vmc] {
            get {
                return this[Amc, Vmc, 0];
            }
            set {
                test(value);
                this[Amc, Vmc, 0]=value;
            }
        }
        /// <summary>
        /// Indexador
        /// </summary>
        public string this[int Amc, int Vmc, int Svmc] {
            get {
                return (string)fu.extract(_mvArray,Amc, Vmc, Svmc);
            }
            set {
                test(value);
                if (value != null ) _mvArray = fu.replace(_mvArray,Amc,Vmc,Svmc,value);
            }
        }

        /// <summary>
        /// Adds a value to a variable
        /// </summary>
        public void Add(int Amc, string Value) {
            Add(Amc,0,0,Value);
        }

        /// <summary>
        /// Adds a value to a variable
        /// </summary>
        public void Add(int Amc ,int Vmc ,string Value) {
            Add(Amc,Vmc,0,Value);
        }
        /// <summary>
        /// Adds a value to a variable
        /// </summary>
        public void Add(int Amc ,int Vmc ,int Svmc ,string Value) {
            test(Value);
            // Inserts a new element at the position, where the indexer would overwrite one.
            if (Value != null ) _mvArray=fu.insert(_mvArray,Amc,Vmc,Svmc,Value);
        }

        /// <summary>
        /// Removes a value
        /// </summary>
        public void Remove(int Amc) {
            _mvArray = fu.delete(_mvArray,Amc);
        }

        /// <summary>
        /// Removes a value
        /// </summary>
        public void Remove(int Amc, int Vmc) {
            _mvArray = fu.delete(_mvArray,Amc,Vmc);
        }

        /// <summary>
        /// Removes a value
        /// </summary>
        public void Remove(int Amc, int Vmc, int Svmc) {
            _mvArray = fu.delete(_mvArray,Amc,Vmc,Svmc);
        }

        /// <summary>
        /// Returns a count of the times a character or a substring inside a string 
        /// </summary>
        public int Dcount(string Delimiter) {
            test(Delimiter);
            // Counts the delimited pieces of the whole string; see connFunctions.dcount for how an
            // empty string is counted.
            return fu.dcount(_mvArray,Delimiter);
        }
        /// <summary>
        /// Returns a count of the times a character or a substring inside a string 
        /// </summary>
        public int Dcount(int Amc, string Delimiter) {
            test(Delimiter);
            return fu.dcount(this[Amc],Delimiter);
        }
        /// <summary>
        /// Returns a count of the times a character or a substring inside a string 
        /// </summary>
        public int Dcount(int Amc, int Vmc, string Delimiter) {
            test(Delimiter);
            return fu.dcount(this[Amc, Vmc],Delimiter);
        }
        /// <summary>
        /// Returns a count of the times a character or a substring inside a string 
        /// </summary>
        public int Dcount(int Amc, int Vmc, int Svmc, string Delimiter) {
            test(Delimiter);

            return fu.dcount(this[Amc, Vmc, Svmc],Delimiter);
        }

        /// <summary>
        /// Returns the value of the Multivalue Variable
        /// </summary>
        public override string ToString() {
            return this._mvArray;
        }

        /// <summary>
        /// Clones the object
        /// </summary>
        public object Clone() {
            //FUNCIÓN PARA HACER UNA COPIA DE UNA STRING
            byte[] bBytes=System.Text.Encoding.Default.GetBytes(this._mvArray);
            // Builds a new string instance through a byte round trip in the system default
            // encoding, so the clone never shares its buffer with the source.
            char[] cStrings=System.Text.Encoding.Default.GetChars(bBytes);
            StringBuilder source=new StringBuilder();
            source.Append(cStrings);

            return new connMvArray(source.ToString()) ;
        }

        private void test(string Value) {
            if (Value == null) throw new InvalidOperationException("The parameter can not be null") ;
        }
        private void tesval(int Amc) {
            if (Amc==0) throw new InvalidOperationException("The parameter Amc can not be 0") ;
        }
    }

    /// <summary>
    /// connColumnDefinition exposes the definition of a column of the table
    /// </summary>
    public sealed class connColumnDefinition {
        private connField Field;

        internal connColumnDefinition() {
        }

        internal connColumnDefinition(connField Field) {
            this.Field = Field;
        }

        internal void setField(connField Field) {
            this.Field = Field;
        }

        /// <summary>
        /// Get the Name of the column
        /// </summary>
        public string getName() {
            return Field.getName();
        }

        /// <summary>
        /// The Name of the column
        /// </summary>
        public string Name {
            get {
                return Field.getName();
            }
        }

        /// <summary>
        /// Get the Type of the column
        /// </summary>
        public string getType() {
            return Field.getType();
        }

        /// <summary>
        /// Get the column Number
        /// </summary>
        public int getColumnNumber() {
            return Field.getColumnNumber();
        }

        public int getD3ColumnNumber() {
            return Field.getD3ColumnNumber();
        }

        /// <summary>
        /// Get the Formula
        /// </summary>
        public string getFormula() {
            return Field.getFormula();
        }

        /// <summary>
        /// Get the conversion
        /// </summary>
        public string getConversion() {
            return Field.getConversion();
        }

        /// <summary>
        /// Get the Display name
        /// </summary>
        public string getDisplayName() {
            return Field.getDisplayName();
        }

        /// <summary>
        /// Gets the Field type
        /// </summary>
        public string getFieldType() {
            return Field.getFieldType();
        }

        /// <summary>
        /// Gets the Length of the column
        /// </summary>
        public int getLength() {
            return Field.getLength();
        }

        /// <summary>
        /// Gets the column Justification
        /// </summary>
        public string getJustification() {
            return Field.getJustification();
        }

        /// <summary>
        /// Gets the Column Type
        /// </summary>
        public string getFieldStructure() {
            return Field.getFieldStructure();
        }

        internal string getAssociation() {
            return Field.getAssociation();
        }

        /// <summary>
        /// Returns if the column is a Date or not
        /// </summary>
        public bool IsDate() {
            return Field.IsDate();
        }

        /// <summary>
        /// Returns if the column is a Time or not
        /// </summary>
        public bool IsTime() {
            return Field.IsTime();
        }

        /// <summary>
        /// Returns if the column is Treated as a numeric
        /// </summary>
        public bool IsNumeric() {
            return Field.IsNumeric();
        }

        /// <summary>
        /// Returns if the column is treated as String
        /// </summary>
        public bool IsAlpha() {
            return Field.IsAlpha();
        }

        /// <summary>
        /// Returns if the column is virtual or Not
        /// </summary>
        public bool IsVirtual() {
            return Field.IsVirtual();
        }

        /// <summary>
        /// Gets the Display Format
        /// </summary>
        public string getDisplayFormat() {
            return Field.getDisplayFormat();
        }

        /// <summary>
        /// The Read Only Property of the Column
        /// </summary>
        public bool ReadOnly {
            get {
                return Field.ReadOnly;
            }
        }

        /// <summary>
        /// Indicates if the column allows null Values
        /// </summary>
        public bool AllowDBNull {
            get {
                return Field.AllowDBNull;
            }
        }
    }

    /// <summary>
    /// connField Manages a field of the table
    /// </summary>
    /// <remarks>
    /// The connField object is obtained from the connItem object
    /// </remarks>
    public sealed class connField:ICloneable {
        /// <summary>Positions of the item id and the record in an RM-delimited read reply.</summary>
        public enum Position { ItemId = 1, Value = 2 }
        connFunctions fu = new connFunctions();
        string Nombre="";
        string Tipo="";
        int    Amc;
        string m_Formula="";
        string m_Conversion="";
        string Cabecera="";
        string fieldType="";
        int    Longitud;
        string Multi="";
        string Asociacion="";
        bool   Indexado;
        bool   IndicePrimario;
        bool   NoNulls;
        bool   NoDups;
        /// <summary>
        /// Internal so the item and the other fields in its group can set it directly without
        /// marking it changed.
        /// </summary>
        internal string Valor="";
        int Enteros;
        int Decimales;
        connEnvironment _entorno;
        string Adjust="";
        /// <summary>
        /// The server-side column number. It is also set for fields whose AMC is -1.
        /// </summary>
        int d3_colNumber;

        bool m_Modified;
        string _AllowDBNull=""; //indicates if the column allows null values
        string _ReadOnly=""; //indicates if the column is Readonly
        string _Detailset=""; //indicates the detail set of the column
        bool _DetailsetIskey;//indicates if the column controls the detail set

        connItem m_Item;
        /// <summary>
        /// Initialize a new connField object
        /// </summary>
        internal connField(connItem Item) {
            m_Item = Item;
            this.Nombre ="";
            this.Tipo="";
            this.Amc=0;
            this.m_Formula="";
            this.m_Conversion="";
            this.Cabecera="";
            this.fieldType ="";
            this.Longitud=0;
            this.Multi="";
            this.Asociacion="";
            this.Indexado= false;
            this.IndicePrimario = false;
            this.NoNulls = false;
            this.NoDups =false;
            this.Valor="";
            this._AllowDBNull="";
            _ReadOnly="";
            _Detailset="";
            _DetailsetIskey = false;
            m_Modified=false;
        }

        internal connField (string Name,string Type,int Amc
        ,int D3Amc,string Formula,string Conversion,string Header
        ,string FieldType,int Length,string Multi,string Asociation
        ,bool Indexed, bool PrimaryIndex,bool NoDups,bool NoNulls
        ,string AllowDBNull,string ReadOnly,string DetailSet,bool DetailSetIsKey,string Value,connItem Item) {
            this.Nombre = Name;
            this.Tipo = Type;
            this.Amc = Amc;
            this.d3_colNumber = D3Amc;
            this.m_Formula= Formula;
            this.m_Conversion = Conversion;
            this.Cabecera = Header;
            this.fieldType = FieldType;
            this.Longitud = Length;
            this.Multi = Multi;
            this.Asociacion = Asociation;
            this.Indexado = Indexed;
            this.IndicePrimario = PrimaryIndex;
            this.NoDups = NoDups;
            this.NoNulls = NoNulls;
            this._AllowDBNull=AllowDBNull;
            _ReadOnly=ReadOnly;
            _Detailset=DetailSet;
            _DetailsetIskey = DetailSetIsKey;
            this.Valor=Value;
            m_Modified = false;
        }

        /// <summary>
        /// Get the Name of the field
        /// </summary>
        [Obsolete("Use the Name Property")]
        public string getName() {
            return this.Nombre;
        }
        /// <summary>
        /// Get the Name of the field
        /// </summary>
        public string Name {
            get {
                return this.Nombre;
            }
        }
        internal void setName(string Name) {
            this.Nombre = Name;
        }

        /// <summary>
        /// Get the Type of the field
        /// </summary>
        [Obsolete("Use the Type property")]
        public string getType(){
            return this.Tipo;
        }
        /// <summary>
        /// Get the Type of the field
        /// </summary>
        public string Type {
            get {
                return Tipo;
            }
        }

        internal void setType(string Type) {
            this.Tipo = Type;
        }

        /// <summary>
        /// The column Number
        /// </summary>
        [Obsolete("Use AMC Property")]
        public int getColumnNumber() {
            return this.Amc;
        }

        /// <summary>
        /// The column Number
        /// </summary>
        public int AMC {
            get {
                return this.Amc;
            }
        }

        internal void setColumnNumber(int ColumnNumber) {
            this.Amc = ColumnNumber;
        }


        public int getD3ColumnNumber() {
            return this.d3_colNumber;
        }

        internal void setD3ColumnNumber(int ColumnNumber) {
            this.d3_colNumber = ColumnNumber;
        }

        /// <summary>
        /// get the Fomula
        /// </summary>
        [Obsolete("Use Formula Property")]
        public string getFormula(){
            return this.m_Formula;
        }

        /// <summary>
        /// The column associatoed Virtual Column of Openinsight
        /// </summary>
        public string Formula {
            get {
                return this.m_Formula;
            }
        }

        internal void setFormula(string Formula) {
            this.m_Formula = Formula;
        }

        /// <summary>
        /// Get the conversion
        /// </summary>
        [Obsolete("Use the Conversion Property")]
        public string getConversion(){
            return this.m_Conversion;
        }

        /// <summary>
        /// The Column Conversion
        /// </summary>
        public string Conversion {
            get {
                return this.m_Conversion;
            }
        }

        /// <summary>
        /// Date, time and numeric flags all live in the single fieldType string, so the last setter
        /// wins. "MD" and "MR" codes turn off the date flag and mark the field numeric.
        /// </summary>
        internal void setConversion(string Conversion) {
            this.m_Conversion = Conversion;
            if (Conversion.StartsWith("D"))
                setIsDate(true);
            if (Conversion.StartsWith("MT"))
                setIsTime(true);
            if (Conversion.StartsWith("MD") || Conversion.StartsWith("MR")) {
                setIsDate(false);
                setIsNumeric(true);
            }
        }

        /// <summary>
        /// Get the Display name
        /// </summary>
        [Obsolete("Use the HeaderText Attribute")]
        public string getDisplayName(){
            return this.Cabecera;
        }

        /// <summary>
        /// Get the Header Text
        /// </summary>
        public string HeaderText {
            get{
                return Cabecera;
            }
        }
        ///<summary>
        ///Set The Header Text
        ///</summary>

        internal void setDisplayName(string Cabecera) {
            this.Cabecera = Cabecera;
        }

        /// <summary>
        /// Gets the Field type
        /// </summary>
        [Obsolete("Use DataType")]
        public string getFieldType(){
            return this.fieldType;
        }

        /// <summary>
        /// Gets the Data Type
        /// </summary>
        public string DataType {
            get {
                return fieldType;
            }
        }

        internal void setFieldType(string value) {
            this.fieldType = value;
        }

        /// <summary>
        /// Gets the Length of the columns
        /// </summary>
        [Obsolete("Use the ReportLength Attribute")]
        public int getLength(){
            return this.Longitud;
        }

        /// <summary>
        /// Gets the Report Length
        /// </summary>
        public int ReportLength {
            get {
                return Longitud;
            }
        }

        ///<summary>
        ///Sets the Report Lenth
        ///</summary>

        internal void setLength(int Longi) {
            this.Longitud = Longi;
        }

        /// <summary>
        /// Gets the Column Type
        /// </summary>
        [Obsolete("Use the FieldStructure attribute")]
        public string getFieldStructure() {
            return this.Multi;
        }
        /// <summary>
        /// Gets the Column Type
        /// </summary>
        public string FieldStructure {
            get {
                return Multi;
            }
        }

        /// <summary>
        /// Gets the decimal places
        /// </summary>
        public int DecimalPlaces {
            get {
                // Reads whatever integer toInteger finds in the conversion code, for example the
                // digits of an "MD2" code.
                return fu.toInteger(Conversion);
            }
        }

        /// <summary>
        /// Gets if the column is multivalue or not
        /// </summary>
        public bool isMultivalue {
            get {
                return Multi.Equals("MV");
            }
        }

        internal void setMultivalue(string Multi) {
            this.Multi = Multi;
        }

        internal string getAssociation() {
            return this.Asociacion;
        }
        internal void setAssociation(string Asoc) {
            this.Asociacion = Asoc;
        }

        internal bool isIndexed() {
            return this.Indexado;
        }
        internal void setIndexed(bool Indexado) {
            this.Indexado = Indexado;
        }

        internal bool getPrimaryIndex() {
            return this.IndicePrimario;
        }
        internal void setPrimaryIndex(bool Primario) {
            this.IndicePrimario = Primario;
        }

        internal bool getNoDups() {
            return this.NoDups;
        }
        internal void setNoDups(bool Dups) {
            this.NoDups = Dups;
        }

        internal bool getNoNulls() {
            return this.NoNulls;
        }

        internal void setNoNulls(bool NoNulls) {
            this.NoNulls = NoNulls;
        }

        internal void setEnvironment( connEnvironment value) {
            this._entorno = value;
        }

        internal void setInternalValue(string value) {
            // On D3 servers the value is normalised before storing: numbers lose their ',' and '.'
            // characters, and dates go through iconv. Virtual fields and other servers store the
            // value as given.
            if (this._entorno.isD3() && ! IsVirtual()) { //parsing numbers for D3
                if (IsNumeric()) {
                    // The value is split on value marks only when one appears after position 0. A
                    // value that starts with a value mark is treated as a single value.
                    if (value.IndexOf(connConstants.VM) > 0) {
                        string[] vals = value.Split('\u00FD');
                        for (int i =0; i<vals.Length;i++) {
                            vals[i]=vals[i].Replace(",","");
                            vals[i]=vals[i].Replace(".","");
                        }
                        this.Valor = String.Join(connConstants.VM,vals);
                        return;
                    }
                    value = value.Replace(",","");
                    value = value.Replace(".","");
                    this.Valor = value;
                    return;
                }
                if (IsDate()) {
                    if (value.IndexOf(connConstants.VM) >=0) {
                        string[] vals = value.Split('\u00FD');
                        for (int i=0; i<vals.Length;i++) {
                            vals[i] = fu.iconv(vals[i],Conversion);
                        }
                        this.Valor = String.Join(connConstants.VM,vals);
                        return;
                    }
                    value = fu.iconv(value,Conversion);
                    this.Valor = value;
                    return;
                }
            }
            //others
            this.Valor = value;
        }

        /// <summary>
        /// The item that own the field
        /// </summary>
        public connItem  Item {
            get {
                return m_Item;
            }
            set {
                m_Item = value;
            }
        }
        public DuplicatedItems  Sinonims {
            get {
                // Fields that share this field's column number, including this one. Null when the
                // item has no group for it.
                return (DuplicatedItems)Item.DuplicatedItems[Amc];
            }
        }

        /// <summary>
        /// get the value of the field
        /// </summary>
        public string getValue(){
            return Valor;
        }

        /// <summary>
        /// Get the value in other Cell
        /// </summary>
        /// <param name="CellNumber">Identifies the row in a multivalue column</param>
        /// <returns>The value in the row in the colummn of a multivalue field</returns>
        /// <example>Demostrates the use of the method
        /// <code>
        /// string val = Item["COLUMN_NAME"].getValue(1); // Get the Value of the second row of a multivalued column
        /// </code>
        ///</example>
        public string  getValue(int CellNumber){
            // Cell positions count within attribute 1, because Valor holds a single attribute.
            return fu.extract(Valor,1,CellNumber);
        }
        /// <summary>
        /// Gets the Value in a different Cell and SubCell
        /// </summary>
        /// <returns>The value in a specific row and a specific subrrow of a multivalued column</returns>
        /// <example>
        /// <code>
        /// string val = Item["COLUMN_NAME"].getValue(1,2); // Get the Value of the second row and the third subrow of a multivalued column
        /// </code>
        /// </example>
        public string  getValue(int CellNumber,int SubCellNumber){
            return fu.extract(Valor,1,CellNumber,SubCellNumber);
        }
        ///<summary>
        /// gets the value as a double
        ///</summary>
        public double getDouble() {
            return toDouble(Valor);
        }
        ///<summary>
        /// gets the value as a double
        ///</summary>
        public double getDouble(int CellNumber) {
            return toDouble(fu.extract(Valor,1,CellNumber));
        }
        ///<summary>
        /// gets the value as a double
        ///</summary>
        public double getDouble(int CellNumber,int SubCellNumber) {
            return toDouble(fu.extract(Valor,1,CellNumber,SubCellNumber));
        }
        ///<summary>
        /// Gets the value as a DateTime
        ///</summary>
        public DateTime getDate( ) {
            return toDateTime(Valor);
        }
        ///<summary>
        /// Gets the value as a DateTime
        ///</summary>
        public DateTime getDate(int CellNumber ) {
            return toDateTime(fu.extract(Valor,1,CellNumber));
        }
        ///<summary>
        /// Gets the value as a DateTime
        ///</summary>
        public DateTime getDate(int CellNumber,int SubCellNumber ) {
            return toDateTime(fu.extract(Valor,1,CellNumber,SubCellNumber));
        }
        /// <summary>
        /// Changes the DateTime field
        /// </summary>
        public void setDate(DateTime Value) {
            // The date text depends on the current culture's short date format, and it is
            // converted to internal form with the "D" code.
            string val = Value.ToShortDateString();
            val = m_Item.Table.DataBase.BasicFunctions.iconv(val,"D");
            setValue(val);
        }

        /// <summary>
        /// Changes the DateTime field in other Cell
        /// </summary>
        public void setDate(DateTime Value, int CellNumber ) {
            string val = Value.ToShortDateString();
            val = m_Item.Table.DataBase.BasicFunctions.iconv(val,"D");
            setValue(val ,CellNumber);
        }
        /// <summary>
        /// Changes the DateTime field
        /// </summary>
        public void setDate(DateTime Value, int CellNumber,int SubCellNumber ) {
            string vals = Value.ToShortDateString();
            vals = m_Item.Table.DataBase.BasicFunctions.iconv(vals,"D");
            setValue(vals,CellNumber,SubCellNumber);
        }
        ///<summary>
        /// Sets the value as a TimeSpan
        ///</summary>
        public void setTime(TimeSpan Value) {
            // Stores seconds since midnight, and the Days part is dropped. Example: 1 h 2 min 3 s
            // is 3600 + 120 + 3 = 3723.
            string val = (Value.Hours*3600 + Value.Minutes*60 + Value.Seconds).ToString();
            setValue(val);
        }
        ///<summary>
        /// Sets the value as a TimeSpan
        ///</summary>
        public void setTime(TimeSpan Value, int CellNumber) {
            string val = (Value.Hours*3600 + Value.Minutes*60 + Value.Seconds).ToString();
            setValue(val, CellNumber);
        }
        ///<summary>
        /// Sets the value as a TimeSpan
        ///</summary>

        public void setTime(TimeSpan Value, int CellNumber,int SubCellNumber) {
            string val = (Value.Hours*3600 + Value.Minutes*60 + Value.Seconds).ToString();
            setValue(val, CellNumber,SubCellNumber);
        }
        /// <summary>
        /// Returns the field value as a TimeSpan
        /// </summary>
        public TimeSpan getTime() {
            return toTime(Valor);
        }
        /// <summary>
        /// Returns the field value as a TimeSpan
        /// </summary>
        public TimeSpan getTime(int CellNumber) {
            return toTime(fu.extract(Valor,1,CellNumber));
        }
        /// <summary>
        /// Returns the field value as a TimeSpan
        /// </summary>
        public TimeSpan getTime(int CellNumber,int SubCellNumber) {
            return toTime(fu.extract(Valor,1,CellNumber,SubCellNumber));
        }


        private string extract(int Value,int SubValue,int SubMultiValue){
            return this.fu.extract(Valor,Value,SubValue,SubMultiValue);
        }

        private string extract(int Value,int SubValue){
            return this.fu.extract(Valor,Value,SubValue,0);
        }
        private string extract(int Value) {
            return this.fu.extract(Valor,Value,0,0);
        }

        /// <summary>
        /// Sets the value of a field
        /// </summary>
        /// <param name="Data">The data that would be set to the field</param>
        public void setValue(string Data){
            if (Data==null) Data="";
            Valor=Data;
            m_Modified=true;
            // The new value is copied to every other field at the same column, so a group never
            // disagrees on its value.
            UpdateSinonims();
        }

        /// <summary>
        /// Sets the value of a field
        /// </summary>
        /// <param name="Data">The data that would be set to the field</param>
        /// <param name="CellNumber">The row of a multivalued field</param>
        /// <example>
        /// <code>
        ///    Item["COLUMN_NAME"].setValue("This Value",1);//Sets a value to the second row of a multivalued field
        /// </code>
        /// </example>
        public void setValue(string Data,int CellNumber){
            if (Data==null) Data="";
            Valor=fu.replace(Valor,1,CellNumber,Data);
            m_Modified=true;
            UpdateSinonims();
        }

        /// <summary>
        /// Sets the value of a field
        /// </summary>
        /// <param name="Data">The data that would be set to the field</param>
        /// <param name="CellNumber">The row of a multivalued field</param>
        /// <param name="SubCellNumber">The sub row of a multivalued field</param>
        public void setValue(string Data,int CellNumber,int SubCellNumber) {
            if (Data==null) Data="";
            Valor=fu.replace(Valor,1,CellNumber,SubCellNumber,Data);
            m_Modified=true;
            UpdateSinonims();
        }

        private void UpdateSinonims(){
            // Copies Valor onto every field in the group, including this one. Only the field that
            // was edited gets HasChanged. Because every non-"D" field has column -1, editing one
            // virtual field overwrites all the others.
            DuplicatedItems res = (DuplicatedItems) Item.DuplicatedItems[Amc];
            if (res == null) return;
            // A group of one has nothing to keep in step.
            if (res.Duplicated.Count <= 1) return;
            for (int i =0; i < res.Duplicated.Count; i++ ) {
                connField field = (connField)res.Duplicated[i];
                field.Valor=Valor;
            }

        }

        /// <summary>
        /// Deletes the content of a field
        /// </summary>
        public void deleteValue(){
            Valor="";
            m_Modified = true;
            UpdateSinonims();
        }

        public void deleteValue(int CellNumber) {
            Valor=fu.delete(Valor,1,CellNumber);
            m_Modified = true;
            UpdateSinonims();
        }

        public void deleteValue( int CellNumber,int SubCellNumber) {

            Valor = fu.delete(Valor,1,CellNumber, SubCellNumber);
            m_Modified = true;
            UpdateSinonims();
        }

        public void insertValue(string Data,int CellNumber) {
            Valor=fu.insert(Valor,1,CellNumber,Data);
            m_Modified = true;
            UpdateSinonims();
        }

        public void insertValue(string Data,int CellNumber,int SubCellNumber) {
            Valor = fu.insert(Valor,1,CellNumber,SubCellNumber,Data);
            m_Modified = true;
            UpdateSinonims();
        }

        internal  void setIsDate( bool value) {
            // Clearing the date flag makes the field numeric, not alphanumeric.
            if (value)  fieldType ="D";
            else fieldType = "N";
        }

        /// <summary>
        /// Returns if the Field is a Date or not
        /// </summary>
        public bool IsDate() {
            return fieldType.StartsWith("D");
        }

        internal void setIsTime(bool value) {
            // Clearing the time flag also makes the field numeric.
            if (value)  fieldType ="MT";
            else fieldType = "N";
        }
        /// <summary>
        /// Returns if the Field is a Time or not
        /// </summary>
        public bool IsTime() {
            return fieldType.StartsWith("MT");
        }

        /// <summary>
        /// Returns if the field is virtual or Not
        /// </summary>
        public bool IsVirtual() {
            // Virtual means type "C"; that type keeps setInternalValue from changing the value.
            return Tipo.Equals("C");
        }
        internal void setIsNumeric(bool value) {
            // Clearing the numeric flag makes the field alphanumeric.
            if (value)  fieldType ="N";
            else fieldType = "A";
        }

        /// <summary>
        /// Returns if the Field is Treated as a numeric
        /// </summary>
        public bool IsNumeric() {
            return fieldType.StartsWith("N");
        }

        internal void setIsAlphaNumeric(bool value) {
            // Clearing the alphanumeric flag makes the field numeric.
            if (value)  fieldType ="A";
            else fieldType = "N";
        }

        /// <summary>
        /// Returns if the Field is treated as String
        /// </summary>
        public bool IsAlpha() {
            return fieldType.StartsWith("A");
        }

        /// <summary>
        /// get the field Justification
        /// </summary>
        [Obsolete("Use TextAlign property")]
        public string getJustification() {
            return Adjust;
        }

        /// <summary>
        /// The Text Align of the column
        /// </summary>
        public string TextAlign {
            get {
                return Adjust;
            }
        }

        /// <summary>
        /// The Read Only Property of the Column
        /// </summary>
        public bool ReadOnly {
            get {
                // Only an exact "S" counts; setReadOnly turns a null or empty input into "N".
                return _ReadOnly.Equals("S");
            }
        }

        internal void setReadOnly(string value) {
            if (value == null || value.Length == 0) value="N";
            this._ReadOnly = value;
        }

        /// <summary>
        /// Indicates if the column allows null Values
        /// </summary>
        public bool AllowDBNull {
            get {
                // Only an exact "S" counts; setAllowDBNull turns a null or empty input into "S",
                // so the default is to allow nulls.
                return _AllowDBNull.Equals("S");
            }
        }
        internal void setAllowDBNull(string value) {
            if (value == null || value.Length == 0) value="S";
            this._AllowDBNull=value;
        }

        /// <summary>
        /// Gets or sets the detail set of the column
        /// </summary>
        public string DetailSetName {
            get {
                return _Detailset;
            }
            internal set {
                _Detailset= value;
            }
        }



        /// <summary>
        /// Indicates if the column control the detail set
        /// </summary>

        public bool IsColumnControler {
            get {
                return _DetailsetIskey;
            }
            internal set {
                _DetailsetIskey=value;
            }
        }

        internal void setIsColumnControler(string value) {
            if (value == null) value="";
            // "Y" in any case marks the controller column; anything else, including null, does
            // not.
            _DetailsetIskey = value.ToUpper().Equals("Y");
        }

        internal void setJustification(string value) {
            // An empty spec means width 10, left aligned.
            if (value.Length == 0) value="10L";
            int Longitud =0;
            // When both letters appear, "L" wins because it is checked last.
            if (value.IndexOf( "R") >= 0) Adjust="R";
            if (value.IndexOf( "L") >= 0) Adjust ="L";
            string cad = fu.toNumeric(value);
            Longitud=10;
            // The width comes from the digits in the spec. It falls back to 10 when there are none
            // or they will not parse. Example: "R12" gives width 12 and "R".
            if (cad.Length > 0) {
                try {
                    Longitud=int.Parse(cad);
                }catch (Exception ) {
                    Longitud=10;
                }
            }
            setLength(Longitud);

        }
        /// <summary>
        /// Gets the Display Format
        /// </summary>
        internal string getDisplayFormat() {
            // Width followed by alignment, for example "10L".
            string Long = getLength().ToString();
            return Long+this.Adjust;
        }

        /// <summary>
        /// Clones the Column
        /// </summary>
        public object Clone( ) {
            // A shallow copy, so the clone keeps the same owning item.
            return this.MemberwiseClone();
        }

        /// <summary>
        /// Treats the last ',' or '.' as the decimal point and marks it with a backslash. Example:
        /// "1.234,56" becomes "1.234\56".
        /// </summary>
        private string ParseNumber(string Text) {
            char[] chars;
            string n1,n2;
            int i;
            chars= Text.ToCharArray();
            for (i=chars.Length -1; i >=0;i--) {
                if (chars[i] == ',' || chars[i]=='.') {
                    n1=new string(chars,0,i);
                    n2=new string(chars,i+1,chars.Length -i-1);
                    return n1+"\\"+n2;
                }
            }
            return Text;
        }
        /// <summary>
        /// Gets the numeric value
        /// </summary>
        public double toDouble(string Text) {

            connFunctions fu = new connFunctions();
            string partEntera="",partDecimal="";
            double dbl=0;
            // An empty value parses as 0.
            if (Text.Length == 0) Text="0";
            Text=ParseNumber(Text);
            partEntera=fu.field(Text,"\\",1);
            partDecimal=fu.field(Text,"\\",2);
            if (partDecimal.Length == 0) partDecimal="0";
            partDecimal= fu.toNumeric(partDecimal);
            try {
                int.Parse(partDecimal);
            }catch (Exception ) {

            }

            partEntera=fu.toNumeric(partEntera);

            // Rebuilt with the current culture's decimal separator so double.Parse reads it under
            // that culture. A parse failure yields 0.
            Text= partEntera+Application.CurrentCulture.NumberFormat.NumberDecimalSeparator+partDecimal;
            try {
                dbl=double.Parse(Text);
            }catch {
                dbl=0;
            }
            return dbl;
        }

        /// <summary>
        /// Converts a string to a TimeSpan
        /// </summary>
        private TimeSpan toTime(string value ) {
            // An empty value means zero time. Otherwise the value is formatted as
            // hours:minutes:seconds and rebuilt from those parts.
            if (value.Length == 0) return TimeSpan.Zero;
            string time = fu.oconv(value,"MTHS");
            string stime = fu.field(time,":",1);
            string smin = fu.field(time,":",2);
            string ssec = fu.field(time,":",3);
            int hh = fu.toInteger(stime);
            int nn = fu.toInteger(smin);
            int ss = fu.toInteger(ssec);

            TimeSpan dt = new TimeSpan(hh,nn,ss);


            return dt;
        }
        
        private DateTime toDateTime(string value ) {
            // An empty value, or one the conversion turns into empty text, returns the current
            // time instead of failing. Other text goes to DateTime.Parse under the current
            // culture, which throws if it cannot read it.
            if (value.Length == 0) return DateTime.Now;
            string date = fu.oconv(value,"D4/");
            if (date.Length == 0) return DateTime.Now;

            return   DateTime.Parse(date) ;
        }

        ///<summary>
        /// Indicates if the value of the field had changed
        ///</summary>
        public bool HasChanged {
            get {
                return m_Modified;
            }
        }

    }

    /// <summary>
    /// A display value (Externo) paired with a key (Interno). The single-argument forms use the
    /// same text for both.
    /// </summary>
    public sealed class connValuePair {
        string Externo="";
        string Interno="";

        /// <summary>
        /// Contructor
        /// </summary>
        public connValuePair() {
        }

        /// <summary>
        /// contructor
        /// </summary>
        public connValuePair(string Value,string Key) {
            Interno=Key;
            Externo=Value;
        }

        /// <summary>
        /// constructor
        /// </summary>
        public connValuePair(string Value,int Key ) {
            Interno=Key.ToString();
            Externo=Value;
        }

        /// <summary>
        /// constructor
        /// </summary>
        public connValuePair(string Value) {
            Interno=Value;
            Externo=Value;
        }

        /// <summary>
        /// Returns an string with the data on the structure
        /// </summary>
        public string toString() {
            return (Externo);
        }

        public override string ToString() {
            return Externo;
        }

        /// <summary>
        /// Returns the value of the key
        /// </summary>
        public string getKey() {
            return Interno;
        }

        /// <summary>
        /// Changes the value of the structure
        /// </summary>
        public void SetValues(string Value,string Key) {
            Externo=Value;
            Interno=Key;
        }

        /// <summary>
        /// Changes the value of the Structure
        /// </summary>
        public void SetValues(string Value,int Key ) {
            Externo=Value;
            Interno=Key.ToString();
        }

        /// <summary>
        /// Changes the value of the structure
        /// </summary>
        public void SetValues(string Value) {
            Externo=Value;
            Interno=Value;
        }

        /// <summary>
        /// Returns the value of the structure
        /// </summary>
        public string getValue() {
            return Externo;
        }
        ///<summary>
        /// Gets or sets the key
        ///</summary>
        public string Key {
            get {
                return Interno;
            }
            set {
                Interno = value;
            }
        }
        /// <summary>
        /// Gets or Sets the display value of the structure
        /// </summary>
        public string Value {
            get {
                return Externo;
            }
            set {
                Externo = value;
            }
        }
    }

    /// <summary>
    /// The fields of one item that share a column number. getField(int) returns the first one, and
    /// UpdateSinonims keeps all of them at the same value.
    /// </summary>
    public sealed class DuplicatedItems {
        List<connField> m_Duplicated = new List<connField>();
        public  List<connField> Duplicated {
            get {
                return m_Duplicated;
            }
        }
    }
}
