using System;
using System.Collections;
namespace CaldeVel
{
	// Summary description for connRecordset.
	public sealed class connRecordset : System.IDisposable
	{
		#region Private Variables
		private string referencia = "";
		private int numRegistros = 0;
		private connTable tablaHold = null;
		// Campos de la tabla. Esta referencia se guarda una sola vez, por lo
		// que guardamos un array de campos en cada registro con la misma estructura
		// de campos.
		private connField[] fields = null;
		// PrimaryKey del registro
		private connField Key = null;
		// Llaves de cada registro
		private ArrayList Keys = null;
		// Array de registros que contiene las lineas obtenidas de la consulta.
		// La coleccion de registros ya "rota" por los caracteres especiales de
		// SelmeRel.
		// Cada registro es un String[], es decir un array de strings como cada campo.
		private ArrayList registros = null;
		private connDatabase baseDatos = null;
		// Nombre de la tabla con la que se esta trabajando. Siempre es una sola
		// tabla, ya que los registros exploded no se guardan aqui.
		private connTable[] tabla = null;
		private int indice = 0;
		// Indice que marca el registro en el que estamos en la query.
		private connColumnDefinition[] ColRecordSet = null;
		// Store the ColumnType of the ColumnNames, in order of apparition
		// Type, Size, Decimals(maybe)
		private string PrimaryKey = "";
		// Primary key for Item
		private connField f_PrimaryKey = null;
		// Primary key
		private connTable f_table = null;
		// Table
		private bool _isExploded = false;
		// Exploded o no de los datos. Este exploded corresponde con el
		// by.exp o by.exp.dsnd, pero no es "explodable".
		private bool StoredProcedure = false;
		// Xq no es una query al uso en BD, si no lo equipa al SP
		private bool HayPrimaryKey = false;
		// Para saber si la primary key esta o no esta informada.
		private int PrimaryKeyPosition = 0;
		// Position of PrimaryKey
		private connFunctions funciones = new connFunctions();
		private connConstants constantes = new connConstants();
		private string ColNotExists = "";
		// Columna que no existe.
		private bool isOk = true;
		// Si hay error en el recordset la variable pasa a false
		private string ReservedWords = "WHEN,ASSOCIATED,BY,BY-EXP,BY.EXP,BY.DSND,BY-DSND,BY-EXP-DSND,BY.EXP.DSND,WITH,WITHIN,WITHOUT,AND,OR,NE,GT,GE,LT,LE,=,#,<>,<,>,>=,<=,=<,=>,LIKE,BY-EXP-DSND,BY.EXP.DSND,NOT,EVERY";
		// Para comprobar que solo hay columnas validas
		private string Operators = "=,#,<>,<,>,>=,<=,=<,=>";
		// Operadores que indican que puede haber columnas
		private connFunctions fu = new connFunctions();
		private int m_Cache = 10000; // Number of records to load in the memory from the server
		#endregion // Private Variables


		#region Constructores
		/// <summary>
		/// Constructor de la clase
		/// </summary>
		/// <param name="Database">the database</param>
		/// <param name="TableName">The tablename</param>
		/// <param name="Criteria">The criteria.</param>
		/// <param name="SortBy">the sort by</param>
		/// <param name="ColumnNames">Column Names</param>
		/// <param name="CreateSchemaOnly">This property is active only when we want to access to the SSELECT" function only and we dont want to  waste time in calling SSELECT and GET_LISTADO. If so only the dictionary of the file will be retrieved.</param>
		internal connRecordset(connDatabase Database, string TableName, string Criteria, string SortBy, string ColumnNames, bool CreateSchemaOnly)
		{
			string[] v_Criteria						= Criteria.Split('|');
			this.CreateRecordSet(Database, TableName, v_Criteria, SortBy,  ColumnNames, CreateSchemaOnly);
		}


		/// <summary>
		/// Constructor de la clase
		/// </summary>
		/// <param name="Database">The database</param>
		/// <param name="TableName">The file name</param>
		/// <param name="Criteria">The seleccion criteria</param>
		/// <param name="SortBy">The sortby clause</param>
		/// <param name="ColumnNames">The columns to retrieve</param>
		/// <param name="RecordsInCache">The number of records to return in th first request</param>
		internal connRecordset(connDatabase Database, string TableName, string Criteria, string SortBy, string ColumnNames, int RecordsInCache)
		{
			// Values below 50 are raised to 50, so every fetch to the server asks for at least 50
			// records; for example 10 becomes 50 and 200 stays 200.
			if (RecordsInCache < 50)
				m_Cache				= 50;
			else
				m_Cache				= RecordsInCache;
			string[] v_Criteria						= Criteria.Split('|');
			this.CreateRecordSet(Database, TableName, v_Criteria, SortBy,  ColumnNames, false);
		}


		/// <summary>
		/// Constructor de la clase
		/// </summary>
		/// <param name="Database">The database</param>
		/// <param name="TableName">The file name</param>
		/// <param name="Criteria">The seleccion criteria</param>
		/// <param name="SortBy">The sortby clause</param>
		/// <param name="ColumnNames">The columns to retrieve</param>
		/// <param name="RecordsInCache">The number of records to return in th first request</param>
		internal connRecordset(connDatabase Database, string TableName, string[] Criteria, string SortBy, string ColumnNames, int RecordsInCache)
		{
			if (RecordsInCache < 50)
				m_Cache				= 50;
			else
				m_Cache				= RecordsInCache;

			// A null criteria array becomes a single empty criterion, so CreateRecordSet can trim
			// each element and join them with RM without failing.
			if (Criteria==null)
				Criteria			= new string[]{""};
			this.CreateRecordSet(Database, TableName, Criteria, SortBy,  ColumnNames, false);
		}


		/// <summary>
		/// Constructor de la clase con Stored Procedures
		/// </summary>
		/// <param name="Database">Objeto Base</param>
		/// <param name="TableName">Nombre de la tabla</param>
		/// <param name="ColumnNames">Columnas solicitadas</param>
		/// <param name="StoredProcedureName">Nombre del stored Procedure</param>
		/// <param name="Parameters">Parametros para el Stored Procedure</param>
		internal connRecordset(connDatabase Database, string TableName, string ColumnNames, string StoredProcedureName, string[] Parameters)
		{
			// Stored procedure results are always treated as exploded, and getRecord later uses
			// setValue instead of setInternalValue for them.
			this.StoredProcedure	= true;
			this._isExploded		= true;
			CreateRecordSetStoredProcedure(Database, TableName, ColumnNames, StoredProcedureName, Parameters);
		}
		
		
		#endregion	// Constructores


		#region Metodos publicos
		internal bool IsOk()
		{
			return this.isOk;
		}
		#endregion	// Metodos publicos


		#region Metodos Privados
		/// <summary>
		/// This collapses every run of spaces into one space but does not remove leading or
		/// trailing spaces; for example "  A   B " becomes " A B ". Column lists are later split on
		/// single spaces, and empty entries from repeated spaces would break the column counts.
		/// </summary>
		private string Trim(string Value)
		{
			char[] s = Value.ToCharArray();			
			System.Text.StringBuilder sb = new System.Text.StringBuilder();
			bool lastCharIsASpace = false;
			for (int i=0; i<s.Length;i++)
			{
				if (s[i] == ' ' && !lastCharIsASpace)
				{
					lastCharIsASpace = true;
					sb.Append(s[i]);
				}
				else
					if (s[i] != ' ')
				{
					lastCharIsASpace = false;
					sb.Append(s[i]);
				}
			}
			return sb.ToString();
		}


		//---------------------------------------------------------------------8<----------------      Create Recordset
		/// <summary>
		/// Metodo para crear un recordset. En el se hace la consulta a la base de datos,
		/// se obtiene la referencia de consulta y se asigna el diccionario a la misma.
		/// </summary>
		/// <param name="DataBase">the database</param>
		/// <param name="TableName">The tablename</param>
		/// <param name="Criteria">The criteria.</param>
		/// <param name="SortBy">the sort by</param>
		/// <param name="ColumnNames">Column Names</param>
		/// <param name="CreateSchemaOnly">This property is active only when we want to access to the SSELECT" function only and we dont want to  waste time in calling SSELECT and GET_LISTADO. If so only the dictionary of the file will be retrieved.</param>
		private void CreateRecordSet(connDatabase DataBase, string TableName, string[] Criteria, string SortBy,  string ColumnNames, bool CreateSchemaOnly)
		{
			connDatabase v_DataBase					= DataBase;
			// TableName is dereferenced here, before the null check below, so a null TableName
			// fails here with a NullReferenceException and never reaches the ArgumentException.
			string v_TableName						= TableName.Trim();
			string[] v_Criteria						= new string[Criteria.Length];
			for (int i=0; i<v_Criteria.Length;i++)
				v_Criteria[i] = Criteria[i].Trim();
			string v_SortBy							= SortBy.Trim();
			string v_ColumnNames					= Trim(ColumnNames).Trim();
			this.baseDatos							= v_DataBase;
			this.numRegistros						= 0;
			if (TableName == null || TableName.Length==0)
				throw(new System.ArgumentException("The table can not be null or empty","TableName"));

			this.tabla						= new connTable[1];
			this.tabla[0]					= this.baseDatos.getTable(TableName);
			
			if (!this.tabla[0].open())
			{
				this.isOk					= false;
				throw(new System.Exception("Can not open the table: " + TableName));
			}
			connItem item							= this.tabla[0].createItem();
			this.PrimaryKey							= item.getPrimaryKey().getName();
			this.f_table							= this.tabla[0];
			this.f_PrimaryKey						= item.getPrimaryKey();
			// We need the PrimaryKey name always. So, if it's not informed
			// we add it properly.
			if (v_ColumnNames.Equals("*"))
			{
				v_ColumnNames					= "";
				connField[] v_TableFields		= item.getFields();
				for (int i=0; i < v_TableFields.Length;i++)
					v_ColumnNames				= v_ColumnNames + " " + v_TableFields[i].getName();
				v_ColumnNames	= v_ColumnNames.Trim();
			}
			if (!testColumnsExists(v_ColumnNames))
			{
				this.isOk							= false;
				throw(new System.Exception("The Columname " + this.ColNotExists + " does not exists in the table"));
			}
			if (v_Criteria.Length > 0)
			{
				for(int i=0; i < v_Criteria.Length;i++)
					if (v_Criteria[i].Length > 0)
						if (!testColumnsExists(v_Criteria[i]))
					{
						this.isOk					= false;
						throw(new System.Exception("The Columname " + this.ColNotExists + " does not exists in the table"));
					}
			}
			if (v_SortBy.Length > 0)
			{
				if (!testColumnsExists(v_SortBy))
				{
					this.isOk							= false;
					throw(new System.Exception("The Columname " + this.ColNotExists + " does not exists in the table"));
				}
			}

			this.HayPrimaryKey						= false;
			// The position is the index of the first column whose AMC is 0, counted over the
			// space-separated list. It is -1 when no such column is present.
			PrimaryKeyPosition						= this.GetPositionPrimaryKey(v_ColumnNames);
			this._isExploded						= IsExploded(v_SortBy);

			// For a non-exploded sort, the key column is appended when it is missing, so each row
			// carries its key. When the key is already present, the environment-specific ID
			// suppression word is appended instead.
			if (!IsExploded(v_SortBy))
			{	// queremos todos los resultados de esa select
				if (PrimaryKeyPosition < 0)	// Necesito la ID al menos
				{
					// After this append, PrimaryKeyPosition points at the last column, and
					// HayPrimaryKey stays false, so getRecord does not attach a key to the record.
					v_ColumnNames					= v_ColumnNames + " " + this.PrimaryKey;
					PrimaryKeyPosition				= GetPositionPrimaryKey(v_ColumnNames);
				}
				else
				{
					HayPrimaryKey					= true;
					this.PrimaryKey					= GetPrimaryKeyName(v_ColumnNames);
					string v_ID						= "ID.SUPP";
					if (DataBase.getEnvironment().isD3())
						v_ID						= "ID-SUPP";
					if (DataBase.getEnvironment().isUniVerse())
						v_ID						= "ID.SUP";
					v_ColumnNames					= v_ColumnNames + " " + v_ID;
				}
			}
			else
			{	// queremos la sentencia select para poderla usar en out sentencias
				// explode
				string v_ID							= "ID.SUPP";
				if (DataBase.getEnvironment().isD3())
					v_ID							= "ID-SUPP";
				if (DataBase.getEnvironment().isUniVerse())
					v_ID							= "ID.SUP";
				v_ColumnNames						= v_ColumnNames + " " + v_ID; // Añadimos esto para que no dependamos de la posición de las columnas
			}
			// The request is built as table, AM, criteria joined by RM, AM, sort clause, AM,
			// columns. The server answer is expected to hold the list reference in attribute 1 and
			// the record count in attribute 2.
			string v_Select							= v_TableName + connConstants.AM + string.Join(connConstants.RM, v_Criteria) + connConstants.AM + v_SortBy + connConstants.AM + v_ColumnNames;
			string v_Records;
			if (!CreateSchemaOnly)
			{
				referencia						= this.baseDatos.call("GENERAR_LISTADO", v_Select);
				// A non-empty reply with fewer than two AM-separated attributes is treated as a
				// server error message and is thrown as it stands. An empty reply passes through,
				// and the count then parses as 0.
				if (funciones.dcount(referencia, connConstants.AM) < 2 && referencia.Length > 0)
				{
					this.isOk					= false;
					throw(new System.Exception("The message from the server is: " + referencia));
				}

				v_Records						= funciones.extract(referencia, 2);
				referencia						= funciones.extract(referencia, 1);
			}
			else
			{
				this.referencia					= "";
				v_Records						= "";
			}
			try
			{
				// Any unparsable count, including the empty one in schema-only mode, leaves the
				// recordset with zero records.
				this.numRegistros					= System.Int32.Parse(v_Records);
			}
			catch(Exception)
			{
				this.numRegistros					= 0;
			}

			// Before data is fetched, the column count is the number of space-separated tokens
			// minus one, because of the appended word. Once rows exist, GetNumFields recomputes it
			// from the tokens that resolve in the dictionary.
			int v_NumeroColumnasResultado		= funciones.dcount(v_ColumnNames," ") - 1;
			this.indice							= 0;
			string v_Datos						= "";
			if (this.numRegistros > 0)
			{
				// The first batch request is reference, AM, start 0, AM, batch size, so at most
				// m_Cache rows are fetched up front.
				string v_Entrada				= referencia + connConstants.AM + "0" + connConstants.AM + this.m_Cache;
				v_Datos							= this.baseDatos.call("GET_LISTADO", v_Entrada);
				v_Records						= funciones.extract(v_Datos, 1);
				v_NumeroColumnasResultado		= GetNumFields(v_ColumnNames);

				if (!_isExploded && !HayPrimaryKey)
				{
					// When the key column was appended only to get row keys, it is dropped from
					// the visible columns. A negative result means no column resolved, and the
					// server data is thrown as the message.
					v_NumeroColumnasResultado--;
					if (v_NumeroColumnasResultado < 0)
						throw(new Exception(v_Datos));
				}
			}
			this.ColRecordSet					= new connColumnDefinition[v_NumeroColumnasResultado];
			// The columns to search
			connField[] v_Fields			= new connField[v_NumeroColumnasResultado];
			// The columns to fill
			this.fields						= new connField[v_NumeroColumnasResultado];
			item							= null;
			try
			{
				item						= this.tabla[0].createItem().Clone();
			}
			catch (System.Exception)
			{
				isOk						= false;
				return;
			}
			// Columns are read by position from the final column list, so ColRecordSet and fields
			// follow the requested order, with the appended key or ID word at the end.
			for (int i=0; i < v_NumeroColumnasResultado;i++)
			{
				string strField				= fu.field(v_ColumnNames, " ", i+1);
				ColRecordSet[i]				= new connColumnDefinition();
				ColRecordSet[i].setField(item[strField]);
				try
				{
					v_Fields[i]				= item[strField];
				}
				catch (Exception)
				{
					v_Fields[i]				= null;
				}
			}
			Array.Copy(v_Fields, fields, this.fields.Length);
			if (PrimaryKeyPosition >= 0)
			{
				this.Key					= item.getField(PrimaryKey);
				// Keys is filled by addItems in the same order as registros, so Keys[indice]
				// belongs to registros[indice].
				this.Keys					= new ArrayList(this.numRegistros);
			}
			else
			{
				this.Key					= null;
				this.Keys					= new ArrayList();
			}

			this.registros					= new ArrayList(this.numRegistros);
			if (this.numRegistros>0)
				addItems(v_Datos);
			this.isOk						= true;
		}
		#endregion	// Metodos privados


		//---------------------------------------------------------------------8<----------------      Create Recordset
		private void CreateRecordSetStoredProcedure(connDatabase DataBase, string TableName, string ColumnNames, string StoredProcedureName, string[] Parameters)
		{
			connDatabase v_DataBase				= DataBase;
			string v_TableName					= TableName.Trim();
			string v_ColumnNames				= ColumnNames.Trim();
			this.baseDatos						= v_DataBase;
			this.numRegistros					= 0;
			string v_Select;
		
			connTable v_Table					= DataBase.getTable(TableName);
			if (!v_Table.open())
			{
				this.isOk						= false;
				throw(new System.Exception("Can not open the table: " + TableName));
			}
			connItem item				= v_Table.createItem();
			this.PrimaryKey						= item.getPrimaryKey().getName();
			this.f_table						= v_Table;
			this.tabla							= new connTable[1];
			this.tabla[0]						= v_Table;
			this.f_PrimaryKey					= item.getPrimaryKey();
			if (v_ColumnNames.Equals("*"))
			{
				v_ColumnNames					= "";
				connField[] v_TableFields		= item.getFields();
				for (int i=0; i < v_TableFields.Length;i++)
					v_ColumnNames				= v_ColumnNames + " " + v_TableFields[i].getName();
				v_ColumnNames	= v_ColumnNames.Trim();
			}

			if (!testColumnsExists(v_ColumnNames))
			{
				this.isOk						= false;
				throw(new System.Exception("The Columname " + this.ColNotExists + " does not exists in the table"));
			}
			string v_Parameters					= "";
			if (Parameters!=null && Parameters.Length>0)
				v_Parameters					= string.Join(connConstants.AM, Parameters);

			// Stored procedure input uses RM between table, columns and parameters, and AM between
			// the parameters themselves. This differs from the AM-separated layout used by
			// GENERAR_LISTADO.
			v_Select						= v_TableName + connConstants.RM + v_ColumnNames + connConstants.RM + v_Parameters;
			referencia						= this.baseDatos.call(StoredProcedureName, v_Select);
			if (this.funciones.dcount(referencia, connConstants.AM) < 2 && referencia.Length > 0)
			{
				this.isOk					= false;
				throw(new System.Exception("The message from the server is: " + referencia));
			}
			string v_Records					= this.funciones.extract(referencia, 2);
			referencia							= this.funciones.extract(referencia, 1);
			try
			{
				this.numRegistros					= System.Int32.Parse(v_Records);
			}
			catch(Exception)
			{
				this.numRegistros					= 0;
			}
			// Here the column count is the raw token count, so ColumnNames must hold single spaces
			// between names; repeated spaces add empty columns.
			int v_NumeroColumnasResultado		= this.funciones.dcount(v_ColumnNames," ");
			this.indice							= 0;
			string v_Datos						= "";
			if (this.numRegistros>0)
			{
				string v_Entrada				= referencia + connConstants.AM + "0" + connConstants.AM + this.m_Cache;
				v_Datos							= this.baseDatos.call("GET_LISTADO", v_Entrada);
				v_Records						= this.funciones.extract(v_Datos, 1);
			}
			// COLUMNS				
			this.ColRecordSet					= new connColumnDefinition[v_NumeroColumnasResultado];
			// The columns to search
			connField[] v_Fields			= new connField[v_NumeroColumnasResultado];
			// The columns to fill
			this.fields						= new connField[v_NumeroColumnasResultado];
			string strField;
			item							= null;
			try
			{
				item						= v_Table.createItem().Clone();
			}
			catch (System.Exception)
			{
				isOk						= false;
				return;
			}
			for (int i=0; i < v_NumeroColumnasResultado;i++)
			{
				try
				{
					// The first name is taken off the front of the list on each pass. When no
					// space is left, IndexOf gives -1, Substring throws, and the whole remainder
					// is used as the last name.
					strField					= v_ColumnNames.Substring(0, v_ColumnNames.IndexOf(' '));
				}
				catch(System.Exception)
				{
					strField					= v_ColumnNames;
				}
				// With no space left, IndexOf gives -1, so Substring(0) leaves the string
				// unchanged.
				v_ColumnNames					= v_ColumnNames.Substring(v_ColumnNames.IndexOf(' ')+1);
				ColRecordSet[i]					= new connColumnDefinition();
				ColRecordSet[i].setField(item.getField(strField));
				try
				{
					v_Fields[i]					= item.getField(strField);
				}
				catch (Exception)
				{
					v_Fields[i]					= null;
				}			
			}
			Array.Copy(v_Fields, fields, this.fields.Length);
			// The key is taken as field 0 of the item. HayPrimaryKey stays false here, so
			// getRecord never sets a key for stored procedure records.
			Key									= item.getField(0);
			Keys								= new ArrayList(this.numRegistros);
			registros							= new ArrayList(this.numRegistros);
			if (this.numRegistros > 0)
				addItems(v_Datos);
			this.isOk							= true;
		}


		/// <summary>
		/// Cuando hay columnas del tipo by.exp o similar, las cambiamos a formato punto, que 
		/// supportan los sistemas Pick.
		/// </summary>
		/// <param name="v_SortBy"></param>
		/// <returns></returns>
		private string ChangeByExp(string v_SortBy)
		{
			if (!this.baseDatos.getEnvironment().isD3())
			{
				v_SortBy						= this.funciones.swap(v_SortBy, "BY-EXP", "BY.EXP");
				v_SortBy						= this.funciones.swap(v_SortBy, "BY-EXP-DSND", "BY.EXP.DSND");
				v_SortBy						= this.funciones.swap(v_SortBy, "BY-DSND", "BY.DSND");
			}
			return v_SortBy;
		}


		private bool IsExploded(string v_SortBy)
		{
			int v_IndexExplode			= v_SortBy.ToUpper().IndexOf("BY.EXP");
			int v_IndexNoExplode		= v_SortBy.ToUpper().IndexOf("BY-EXP");
			int v_IndexByExpDecr		= v_SortBy.ToUpper().IndexOf("BY.EXP.DSND");
			int v_IndexByExpDecrD3		= v_SortBy.ToUpper().IndexOf("BY-EXP-DSND");

			bool v_Explode				= false;
			if (v_IndexExplode>=0 || v_IndexNoExplode>=0 ||
				v_IndexByExpDecr>=0 || v_IndexByExpDecrD3>=0)
				v_Explode				= true;
			return v_Explode;
		}
		

		/// <summary>
		/// Comprueba que las columnas de sortby y las del diccionarios son validas.
		/// es una comprobacion para que no sean columnas informadas 
		/// erroneamente.
		/// </summary>
		/// <param name="DictNames">Columnas del diccionario</param>
		private bool testColumnsExists(string DictNames)
		{
			string v_Columns					= DictNames.Trim();
			connItem v_Item						= null;
			// Tratamiento de las columnas por operadores
			string[] v_Operators				= this.Operators.Split(',');
			for(int i=0; i<v_Operators.Length;i++)
				v_Columns						= v_Columns.Replace(v_Operators[i], " ");
			v_Columns							= v_Columns.Replace("(", "");
			v_Columns							= v_Columns.Replace(")", "");
			

			// Tratamiento de cada columna.
			string[] v_DictFields				= v_Columns.Split(' ');
			try
			{
				v_Item							= this.f_table.createItem().Clone();
			}
			catch (System.Exception)
			{
				this.ColNotExists				= "";
				return false;
			}
			connField[] v_Fields			= v_Item.getFields();
			bool DictField						= false;
			// Get the number of fields with meaning
			for (int i=0; i<v_DictFields.Length;i++)
				if (v_DictFields[i].Length != 0)
				if (v_DictFields[i].StartsWith("\""))
					DictField					= true;
				else
					if (DictField && v_DictFields[i].EndsWith("\""))
					DictField					= false;
				else
					if (!DictField &&
					this.ReservedWords.IndexOf(v_DictFields[i].ToUpper()) < 0 &&
					!v_DictFields[i].StartsWith("\"") &&
					!v_DictFields[i].StartsWith("'") &&
					!v_DictFields[i].EndsWith("\"") &&
					!v_DictFields[i].EndsWith("'") &&
					v_Item.getField(v_DictFields[i]) == null)
					{
						this.ColNotExists		= v_DictFields[i];
						return false;
					}
			return true;
		}


		/// <summary>
		/// Metodo para obtener la posicion de la PrimaryKey dentro de las columnas
		/// </summary>
		/// <param name="DictNames">Nombre de las columnas del diccionario a obtener</param>
		/// <returns>posicion dentro de las columnas donde esta la primary key</returns>
		private int GetPositionPrimaryKey(string DictNames)
		{
			connItem item				= this.f_table.createItem();
			string v_DictNames			= DictNames;
			string[] v_ColumnNames		= v_DictNames.Split(' ');
			for (int i=0; i<v_ColumnNames.Length;i++)
			{
				if (item[v_ColumnNames[i]].AMC == 0)
				{
					return i;
				}
			}
			return -1;
		}


		/// <summary>
		/// Metodo para obtener el nombre de la primary key del registro
		/// </summary>
		/// <param name="DictNames">Nombre de las columnas del diccionario a obtener</param>
		/// <returns>Nombre de la key.</returns>
		private string GetPrimaryKeyName(string DictNames)
		{
			connItem item				= this.f_table.createItem();
			string v_DictNames			= DictNames;
			string[] v_ColumnNames		= v_DictNames.Split(' ');
			for (int i=0; i<v_ColumnNames.Length;i++)
			{
				if (item[v_ColumnNames[i]].AMC == 0)
				{
					return 	v_ColumnNames[i];
				}
			}
			return "";
		}


		/// <summary>
		/// Metodo para obtener el número de campos validos del select
		/// </summary>
		/// <param name="DictNames">Campos del diccionario</param>
		/// <returns>Numero de campos validos que hay en el item</returns>
		private int GetNumFields(string DictNames)
		{
			int v_Numero					= 0;
			string v_DictNames				= DictNames.Trim();
			connItem v_Item					= null;
			v_DictNames						= v_DictNames.Replace("(", "");
			v_DictNames						= v_DictNames.Replace(")", "");
			string[] v_ColumnNames			= v_DictNames.Split(' ');
			try
			{
				v_Item							= this.f_table.createItem().Clone();
			}
			catch (System.Exception)
			{
				this.ColNotExists			= "";
				return 0;
			}
			connField[] v_Fields			= v_Item.getFields();
			// Get the number of fields with meaning
			for (int i=0; i<v_ColumnNames.Length;i++)
			{
				if (v_Item[v_ColumnNames[i]] != null)
					v_Numero++;
			}
			return v_Numero;
		}


		public void Dispose()
		{
			// Only the table is closed. The server list reference is left as it is.
			if (tabla.Length>0)
				tabla[0].close();
		}


		void System.IDisposable.Dispose()
		{
			Dispose();
		}


		/// <summary>
		/// Metodo para ir añadiendo nuevos registros al recordset
		/// </summary>
		/// <param name="entrada">Lo que devuelve c++ como recordset</param>
		private void addItems(string entrada)
		{
			// Char 254 separates records and char 253 separates columns inside a record. Char 129
			// inside a column value is turned back into 253 after the split.
			string[] registrosSalto		= entrada.Split(System.Convert.ToChar(254));
			int i = 0 , j, k;
			string temporal, temporal2;
			string [] registro;
			int fieldsLength			= fields.Length;
			int anadidos				= 0;
			bool isDynamicArray			= this.baseDatos.getEnvironment().isD3();
			int serverVersion			= this.funciones.toInteger(this.baseDatos.getEnvironment().getServerVersion());

			// Split in records, and for each one create Record with Columns
			for (k = registrosSalto.Length, i=0; i < k; i++)
			{
				temporal				= registrosSalto[i];

				registro				= temporal.Split(System.Convert.ToChar(253));
				// If if have more characters than Column numbers, error.
				// If have the same or less possibly is ok, with ten it could have
				// more columns that the requested. Timestamp actually have more.
				if (registro.Length>=fieldsLength)
				{
					// SYS-CODIGO can contain the Characters 253
					for (j = 0; j < fieldsLength;j++)
					{
						registro[j]		= registro[j].Replace((char)129, (char)253);
					}
					registros.Add(registro);
					if (PrimaryKeyPosition>=0)
					{
						// The key is read from the unsplit row text, attribute 1, value
						// PrimaryKeyPosition+1, so Keys holds the text of that column.
						string v_Exploded	= string.Copy(this.funciones.extract(temporal, 1, PrimaryKeyPosition+1));
						this.Keys.Add(v_Exploded);
					}
					anadidos++;
				}
				else
				{// In the case we have problems, it is the next rras to catch in order not to die
					if (i+1<k)
					{
						temporal2			= registrosSalto[i+1];
						temporal2			= temporal2.Substring(temporal2.IndexOf(Convert.ToChar(13))+1);
						registrosSalto[i+1]	= temporal2;
					}
					else if (temporal.StartsWith("**") && temporal.EndsWith("**"))
					{
						registros.Add(new string[] { temporal });
						this.Keys.Add(temporal);
						anadidos++;
					}
				}
			}
			// When having declared PrimaryKey Records there are not assigned.
			// So we need to substract the ones not taken.
			numRegistros		-= registrosSalto.Length-anadidos;
		}


		/// <summary>
		/// Metodo que devuelve los campos en formato record.
		/// Hay que tener en cuenta que el recordset apunta a registros
		/// de la BD. Los add, update y delete, se aplicaran sobre la
		/// base de datos TIEMPO REAL.
		/// </summary>
		public connRecord getRecord()
		{
			// An empty recordset returns null. Otherwise the current row must already be loaded
			// into registros.
			if (this.numRegistros==0)
				return null;
			int numFields			= fields.Length;
			string[] ListaNombres	= (string [])registros[indice];
			connField[] fieldsOut	= new connField[numFields];
			for (int i=0; i<numFields;i++)
			{
				try
				{
					// Each field is cloned from the shared template, so records never share field
					// instances. A failure leaves that column null instead of aborting the whole
					// record.
					fieldsOut[i]	= (connField)fields[i].Clone();
					fieldsOut[i].setEnvironment(this.baseDatos.getEnvironment());
					fieldsOut[i].setColumnNumber(i);

					if (!this.StoredProcedure)
						fieldsOut[i].setInternalValue(ListaNombres[i]);
					else
						fieldsOut[i].setValue(ListaNombres[i]);
				}
				catch (System.Exception)
				{
					fieldsOut[i]			= null;
				}
			}
			connRecord record		= new connRecord(fieldsOut);
			connField Llave			= null;
			// Hay que descomponer la llave del registro.
			if (this.HayPrimaryKey)
			{
				string v_Key		= (string)this.Keys[this.indice];
				try
				{
					Llave			= (connField)this.Key.Clone();
				}
				catch (System.Exception)
				{
					Llave			= null;
				}
				Llave.setValue(v_Key);
				record.setKey(Llave);
			}
			record.setTable(tabla[0]);
			record.setIsExploded(this._isExploded);
			return record;
		}


		/// <summary>
		/// Metodo para obtener las columnas de una consulta
		/// </summary>
		/// <returns>The columns in that query</returns>
		public connColumnDefinition[] getColumnDefinitions()
		{
			return this.ColRecordSet;
		}

		/// <summary>
		/// Metodo para obtener lista de Fields de este Recordset
		/// </summary>
		/// <returns>Lista de Fields de este Recordset</returns>
		public connField[] getFields()
		{
			return this.fields;
		}
		/// <summary>
		/// Metodo para situar el puntero en el registro siguiente.
		/// Si el registro siguiente es mayor que el tamaño del array,
		/// devuelve false, en caso contrario devuelve true.
		/// </summary>
		public bool moveNext()
		{
			// The cursor never moves past numRegistros-1. Because addItems lowers numRegistros for
			// dropped rows, that limit can shrink while reading.
			if (indice+1 >=this.numRegistros)
				return false;
			indice++;
			// Begins the read next records, while the server still holds rows not read
			if (indice+1>=registros.Count && registros.Count<this.numRegistros)
			{
				string v_Entrada	= referencia + connConstants.AM + connConstants.AM + this.m_Cache;
				string temporal		= this.baseDatos.call("GET_LISTADO", v_Entrada);
				registros.RemoveAt(indice);
				addItems(temporal);
			}
			return true;
		}


		/// <summary>
		/// Metodo para situar el puntero en el registro anterior.
		/// Si el registro es inferior a la posicion inicial,
		/// devuelve false, en caso contrario devuelve true.
		/// </summary>
		public bool moveBack()
		{
			// Moving back only uses rows already in memory and never calls the server.
			if (indice <=0)
				return false;
			indice--;
			return true;
		}


		/// <summary>
		/// Metodo para situar el puntero de la query al principio de todo
		/// </summary>
		public void moveFirst()
		{
			indice							= 0;
		}


		/// <summary>
		/// Metodo para situar el puntero de la query al final de todo
		/// </summary>
		public void moveLast()
		{
			// Stepping through every row with moveNext loads all remaining batches from the
			// server.
			while (moveNext())
			{
			}
		}


		/// <summary>
		/// Metodo para obtener el numero de records que hay en la query
		/// </summary>
		/// <returns>Number of records in this recordset</returns>
		public int getRecordCount()
		{
			return this.numRegistros;
		}


		/// <summary>
		/// Method to get the table from wich the records are retrieved.
		/// </summary>
		/// <returns></returns>
		public connTable getTable()
		{
			return this.f_table;
		}


		/// <summary>
		/// Records property. The number of records in this recordset.
		/// </summary>
		public int Records
		{
			get
			{
				return this.numRegistros;
			}
		}

		/// <summary>
		/// Table property. The table in this recordset.
		/// </summary>
		public connTable Table
		{
			get
			{
				return this.f_table;
			}
		}

		/// <summary>
		/// Returns the number of records retrieved from the server in cache.
		/// </summary>
		public int RecordsInCache
		{
			get
			{
				return this.m_Cache;
			}
			set
			{
				this.m_Cache			= value;
			}
		}

		/// <summary>
		/// Fields property. The fields in this recordset.
		/// </summary>
		public connField[] Fields
		{
			get
			{
				return this.fields;
			}
		}


		/// <summary>
		/// The enumerator. It requires all rows to be loaded, so don't use it
		/// when the recordset is large.
		/// </summary>
		/// <returns></returns>
		public IEnumerator GetEnumerator()
		{
			// An empty recordset returns null instead of an empty enumerator, so callers must
			// check for null. The cursor position is saved and restored, but all rows stay loaded
			// afterwards.
			ArrayList v_Records				= new ArrayList();
			if (this.numRegistros == 0)
				return null;
			int v_InitIndex					= indice;
			this.moveLast();
			this.moveFirst();
			do
			{
				v_Records.Add(this.getRecord());
			}while(this.moveNext());

			this.indice						= v_InitIndex;
			return v_Records.GetEnumerator();
		}
	}
}
