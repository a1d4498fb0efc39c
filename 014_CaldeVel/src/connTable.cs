namespace CaldeVel
{
	using System ;
	using System.Collections;
	
	///<summary>
	///This object maps the dictionary on a database on Selmerel server
	///It's a diccionary</p>
	///It must not have a public constructor
	///</summary>
	
	 
	public sealed class connTable : IDisposable, ICloneable
	{
		private connFileManager FuncFiles;
		private connFunctions Func;
		private connConstants connConstants;
		
		private string Registro = "";
		private string nombre = "";
		private string Item_Id = "";
		private string NombreIndice = "";
		private string ValorInicial = "";
		private string Handle = "";
		private string Estado = "";
		private bool closed = true;
		private char[] v_Separator = new char[]{'þ'};
		private connItem registroVacio;
		private bool IndexOk;
		private bool NoExiste;
		private bool Modificado;
		private bool Bloqueado;
		private bool ErrorComm;
		private bool Error;
		private string Indexes;
		private long tiempo;
		private long timpoDict;
		private long bytesDic;
		private string m_Result="";
		private string m_HandleDict;
		private bool disposed=false;
		private connDatabase m_DataBase;
		private connTable.DetailSet[] m_DetailSets;

		~connTable()
		{
			Dispose() ;
		}

		///<summary>
		///Used to read the last record selected from the server; DataSetToWrite
		///</summary>
		internal connTable()
		{
			FuncFiles = null;
			Func = new connFunctions();
			connConstants = new connConstants();
		}

		///<summary>
		///Used to read the last record selected from the server; DataSetToWrite
		///</summary>
		///<param name="TableName">this table name</param>
		 
		internal connTable(string TableName)
		{
			FuncFiles = null;
			Func = new connFunctions();
			connConstants = new connConstants();
			nombre = TableName;
		}

		///<summary>
		///This is a constructor where you only has to pass the table name.
		///You may read the writing system to view how it works.
		///</summary>
		///<param name="TableName">this table name</param>
		 
		
		internal connTable(string nombreTabla, connDatabase DataBase)
		{
			Func = new connFunctions();
			connConstants = new connConstants();
			nombre = nombreTabla;
			m_DataBase = DataBase;
			// The file manager comes from the database, and the table is opened at once. The other
			// constructors leave FuncFiles null, so open() returns false until setFileManager is
			// called.
			FuncFiles = m_DataBase.getFileManager();
			open();
		}
		
		///<summary>
		///This method creates a Selmerel connection.
		///It's mandatory to call close function when it is not needed anymore.
		///</summary>
		 
		
		public bool open()
		{
			long i,f;
			
			DateTime dt=DateTime.Now;
			i = dt.Ticks;
			f = 0;
			
			if(!isClosed)
				return true;
			
			if(nombre == null)
				return false;
			
			if(FuncFiles == null)
				return false;
			
			string tm;
			
			tm = FuncFiles.OpenFile(nombre);
			if( tm.CompareTo("-1") == 0 )
			{
				Error = true;
				NoExiste = true;
				return false;
			}
			string[] parts;
			// The open reply has up to two parts split on 0x7F. The first is the RM-delimited
			// header with the handle and indexes. The second, when present, is the dictionary text
			// kept in m_Result. createItem then builds the dictionary from it instead of asking
			// the server again.
			parts = tm.Split('\x007f');
			tm=parts[0];
			m_Result = "";
			if(parts.Length  > 1)
				m_Result = parts[1];
			Handle = Func.field(tm,connConstants.RM,(int)connItem.RECNO.Handle);
			
			if(Handle.Length == 0)
			{
				Error = true;
				ErrorComm = true;
				Estado = tm;
				return false;
			}
			
			Indexes = Func.field(tm,connConstants.RM,(int)connItem.RECNO.Indexes);
			
			//Creates the empty item
			registroVacio = createItem();
			if (registroVacio == null)
			{
				Error = true;
				return false;
			}
			registroVacio.setFileManager(FuncFiles);
			registroVacio.setHandle(Handle);
			registroVacio.setTable(this);
			
			// The state flags are reset only after the template is built, so flags set while
			// building the dictionary do not survive a successful open.
			Item_Id ="";
			IndexOk=false;
			NoExiste=false;
			Bloqueado=false;
			ErrorComm=false;
			Error=false;
			closed = false;
			
			f = DateTime.Now.Ticks;
			
			// The open time is measured in DateTime ticks of 100 ns, so 2,500,000 ticks is 0.25 s.
			// It is read back through getTimeOpen().
			tiempo = f - i;
			
			return true;
		}
		
		///<summary>
		///Closes the connection.
		///When it is not necessary to read from/write into this file
		///this method must be called.
		///If it's not called, the Garbage Collector will do it in the
		///finalize method
		///</summary>
		 
		 
		
		///<summary>
		///This method will be called from database objects.
		///Due to Microsofts framework impossible to call the garbage collector
		///to clear fields, every database will have the last opened table
		///and a count, so when all "instances" are called to close
		///the database will call the RealClose method.
		///The same applies to the other objects, detailset, field and item
		///</summary>
		
		public bool close()
		{
			// The file is really closed through RealClose only when the database decides that no
			// instance still uses it.
			return m_DataBase.RemoveTableInstance(this);
		}
		
		
		

		internal bool RealClose()
		{
			if(closed)
				return true;
			if(nombre == null)
				return false;
			
			if(FuncFiles == null)
				return false;
			
			if(Handle.Length == 0)
				return false;
			
			// The template is dropped so the next open() builds the dictionary again. Locks on the
			// handle are released before the file is closed.
			registroVacio = null;
			FuncFiles.release(Handle);
			// closed takes the result of CloseFile, so the table counts as open after a failed
			// close.
			closed = FuncFiles.CloseFile(Handle);
			return closed;
		}
		
		
		
		///<summary>
		///Refreshes the whole table
		///</summary>
		 
		
		public void Refresh()
		{
			if(closed)
				throw new Exception("The connection has not been opened");
			
			// open() returns at once unless the table is closed, so it can reopen only if
			// RealClose succeeded.
			RealClose();
			open();
		}
		
		///<summary>
		///Creates an item item using the m_Result of the table.open()
		///</summary>
		 
		private connItem getDiccionario()
		{
			connItem nuevoDiccionario = new connItem(m_Result);
			
			//Generate DetailSets
			this.GenerateDetailSet(nuevoDiccionario.Fields);
			
			nuevoDiccionario.setTable(this);
			nuevoDiccionario.setFileManager(FuncFiles);
			return nuevoDiccionario;
		}
		
		///<summary>
		///Creates a new item everytime it is called.
		///If the table name is "12,3894,DLD.PATADDICT_CARTA" it opens the dictionary in the
		///server and generates the dictionary, otherwise it generates an empty dictionary
		///</summary>
		 
		

		private connItem getDiccionario(string viejo)
		{
			connItem nuevoDiccionario;
			string handleDict;
			long i,f;
			string CD;
			string Resultado;
			
			DateTime dt=DateTime.Now;
			i = dt.Ticks;

			f = 0;
			
			// The dictionary file is named after the first comma-separated part of the table name.
			// The handle kept for it is the first RM field of the open reply.
			CD = Func.field(nombre,",",1);
			
			handleDict = FuncFiles.OpenFile("DICT " + CD);
			
			handleDict = Func.field(handleDict,connConstants.RM,1);
			Resultado = "";
			
			try
			{
				Resultado = FuncFiles.subrutina("GET_DICTS", CD);
			}
			catch (Exception ex)
			{
				NoExiste = true;
				return null;
			}
			
			// Both a thrown call and a "-1" reply mark the table as not existing and give back
			// null instead of a dictionary.
			if(Resultado == "-1")
			{
				NoExiste=true;
				return null;
			}
			
			m_Result = Resultado;
			m_HandleDict =  handleDict;
			nuevoDiccionario = new connItem(Resultado);
			nuevoDiccionario.setHandleDict(handleDict);
			nuevoDiccionario.setTable(this);
			nuevoDiccionario.setFileManager(FuncFiles);
			
			//Generate DetailSets
			this.GenerateDetailSet(nuevoDiccionario.getFields());
			
			f = DateTime.Now.Ticks;
		
			timpoDict = f - i;
			
			return nuevoDiccionario;
		}

		/// <summary>
		/// Creates an item based on dictionary results.
		/// Every item will be empty.
		/// Useful for creating several dictionaries for inserting
		/// </summary>
		/// <returns>The new item</returns>
		public connItem createItem()
		{
			// The first call builds the template, caches it in registroVacio and returns that same
			// instance. Later calls build a separate empty item from m_Result each time, so
			// changes to one do not reach the template.
			if(registroVacio == null)
			{
				//The initial dictionary
				if(m_Result.Length > 0)
					registroVacio = getDiccionario();
				else
					registroVacio = getDiccionario("");
				// No dictionary, no item.
				if (registroVacio == null)
					return null;

				registroVacio.setValue("");
				registroVacio.setHandle(Handle);
				registroVacio.setTable(this);
				registroVacio.setFileManager(FuncFiles);

				return registroVacio;
			}
			else
			{
				try
				{
					connItem item =  new connItem(m_Result);
					item.setHandleDict(m_HandleDict);
					item.setHandle(Handle);
					item.setTable(this);
					item.setFileManager(FuncFiles);
					item.setValue("");
					return item;
				}
				catch(Exception e)
				{
					// A failure while building a later item gives back null rather than an
					// exception.
					return null;
				}
			}
		}

		///<summary>
		///Reads a single record in the table.
		///The field itemId will be set to empty
		///In the local record will be no data
		///</summary>
		///<param name="clavePrimaria">The primary key of the new item</param>
		///<param name="Locktype">true indicates a pessimistic lock, otherwise an optimistic lock</param>
		
		
		
		private connItem read(string clavePrimaria, bool Locktype)
		{
			connItem nuevoItem=null;
			try{
			// Every read starts from a copy of the template, so the caller never gets the shared
			// empty item.
			nuevoItem = (connItem)registroVacio.Clone();
			}catch(Exception e){return null;}
			
			nuevoItem.setValue(clavePrimaria);
			
			Item_Id = clavePrimaria;
			string rawResults;
			if(!Locktype)
			{
				rawResults = FuncFiles.read(Handle,clavePrimaria);
				// On a failed read the item keeps only the key. isNew and isLocked then report
				// "-1" and "-2" respectively, as set by ControlReg.
				if(!ControlReg(rawResults))
				{
					nuevoItem.setIsNew(isNew);
					nuevoItem.setItemLocked(isLocked);
					return nuevoItem;
				}
			}
			else
			{
				rawResults = FuncFiles.readu(Handle,clavePrimaria);
				if(!ControlReg(rawResults))
				{
					nuevoItem.setIsNew(isNew);
					nuevoItem.setItemLocked(isLocked);
					return nuevoItem;
				}
			}
			
			Item_Id = string.Copy(clavePrimaria);
			Registro = string.Copy(rawResults);
			
			// The key becomes the first attribute of the item value, the same key-first layout
			// that getItem() builds with AM.
			rawResults = Func.insert(rawResults,1,clavePrimaria);
			nuevoItem.setValue(string.Copy(rawResults));
			
			nuevoItem.setIsNew(false);
			return nuevoItem;
		}
		
		internal connItem getItem(bool isPessimistic)
		{
			connItem nuevoItem=null;
			try{
			nuevoItem = (connItem)registroVacio.Clone();
			}catch(Exception e){return null;}
			
			// The item is rebuilt from the last record held in the table, with the key and the
			// record joined by AM.
			string val = Item_Id + connConstants.AM + Registro;
			nuevoItem.setValue(string.Copy(val));
			return nuevoItem;
		}
		
		///<summary>
		///Reads the specified item from the database and returns a connItem
		///</summary>
		///<param name="ItemId">The new item Id</param>
		
		
		public connItem getItem(string ItemId, bool isPessimistic)
		{
			return read(ItemId,isPessimistic);
		}
		
		///<summary>
		///Read that item optimistic.
		///The Key ItemId will be set to empty since the first create item method must be called
		///</summary>
		
		public connItem getItem(string ItemId)
		{
			return read(ItemId,false);
		}
		

		///<summary>
		///This method will return a connItem with the local registry
		///If no record where successfully read, it will create a new item.
		///</summary>
		
		public connItem getItem()
		{
			connItem nuevoItem= null;
			try
			{
				nuevoItem = registroVacio.Clone();
			}
			catch (Exception ex)
			{
				return null;
			}

			nuevoItem.setValue(string.Copy(Item_Id + connConstants.AM + Registro));
			return nuevoItem;
		}
		
		///<summary>
		///This method will save the connItem data into the database.
		///It writes all datalayers.
		///</summary>
		///<param name="Item">The item to write</param>
		
		public bool setItem(connItem Item)
		{
			if(isClosed)
			{
				try {throw new InvalidOperationException("The table is closed");}
				catch(Exception e){}
				return false;
			}
			
			bool returnWrite=false;
			// The item is rebound to this table's handles before writing, so an item created
			// elsewhere is written through this table. Any exception from the write becomes a
			// false result.
			Item.setHandleDict(m_HandleDict);
			Item.setHandle(Handle);
			Item.setTable(this);
			Item.setFileManager(FuncFiles);
			
			try
			{
				returnWrite = Item.write();
			}
			catch(Exception e)
			{
				return false;
			}

			// The table's lock flag follows what the item reports after the write.
			Bloqueado = Item.ItemLockedInServer;
			return returnWrite;
		}
		
		///<summary>
		///This method will delete a record based on the ItemId on the item pased.
		///If an error ocurred in communications, the deletion was not successful.
		///May lokk for the LOCKEDBY field and the status connItem
		///</summary>
		///<param name="Item">The instance to delete</param>
		
		public bool DeleteItem(connItem Item)
		{
			string primaryKeyField;
			primaryKeyField = Item.getPrimaryKey().getValue();
			return DeleteItem(primaryKeyField);
		}
		
		///<summary>
		///Dangerous!!! Will clear the file.
		///</summary>
		public bool clearFile()
		{
			string rResult;
			
			if(isClosed)
				return false;
			
			rResult = FuncFiles.clearfile(Handle);

			if(!ControlReg(rResult))
			{
				Registro = "";
				Item_Id = "";
				return false;
			}
			
			Registro="";
			Item_Id = "";
			return true;
		}

		/// <summary>
		/// Reads a single record in the table.
		/// The field itemId will be set to empty
		/// In the local record will be no data
		/// </summary>
		/// <param name="ItemId">The ItemId to read</param>
		public bool Read(string ItemId)
		{
			Item_Id = ItemId;
			Registro = (string)FuncFiles.read(Handle, Item_Id);

			if(!ControlReg())
				return false;
			
			Modificado=false;
			
			return true;
		}
		
		/// <summary>
		/// Reads a single record in the table in a pessimistic way
		/// The field itemId will be set to empty and the local record will be empty
		/// If the registry was not found the error and message could be retrieved
		/// by the MessageInDetail, Message and Error properties of this table.
		/// </summary>
		/// <param name="ItemId">The item id of the record</param>
		public bool ReadU(string ItemId)
		{
			Item_Id = ItemId;
			Registro = (string)FuncFiles.readu(Handle, Item_Id);
			
			if(!ControlReg())
				return false;
			
			Modificado=false;
			return true;
		}
		
		/// <summary>
		/// Writes the record loaded in the table
		/// in the server.
		/// </summary>
		/// <returns>If the write was OK or not</returns>
		public bool Write()
		{
			if(Item_Id.Length==0)
				return false;
			// Registro is copied before the write because ControlReg replaces it with the server
			// reply. The copy is put back so the table still holds the record that was sent.
			string tempRegistro = string.Copy(Registro);
			
			string rResult = FuncFiles.write(Handle, Item_Id, Registro);
			
			Modificado=false;
			bool returnControlReg = ControlReg(rResult);
			Registro = string.Copy(tempRegistro);
			
			return returnControlReg;
		}

		/// <summary>
		/// Writes the current record in a pessimistic way, so
		/// the record is still locked for the user after
		/// this method call
		/// </summary>
		/// <returns>If the write was successful</returns>
		public bool WriteU()
		{
			if(Item_Id.Length==0)
				return false;
			string tempRegistro = string.Copy(Registro);
			
			string rResult = FuncFiles.writeu(Handle, Item_Id, Registro);
			
			Modificado=false;
			
			bool returnControlReg = ControlReg(rResult);
			Registro = string.Copy(tempRegistro);
			
			return returnControlReg;
		}
		
		///<summary>
		///Writes the specified record in the server in a pessimistic way</p>
		///The record is still locked for the current user afterwards
		///</summary>
		///<param name="ItemID">The new item id</param>
		///<param name="Record">The data to write to the file</param>
		 
		
		public bool WriteU(string ItemID, string Record)
		{
			if(ItemID.Length==0)
				return false;
			string tempRegistro = string.Copy(Registro);
			
			string rResult = FuncFiles.writeu(Handle, ItemID, Record);
			
			Modificado=false;
			
			bool returnControlReg = ControlReg(rResult);
			Registro = string.Copy(tempRegistro);
			
			return returnControlReg;
		}

		///<summary>
		///Writes the specified record in the server
		///</summary>
		///<param name="ItemID">The new item id</param>
		///<param name="Record">The data to write to the file</param>
		
		
		public bool Write(string ItemID, string Record)
		{
			if(ItemID.Length==0)
				return false;
			// Record is written under ItemID, but the table's own Registro is saved and restored,
			// so the loaded record and Item_Id stay as they were.
			string tempRegistro = string.Copy(Registro);
			
			string rResult = FuncFiles.write(Handle, ItemID, Record);
			
			Modificado=false;
			bool returnControlReg = ControlReg(rResult);
			
			Registro = string.Copy(tempRegistro);
			
			return returnControlReg;
		}
		
		///<summary>
		///Releases an item. All items from fileManager Handle
		///This is a connectivity method
		///</summary>
		
		public bool ReleaseAll()
		{
			
			// Only "-1" counts as a failed release. Any other reply is success.
			if( FuncFiles.release(Handle) == "-1" )
				return false;
			
			return true;
		}
		
		///<summary>
		///Releases an item from the server
		///</summary>
		
		public bool Release()
		{
			// An empty key is replaced with a fixed placeholder so the release call always gets an
			// id. The placeholder stays in Item_Id afterwards.
			if(Item_Id.Length == 0)
				Item_Id = "999_MSG_EMPTY_999";

			if( FuncFiles.release(Handle, Item_Id) == "-1" )
				return false;

			return true;
		}
		
		///<summary>
		///Releases the specified item
		///</summary>
		///<param name="ItemId">The item to release</param>
		
		
		public bool Release(string ItemId)
		{
			if( FuncFiles.release(Handle, ItemId) == "-1" )
				return false;
			
			return true;
		}
		
		///<summary>
		///Deletes an item from the server from the ItemId of this table
		///The local record is not cleared.
		///</summary>
		
		
		
		public bool DeleteItem()
		{
			string tempRegistro = string.Copy(Registro);

			string rResult = FuncFiles.delete(Handle, Item_Id);
			Modificado=false;
			
			bool returnControlReg = ControlReg(rResult);
			Registro = string.Copy(tempRegistro);
			
			return returnControlReg;
		}
		
		///<summary>
		///Deletes a single item from the server
		///The local record is not cleared.
		///</summary>
		///<param name="ID">ItemId to delete</param>
		
		
		
		public bool DeleteItem(string Id)
		{
			string tempRegistro = string.Copy(Registro);

			string rResult = FuncFiles.delete(Handle, Id);
			Modificado=false;
			
			bool returnControlReg = ControlReg(rResult);
			Registro = string.Copy(tempRegistro);
			
			return returnControlReg;
		}
		
		
	
		
		///<summary>
		///Sets the Index in the server
		///</summary>
		///<param name="Nombre_Dict">The dictionary name of the index</param>
		///<param name="Posicion">The position of the index</param>
		///<param name="ValorInicial">The value from where the search in the database will begin</param>
		 
		 
		
		private bool SetIndex(string Nombre_Dict, string Posicion, string ValorInicial)
		{
			if(!FuncFiles.setindex( Handle, Nombre_Dict, Posicion, ValorInicial ))
			{
				IndexOk = false;
				return false;
			}

			NombreIndice = Nombre_Dict;
			this.ValorInicial = ValorInicial;
			
			IndexOk = true;
			return true;
		}
		
		///<summary>
		///Reads the next item in te server based on the index
		///It must be called either Read or ReadZ before
		///connItem.ItemId and local record will be set with the result of this operation
		///</summary>
		
		private bool ReadFwd()
		{
			// SetIndex must have succeeded first. Otherwise nothing is sent to the server.
			if(!IndexOk)
				return false;

			Registro = FuncFiles.readfwd(Handle);

			if(!ControlReg())
				return false;

			// A successful index reply carries the item id and the record as separate RM fields.
			// The positions come from connField.Position.
			Item_Id = Func.field(Registro,connConstants.RM,(int)connField.Position.ItemId);
			Registro = Func.field(Registro,connConstants.RM,(int)connField.Position.Value);
			
			Modificado=false;
			
			return true;
		}
		
		///<summary>
		///Reads the next item in te server based on the index in a pessimistic way</p>
		///It must be called either Read or ReadZ before
		///connItem.ItemId and local record will be set with the result of this operation
		///</summary>
		 
		
		private bool ReadFwdu()
		{
			if(!IndexOk)
				return false;

			Registro = FuncFiles.readfwdu(Handle);

			if(!ControlReg())
				return false;

			Item_Id = Func.field(Registro,connConstants.RM,(int)connField.Position.ItemId);
			Registro = Func.field(Registro,connConstants.RM,(int)connField.Position.Value);
			Modificado=false;

			return true;
		}
		
		///<summary>
		///Reads the previous item in te server based on the index</p>
		///It must be called either Read or ReadZ before
		///connItem.ItemId and local record will be set with the result of this operation
		///</summary>
		
		
		private bool ReadBck()
		{
			if(!IndexOk)
				return false;

			Registro = FuncFiles.readbck(Handle);

			if(!ControlReg())
				return false;

			Item_Id = Func.field(Registro,connConstants.RM,(int)connField.Position.ItemId);
			Registro = Func.field(Registro,connConstants.RM,(int)connField.Position.Value);
			Modificado=false;

			return true;
		}
		
		///<summary>
		///Reads the previous item in te server based on the index</p>
		///It must be called either Read or ReadZ before
		///connItem.ItemId and local record will be set with the result of this operation
		///</summary>
		
		
		private bool ReadBckU()
		{
			if(!IndexOk)
				return false;

			Registro = FuncFiles.readbcku(Handle);

			if(!ControlReg())
				return false;

			Item_Id = Func.field(Registro,connConstants.RM,(int)connField.Position.ItemId);
			Registro = Func.field(Registro,connConstants.RM,(int)connField.Position.Value);
			Modificado=false;

			return true;
		}
		
		///<summary>
		///Reads all the items in a list
		///</summary>
		///<param name="ListNumber">Th new item number in a list</param>
		
		
		public bool ReadNext(string ListNumber)
		{
			Registro = FuncFiles.readnext(Handle, ListNumber);

			if(!ControlReg())
				return false;
			
			// As with the index walk, the select-list reply is split into item id and record.
			// Item_Id changes only when the reply is not an error code.
			Item_Id = Func.field(Registro,connConstants.RM,(int)connField.Position.ItemId);
			Registro = Func.field(Registro,connConstants.RM,(int)connField.Position.Value);

			Modificado=false;
			return true;
		}
		
		///<summary>
		///Checksafety for the connFileManager reading and writing operations
		///</summary>
		///<param name="Reg">register to control because it may be an error</param>
		
		
		private bool ControlReg(string Reg)
		{
			// This overwrites Registro with the server reply. Every write and delete method saves
			// Registro before calling here and restores it afterwards, so the loaded record does
			// not turn into the reply text.
			Registro = Reg;
			
			return ControlReg();
		}
			
		///<summary>
		///Checks for an error in the last operation
		///</summary>
		 
		
		private bool ControlReg()
		{
			// Every server call answers with either data or one of three codes: "-1" sets
			// NoExiste, "-2" sets Bloqueado and "-3" sets ErrorComm, and each returns false.
			// Estado keeps the raw code for getMsg() and is emptied on success. The three flags
			// are cleared first, so they only describe the latest call.
			NoExiste=false;
			Bloqueado=false;
			ErrorComm=false;

			Estado = Registro;

			if(Registro == "-1")
			{
				NoExiste=true;
				return false;
			}

			if(Registro == "-2")
			{
				Bloqueado=true;
				return false;
			}

			if(Registro == "-3")
			{
				ErrorComm=true;
				return false;
			}

			Estado = "";
			return true;
		}

		private void Consola(string Mensaje)
		{
		}
		
		///<summary>
		///Gives access to the table name.
		///It does not mean the table name of the table in the current opening.</p>
		///Only when the table name has been initialized and not used, both names will be the same
		///</summary>
		
		public string getTableName()
		{
			return nombre;
		}
		
		///<summary>
		///Modifies the actual table name
		///</summary>
		///<param name="NombreTabla">the table name</param>
		
		
		public void setTableName(string TableName)
		{
			nombre = TableName;
		}
		
		///<summary>
		/// Discovers if there was an error in last operation
		///</summary>
		internal bool getError()
		{
			return Error;
		}
		
		///<summary>
		///Retrieves the error message
		///</summary>
		
		internal string getMsg()
		{
			return Estado;
		}
		
		
		///<summary>
		///Gets and sets the item id
		///</summary>
		public string ItemID
		{
			get
			{
				return Item_Id;
			}
			set
			{
				Item_Id = value; 
			}
		}
		///<summary>
		///Returns the record in the current registro
		///</summary>
		public string Record
		{
			get
			{
				return Registro;
			}
			set
			{
			}
		}
		
		///<summary>
		///Returns the current ItemId
		///</summary>
		internal string getItId()
		{
			return Item_Id;
		}
		
		
		///<summary>
		///Set the item id to find into the table
		///It must be used when using read, write and delete item methods
		///</summary>
		///<param name="ItemId">The item to search/write/delete</param>
		public void setItemId(string ItemId)
		{
			Item_Id = ItemId;
		}

		///<summary>
		///Reads whether the item is new o an existing record
		///</summary>
		
		public bool isNew
		{
			get
			{
				return NoExiste;
			}
		}
		
		///<summary>
		///Reads wether if the item is locked
		///</summary>
		
		public bool isLocked
		{
			get
			{
				return Bloqueado;
			}
		}
		
		///<summary>
		///Wheter if the connection is actually closed
		///</summary>
		
		public bool isClosed
		{
			get
			{
				return closed;
			}
		}
		
		///<summary>
		///Internal use connfilmanager method
		///</summary>
		///<param name="value">The connFileManager instance</param>
		internal void setFileManager(connFileManager value)
		{
			FuncFiles = value;
		}
		
		///<summary>
		///Gets a copy of the connFileManager of this instance.
		///</summary>
		///<returns>
		///A connFileinstance
		///</returns>
		///
		internal connFileManager getFileManager()
		{
			return FuncFiles;
		}
		
		///<summary>
		///Frees the memory space of this object. However, this method is no more required.
		///Due to the garbage collector usage, this method is no longer required, but maintained for compatibility
		///</summary>
		
		
		public void finalize()
		{
		}
		

		///<summary>
		///Reads the selected result
		///This method will return the raw data set comming from server
		///</summary>
		
		public string getPickRecord()
		{
			return Registro;
		}
		
		///<summary>
		///Get the time in ticks that takes to open the file</p>
		///Internal comunications process that help developers to understand what is going on
		///</summary>
		
		internal long getTimeOpen()
		{
			return tiempo;
		}
		
		///<summary>
		///Obtains the time in ticks the diccionary takes to generate</p>
		///Internal comunications process that help developers to understand what is going on
		///</summary>
		
		
		internal long getTimeDict()
		{
			return timpoDict;
		}
		private void GenerateDetailSet(connField[] Fields)
		{
			string grupos="";
			
			//Removes the array
			if(m_DetailSets != null)
				m_DetailSets = null;
         
			
			//Generates the dictionary of groups
			int i;
			// The names are collected into one backslash-separated string. For example, fields in
			// "ADDR", "", "PHONE" and "ADDR" give "ADDR\PHONE\", which becomes two sets. A name is
			// skipped when its text already appears anywhere in the collected string. Fields with
			// an empty name belong to no set.
			for(i=0;i < Fields.Length;i++)
			{
				connField f = Fields[i];
				if(f.DetailSetName.Length > 0 && grupos.IndexOf(f.DetailSetName) < 0)
					grupos = grupos + f.DetailSetName + "\\" ;
			}

			// When no field names a set, m_DetailSets stays null and DetailSets returns an empty
			// array.
			if(grupos.Length==0)
				return;
			//Removed the last character
			grupos = grupos.Remove(grupos.Length-1,1);
			string[] gruposSplitted = grupos.Split("\\".ToCharArray());

			if(gruposSplitted.Length==0)
				return;
			
			ArrayList[] arrays = new ArrayList[gruposSplitted.Length];
			for(i=0;i<arrays.Length;i++)
			{
				arrays[i] = new ArrayList();
				//Fill with fields
				int j;
				for(j=0;j<Fields.Length;j++)
				{
					// Fields are matched to a set ignoring case. A field can only fall into the
					// set whose name equals its own.
					if(Fields[j].DetailSetName.ToUpper().Equals(gruposSplitted[i].ToUpper()))
						arrays[i].Add(Fields[j]);
				}
			}
			//Generate detailsets
			m_DetailSets = new connTable.DetailSet[gruposSplitted.Length];
			int k;
			//Fill the array of detailsets with public metadata about groups
			for(k=0;k < gruposSplitted.Length;k++)
			{
				m_DetailSets[k] = new connTable.DetailSet();
				m_DetailSets[k].setDetailsetName(gruposSplitted[k]);
				//getting original fields of this group
				ArrayList fieldsInDetailSetIndex = arrays[k];
				connField[] fieldsInDetailSet = new connField[fieldsInDetailSetIndex.Count];
				int j;
				for(j=0;j<fieldsInDetailSet.Length;j++)
				{
					fieldsInDetailSet[j] = (connField)fieldsInDetailSetIndex[j];
				}
				this.m_DetailSets[k].setDetailFields(fieldsInDetailSet);
			}
		}

		///<summary>
		///Internal comunications method</p>
		///Returns an array of detailsets available in this table
		///</summary>
		
	
		public connTable.DetailSet[] DetailSets
		{
			get
			{
				if(m_DetailSets == null)
					return new connTable.DetailSet[0];
				return m_DetailSets;
			}
		}

		///<summary>
		///Gets a detailset object with the name in the method
		///</summary>
		///<param name="Name">The name of the detailset to GeneratesAsocciatesFields</param>
		
		
		public connTable.DetailSet GetDetailSet(string Name)
		{
			// This gives null when the table has no sets, but throws when sets exist and none has
			// this name.
			if(m_DetailSets == null || m_DetailSets.Length == 0)
				return null;
			int i;
			for(i = 0; i < m_DetailSets.Length;i++)
			{
				// Names are compared ignoring case.
				if(m_DetailSets[i].DetailsetName.ToUpper().Equals(Name.ToUpper()))
					return m_DetailSets[i];
			}
			throw new IndexOutOfRangeException("The detailset " + Name + " does not exists");
		}

		///<summary>
		///A class to hold field grouping.
		///Detailsets are a mechanism to create dependences between fields
		///</summary>
		public class DetailSet
		{
			private string m_Name;
			private connField[] m_DetailFields;

			///<summary>
			///Only the table will be able to initilialize object of this type
			///</summary>
			
			internal DetailSet()
			{
			}

			///<summary>
			///Set the name of the detail set
			///</summary>
			///<param name="value">The name</param>
			
			
			internal void setDetailsetName(string value)
			{
				m_Name = value;
			}
			
			///<summary>
			///Retrieves the name of the detailset
			///</summary>
			
			public string DetailsetName
			{
				get
				{
					return m_Name;
				}
			}
			
			///<summary>
			///Sets the detail fieldsMetadata of the group
			///</summary>
			///<param name="value">The fieldsMetadata of the detailset</param>
			
			
			internal void setDetailFields(connField[] value)
			{
				m_DetailFields = value;
			}
			
			///<summary>
			///Gets the field of the detailset
			///</summary>
			
			public connField[] DetailFields
			{
				get
				{
					return m_DetailFields;
				}
			}
			
			///<summary>
			///Gets the column controller of the detailset
			///</summary>
			
			public connField ColumnControler
			{
				get
				{
					int i;
					// The first field flagged as column controller wins. The result is null when
					// none is flagged.
					for(i=0;i < m_DetailFields.Length;i++)
					{
						if(m_DetailFields[i].IsColumnControler)
							return m_DetailFields[i];
					}
					return null;
				}
			}


			///<summary>
			///Gets a field in the detail by it's name
			///</summary>
			///<param name="name">the field name</param>
			
			
			public connField get_Column(string name)
			{
				int i;
				for(i=0;i < m_DetailFields.Length;i++)
				{
					if(m_DetailFields[i].getName().ToUpper().Equals(name.ToUpper()))
						return m_DetailFields[i];
				}
				throw new IndexOutOfRangeException("The column name: " + name + " do not exists");
			}

			///<summary>
			///Gets a field with this amc
			///</summary>
			///<param name="amc">the amc</param>
			
			
			public connField get_ColumnAtAmc(int amc)
			{
				int i;
				for(i=0;i < m_DetailFields.Length;i++)
				{
					// Fields are matched on getColumnNumber(), not on their place in DetailFields.
					if(m_DetailFields[i].getColumnNumber() == amc)
						return m_DetailFields[i];
				}
				throw new IndexOutOfRangeException("The column name: " + amc.ToString() + " do not exists");
			}
			
			
			///<summary>
			///Gets a field at the specified index
			///</summary>
			///<param name="index">the field index</param>
			
			public connField get_Column(int index)
			{
				if(index < 0 || index >= m_DetailFields.Length)
					throw new IndexOutOfRangeException("The index is out of range");
				return m_DetailFields[index];
			}

			///<summary>
			///Gets the array index of the query string field
			///</summary>
			///<param name="name">the query string field</param>
			
			
			public int IndexOf(string name)
			{
				int i;
				for (i=0;i<m_DetailFields.Length;i++)
				{
					if (m_DetailFields[i].getName().ToUpper().Equals(name.ToUpper()))
						return i;
				}
				// -1 means no field has this name, compared ignoring case.
				return -1;
			}
		}
		
		///<summary>
		///Gives a reference of final user to the running database
		///</summary>
		
		public connDatabase DataBase
		{
			get{return m_DataBase;}
		}
		
		///<summary>
		///Frees the memory space of this object by using the Garbage Collector
		///</summary>
		
		public void Dispose()
		{
			Dispose(true);
			disposed = true;
		}

		///<summary>
		///Frees the memory space of this object by using the Garbage Collector
		///</summary>
		///<param name="disposing">Wether if you are disposing the object raising a warning</param>
		 
		public void Dispose(bool disposing)
		{
			// Only an open table is removed from the database's instance list. The disposed flag
			// is set after this call, so later calls do nothing.
			if(!disposed)
			{
				if(disposing)
				{
					//dispose managed resources
					if(closed == false)
						m_DataBase.RemoveTableInstance(this);
				}
			}
		}

		//Interface implementation
		object ICloneable.Clone()
		{
			return this.MemberwiseClone();
		}

		///<summary>
		///Clones this object
		///</summary>
		
		public connTable Clone()
		{
			connTable newTable = new connTable(nombre);
			//Copying private members
			newTable.m_DataBase = m_DataBase;
			// The clone shares the database and its file manager, and also uses the same server
			// handle as this table.
			newTable.FuncFiles = m_DataBase.getFileManager();
			newTable.Handle = Handle;
			newTable.Indexes = Indexes;
			newTable.IndexOk = IndexOk;
			newTable.Bloqueado = Bloqueado;
			newTable.closed = closed;
			newTable.m_DetailSets = DetailSets;	//Instead of copy, reference to make it faster
			newTable.m_HandleDict = m_HandleDict;
			newTable.m_Result = m_Result;
			newTable.Modificado = Modificado;
			newTable.NoExiste = NoExiste;
			newTable.NombreIndice = NombreIndice;
			// The clone starts with no current record or key, but keeps the lock and error state
			// of this table.
			newTable.Registro = string.Empty;
			newTable.Item_Id = "";
			newTable.Estado = Estado;
			newTable.ErrorComm = ErrorComm;
			newTable.Error = Error;
			newTable.m_Result = m_Result;
			// createItem runs on this table. Because registroVacio is already set, it returns a
			// newly built item rather than the cached template.
			newTable.registroVacio = createItem();
			return newTable;
		}
	}
}
