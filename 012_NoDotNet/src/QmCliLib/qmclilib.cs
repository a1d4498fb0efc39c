/*
 * Exposes the qmclilib.dll native client through one static class: each DllImport binds an export
 * by its EntryPoint name, marshals strings as ANSI and uses the cdecl convention. Public wrappers
 * turn the byte pointers the library returns into .NET strings through ConvertFromPtrToString,
 * which copies the zero-terminated bytes and then hands the buffer to QMFree. File operations and
 * variable reads follow one pattern: the native call runs inside try/catch, which turns managed
 * exceptions into QmCliLibException, then Status() is read and mapped to error codes, with 7016 or
 * 7017 becoming QMNET_ERROR. The read wrappers also pass their ErrNo out-parameter to
 * GestionGenericaErrores, which throws for the SV_ codes. The class keeps no mutable fields; file,
 * list and session numbers are plain ints handed back to the native calls.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace QmCliLib
{
	/// <summary>
	/// Clase que permite usar las funciones de QmCliLib.dll.
	/// </summary>
	/// <remarks>La clase QmCliLib permite usar las funciones de la librería QM.Cliente.Net,
	///	debidamente declaradas para el ámbito dentro del Framework .NET Microsoft. Para ello, 
	/// incorpora correctamente el EntryPoint necesario.
	///	Incorpora adicionalmente funciones para evitar agujeros de memoria y estandarización
	/// a la hora de tratar rutinas propias de QMClient.net y no propias del ámbito del Framework.NET</remarks>
	public static class QmCliLib
	{	

		/// <summary>
		/// These are the return codes GestionGenericaErrores compares with the ErrNo out-parameter
		/// of the read calls. 0 lets a read go on, and 1 to 5 each map to the QmCliLibException
		/// code of the same name.
		/// </summary>
		public const short SV_OK =0;
		public const short SV_ON_ERROR =1;
		public const short SV_ELSE =2;
		public const short SV_ERROR =3;
		public const short SV_LOCKED =4;		
		public const short SV_PROMPT = 5;
		public const short DateOffset = 24837;

		#region API Databases

		/// <summary>
		/// The managed name can differ from the export, because EntryPoint names it (Connect binds
		/// QMConnect). Connection calls return the native success flag directly, without the Status
		/// checks used by the file wrappers.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMConnect", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern bool Connect(string Host, int Port, string UserName, string Password, string Account);
		
		[DllImport("qmclilib.dll", EntryPoint = "QMConnected", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern bool Connected();

		[DllImport("qmclilib.dll", EntryPoint = "QMConnectionType", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void ConnectionType(int ConType);

		[DllImport("qmclilib.dll", EntryPoint = "QMConnectLocal", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern bool ConnectLocal(string Account);

		[DllImport("qmclilib.dll", EntryPoint = "QMConnectPool", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern bool ConnectPool(string Host, int Port, string UserName, string Password, string Account, string PoolName);

		[DllImport("qmclilib.dll", EntryPoint = "QMDisconnect", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void Disconnect();

		[DllImport("qmclilib.dll", EntryPoint = "QMDisconnectAll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void DisconnectAll();

		[DllImport("qmclilib.dll", EntryPoint = "QMGetSession", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern int GetSession();

		[DllImport("qmclilib.dll", EntryPoint = "QMlogto", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern bool Logto(string Cmnd);

		/// <summary>
		/// Private imports that return byte* hand back a buffer from the native side. Each has a
		/// public wrapper below that copies it into a string and releases it through
		/// ConvertFromPtrToString.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMRevision", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMRevision();

		[DllImport("qmclilib.dll", EntryPoint = "QMSetSession", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern int SetSession(int Session);

		[DllImport("qmclilib.dll", EntryPoint = "QMTrapCallAbort", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void TrapCallAbort(bool mode);

		#endregion

		#region API File i/o

		[DllImport("qmclilib.dll", EntryPoint = "QMClearSelect", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void ClearSelect(int ListNo);

		/// <summary>
		/// File-level imports that return void are private, so callers reach them only through
		/// wrappers that read Status() afterwards and turn failures into exceptions.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMClose", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern void QMClose(int FileNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMDelete", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern void QMDelete(int FileNo, string Id);

		[DllImport("qmclilib.dll", EntryPoint = "QMDeleteu", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern void QMDeleteu(int FileNo, string Id);

		[DllImport("qmclilib.dll", EntryPoint = "QMMarkMapping", CharSet=CharSet.Ansi, CallingConvention=CallingConvention.Cdecl)]
		public static extern void MarkMapping(int FileNo, int State);

		[DllImport("qmclilib.dll", EntryPoint = "QMSetNamespace", CharSet=CharSet.Ansi, CallingConvention=CallingConvention.Cdecl)]
		public static extern void SetNameSpace(string Name);

		/// <summary>
		/// Takes the list number as short, like QMReadNext and QMSelectPartial, while QMReadList
		/// and QMSelect take it as int.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMNextPartial", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMNextPartial(short ListNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMOpen", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern int QMOpen(string Filename);

		[DllImport("qmclilib.dll", EntryPoint = "QMPoolIdle", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void PoolIdle();

		/// <summary>
		/// ErrNo is passed by reference and written by the native call. The wrapper starts it at 0
		/// and feeds the result to GestionGenericaErrores.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMRead", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMRead(int FileNo, string Id, ref int ErrNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMReadl", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMReadl(int FileNo, string Id, bool Wait, ref int ErrNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMReadList", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMReadList(int ListNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMReadNext", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMReadNext(short ListNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMReadu", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMReadu(int FileNo, string Id, bool Wait, ref int ErrNo);

		/// <summary>
		/// Lock and release calls are public and have no wrapper, so their outcome shows only
		/// through a later Status() call by the caller.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMRecordlock", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void Recordlock(int FileNo, string Id, int UpdateLock, int Wait);

		[DllImport("qmclilib.dll", EntryPoint = "QMRelease", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void Release(int FileNo, string Id);

		/// <summary>
		/// Select and SelectIndex return nothing. The list number they fill is passed as int, while
		/// QMReadNext takes it as short.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMSelect", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void Select(int FileNo, int ListNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMSelectIndex", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void SelectIndex(int FileNo, string IndexName, string IndexValue, int ListNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMSelectLeft", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMSelectLeft(int FileNo, string IndexName, int ListNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMSelectPartial", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMSelectPartial(short FileNo, short ListNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMSelectRight", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMSelectRight(int FileNo, string IndexName, int ListNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMSetLeft", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void SetLeft(int FileNo, string IndexName);

		[DllImport("qmclilib.dll", EntryPoint = "QMSetRight", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void SetRight(int FileNo, string IndexName);

		[DllImport("qmclilib.dll", EntryPoint = "QMWrite", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern void QMWrite(int FileNo, string Id, string Data);

		[DllImport("qmclilib.dll", EntryPoint = "QMWriteu", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern void QMWriteu(int FileNo, string Id, string Data);

		#endregion

		#region API Data manipulation

		[DllImport("qmclilib.dll", EntryPoint = "QMDel", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMDel(string Src, int Fno, int Vno, int Svno);

		[DllImport("qmclilib.dll", EntryPoint = "QMExtract", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMExtract(string Src, int Fno, int Vno, int Svno);

		[DllImport("qmclilib.dll", EntryPoint = "QMIndices", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMIndices(int Fno, string Name);

		[DllImport("qmclilib.dll", EntryPoint = "QMIns", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMIns(string Src, int Fno, int Vno, int Svno, string NewData);

		/// <summary>
		/// Returns the found flag directly and reports the position through Pos. No wrapper or
		/// Status check is applied.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMLocate", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern bool Locate(string Item, string Src, int Fno, int Vno, int Svno, ref int Pos, string Order);

		[DllImport("qmclilib.dll", EntryPoint = "QMReplace", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMReplace(string Src, int Fno, int Vno, int Svno, string NewData);

		#endregion


		#region API Strings manipulation


		[DllImport("qmclilib.dll", EntryPoint = "QMChange", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern string QMChange(string Str, string OldStr, byte* NewStr, ref int Occurrences, ref int Start);

		[DllImport("qmclilib.dll", EntryPoint = "QMChecksum", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern int Checksum(string Str);

		[DllImport("qmclilib.dll", EntryPoint = "QMDcount", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern int Dcount(string Src, string Delim);

		[DllImport("qmclilib.dll", EntryPoint = "QMDecrypt", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMDecrypt(string Data, string KeyString);

		[DllImport("qmclilib.dll", EntryPoint = "QMEncrypt", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMEncrypt(string Data, string KeyString);

		[DllImport("qmclilib.dll", EntryPoint = "QMField", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMField(string Str, string Delimited, int Start, ref int Occurrences);

		/// <summary>
		/// Releases a buffer returned by the other byte* imports. ConvertFromPtrToString and
		/// ConvertFromPtrToByte call it with the start address they saved before advancing the
		/// pointer.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMFree", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern void QMFree(byte* buffer);

		[DllImport("qmclilib.dll", EntryPoint = "QMMatch", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern bool Match(string Src, string Template);

		[DllImport("qmclilib.dll", EntryPoint = "QMMatchfield", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMMatchfield(string Src, string Template, int Component);

		[DllImport("qmclilib.dll", EntryPoint = "QMEndCommand", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void EndCommand();

		[DllImport("qmclilib.dll", EntryPoint = "QMExecute", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMExecute(string Cmnd, ref int ErrNo);

		/// <summary>
		/// Unlike the other byte* imports this one is public, so a direct caller gets the raw
		/// buffer. Respond below wraps it and frees the buffer through the converter.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMResponse", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe public static extern byte* QMRespond(string Response, ref int ErrNo);

		/// <summary>
		/// Binds the export with a fixed set of twenty optional string slots. ArgCount tells the
		/// native side how many slots carry values, and unused slots go out as empty strings
		/// through the default values.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMCallx", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		extern static private int QMCallx(string Name, short ArgCount, string a1 = "", string a2 = "", string a3 = "", string a4 = "",
												string a5 = "", string a6 = "", string a7 = "", string a8 = "", string a9 = "",
												string a10 = "", string a11 = "", string a12 = "", string a13 = "", string a14 = "",
												string a15 = "", string a16 = "", string a17 = "", string a18 = "", string a19 = "", string a20 = "");

		[DllImport("qmclilib.dll", EntryPoint = "QMGetArg", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMGetArg(short ArgNo);

		[DllImport("qmclilib.dll", EntryPoint = "QMError", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMError();

		/// <summary>
		/// Gives the status that the wrappers check right after each native call.
		/// </summary>
		[DllImport("qmclilib.dll", EntryPoint = "QMStatus", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern int Status();

		[DllImport("qmclilib.dll", EntryPoint = "QMGetVar", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		unsafe private static extern byte* QMGetVar(string Name);

		#endregion

		[DllImport("qmclilib.dll", EntryPoint = "QMDebug", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.Cdecl)]
		public static extern void Debug(bool State);		

		#region API
		
		/// <summary>
		/// Copies the native revision text and frees its buffer. A null pointer yields an empty
		/// string.
		/// </summary>
		public static unsafe string Revision()
		{
			byte* p;
			string r;

			p = QMRevision();
			r = ConvertFromPtrToString(p);

			return r;
		}

		/// <summary>
		/// Closes a file number and checks the result in three steps. A managed exception from the
		/// call becomes CLOSE_FILE_ERROR with its message, and status 7016 or 7017 becomes
		/// QMNET_ERROR. Any other non-zero status becomes CLOSE_FILE_ERROR with text such as
		/// "Status = 1".
		/// </summary>
		public static void Close(int FileNo)
		{
			int iStatus;
			try
			{
				QMClose(FileNo);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.CLOSE_FILE_ERROR, ex.Message);
			}
			
			// Status is read straight after QMClose, before any other library call, so it
			// describes the close.
			iStatus = Status();
			if(iStatus == 7016 || iStatus == 7017)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);

			// SV_OK
			if (iStatus != 0)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.CLOSE_FILE_ERROR, "Status = " + iStatus.ToString());
			
		}

		/// <summary>
		/// Deletes a record by id with the same checks as Close, plus one more case: status 3022 is
		/// reported as TRIGGER_ERROR instead of DELETE_ERROR.
		/// </summary>
		public static void Delete(int FileNo, string Id)
		{
			int iStatus;

			try
			{
				QMDelete(FileNo, Id);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.DELETE_ERROR, ex.Message);
			}

			iStatus = Status();
			if(iStatus == 7016 || iStatus == 7017)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);

			// GetVar runs its own Status check in this branch. If reading @TRIGGER.RETURN.CODE
			// fails, the GET_VAR_ERROR or QMNET_ERROR from GetVar surfaces in place of
			// TRIGGER_ERROR.
			if (iStatus == 3022)
			{
				string returnCode = GetVar("@TRIGGER.RETURN.CODE");				
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.TRIGGER_ERROR);
			}

			// SV_OK
			if (iStatus != 0)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.DELETE_ERROR, "Status = " + iStatus.ToString());
		}

		/// <summary>
		/// Uses the same checks as Delete but binds QMDeleteu. The error codes raised are
		/// identical, so the exception does not show which of the two was called.
		/// </summary>
		public static void Deleteu(int FileNo, string Id)
		{
			int iStatus;

			try
			{
				QMDeleteu(FileNo, Id);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.DELETE_ERROR, ex.Message);
			}

			iStatus = Status();
			if(iStatus == 7016 || iStatus == 7017)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);

			if (iStatus == 3022)
			{
				string returnCode = GetVar("@TRIGGER.RETURN.CODE");				
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.TRIGGER_ERROR);
			}

			// SV_OK
			if (iStatus != 0)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.DELETE_ERROR, "Status = " + iStatus.ToString());
		}

		/// <summary>
		/// Returns the next entry of a partial select as text. No Status check is made, and a null
		/// pointer from the library comes back as an empty string.
		/// </summary>
		public static unsafe string NexPartial(short ListNo)
		{
			byte * p;
			string r;

			p = QMNextPartial(ListNo);
			r = ConvertFromPtrToString(p);

			return r;
		}

		/// <summary>
		/// Returns the file number from QMOpen, and consults Status only when that number is 0.
		/// Status 7016 or 7017 throws QMNET_ERROR, and other non-zero values throw OPEN_FILE_ERROR.
		/// A status of 0 lets the 0 through to the caller, who has to test for it.
		/// </summary>
		public static int Open(string Filename)
		{
			int r;
			int iStatus;

			try
			{
				r = QMOpen(Filename);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.OPEN_FILE_ERROR, ex.Message);
			}

			if (r==0) //si no ha podido abrirlo puede ser porque no existe. La llamada lo da como error pero hay que distinguir
			{
				iStatus = Status();
				if(iStatus == 7016 || iStatus == 7017)
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);

				// SV_OK
				if (iStatus != 0)
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.OPEN_FILE_ERROR, "Status = " + iStatus.ToString());
			}

			return r;
		}

		/// <summary>
		/// Rejects a null or empty id before any native call. ErrNo 0 returns the text without a
		/// Status check, and ErrNo 1 to 5 throws the matching SV_ exception. Any other ErrNo falls
		/// through to Status: for example ErrNo 4 gives SV_LOCKED, while ErrNo 9 with status 0
		/// returns the converted text.
		/// </summary>
		public static unsafe string Read(int FileNo, string Id)
		{
			bool trataGestionGenerica;
			int ErrNo=0;
			string r = "";
			byte * p;

			if (string.IsNullOrEmpty(Id))
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.ITEM_ID_NULL);

			try
			{
				// Conversion sits inside the try, so a fault while walking the buffer is also
				// reported as READ_ERROR.
				p = QMRead(FileNo, Id, ref ErrNo);
				r = ConvertFromPtrToString(p);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.READ_ERROR, ex.Message);
			}

			// Returns true only for SV_OK. A false result means ErrNo held a value outside 0 to 5,
			// and Status decides.
			trataGestionGenerica = GestionGenericaErrores(ErrNo);
			if (!trataGestionGenerica)
			{
				int iStatus = Status();
				if(iStatus == 7016 || iStatus == 7017)
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);

				// SV_OK
				if (iStatus != 0)
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.READ_ERROR, "Status = " + iStatus.ToString());
			}

			return r;
		}

		/// <summary>
		/// Follows the same flow as Read and passes the Wait flag through to QMReadl. ErrNo 4 from
		/// the call becomes SV_LOCKED here.
		/// </summary>
		public static unsafe string Readl(int FileNo, string Id, bool Wait)
		{
			int ErrNo=0;
			string r="";
			byte * p;
			bool trataGestionGenerica;

			if (string.IsNullOrEmpty(Id))
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.ITEM_ID_NULL);

			try
			{
				p = QMReadl(FileNo, Id, Wait, ref ErrNo);
				r = ConvertFromPtrToString(p);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.READ_ERROR, ex.Message);
			}

			trataGestionGenerica = GestionGenericaErrores(ErrNo);
			if (!trataGestionGenerica)
			{
				int iStatus = Status();
				if(iStatus == 7016 || iStatus == 7017)
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);

				// SV_OK
				if (iStatus != 0)
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.READ_ERROR, "Status = " + iStatus.ToString());
			}

			return r;
		}
		/// <summary>
		/// Converts the whole text returned by QMReadList. No status or error handling is applied.
		/// </summary>
		public static unsafe string ReadList(int ListNo)
		{
			byte * p;
			string r;
			p = QMReadList(ListNo);
			r = ConvertFromPtrToString(p);

			return r;
		}

		/// <summary>
		/// Fetches the next entry of a select list. A null pointer from the library comes back as
		/// an empty string, which looks the same here as an empty entry.
		/// </summary>
		public static unsafe string ReadNext(short ListNo)
		{
			byte * p;
			string r;
			p = QMReadNext(ListNo);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		/// <summary>
		/// Follows the same flow as Read and Readl but binds QMReadu. All three raise READ_ERROR
		/// for a non-zero Status outside the network codes.
		/// </summary>
		public static unsafe string Readu(int FileNo, string Id, bool Wait)
		{
			bool trataGestionGenerica;
			int ErrNo=0;
			string r="";			
			byte * p;

			if (string.IsNullOrEmpty(Id))
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.ITEM_ID_NULL);

			try
			{
				p = QMReadu(FileNo, Id, Wait, ref ErrNo);
				r = ConvertFromPtrToString(p);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.READ_ERROR, ex.Message);
			}

			trataGestionGenerica = GestionGenericaErrores(ErrNo);
			if (!trataGestionGenerica)
			{
				int iStatus = Status();
				if(iStatus == 7016 || iStatus == 7017)
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);

				// SV_OK
				if (iStatus != 0)
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.READ_ERROR, "Status = " + iStatus.ToString());
			}

			return r;
		}
		/// <summary>
		/// SelectLeft, SelectPartial and SelectRight only convert and free the returned buffer,
		/// with no Status check.
		/// </summary>
		public static unsafe string SelectLeft(int FileNo, string IndexName, int ListNo)
		{
			byte * p;
			string r;

			p = QMSelectLeft(FileNo, IndexName, ListNo);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		public static unsafe string SelectPartial(short FileNo, short ListNo)
		{
			byte * p;
			string r;
			p = QMSelectPartial(FileNo, ListNo);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		public static unsafe string SelectRight(int FileNo, string IndexName, int ListNo)
		{
			byte * p;
			string r;
			p = QMSelectRight(FileNo, IndexName, ListNo);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		/// <summary>
		/// Writes Data under Id. An exception from the call becomes WRITE_ERROR and 7016 or 7017
		/// becomes QMNET_ERROR. 3022 becomes TRIGGER_ERROR, and any other non-zero status becomes
		/// WRITE_ERROR with the status number. No empty-id check is made, unlike in the reads.
		/// </summary>
		public static void Write(int FileNo, string Id, string Data)
		{
			int iStatus;

			try
			{
				QMWrite(FileNo, Id, Data);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.WRITE_ERROR, ex.Message);
			}

			iStatus = Status();
			if(iStatus == 7016 || iStatus == 7017)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);
			
			if (iStatus == 3022)
			{
				string returnCode = GetVar("@TRIGGER.RETURN.CODE");				
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.TRIGGER_ERROR);
			}

			// SV_OK
			if (iStatus != 0)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.WRITE_ERROR, "Status = " + iStatus.ToString());
		}

		public static void Writeu(int FileNo, string Id, string Data)
		{
			int iStatus;

			try
			{
				QMWriteu(FileNo, Id, Data);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.WRITE_ERROR, ex.Message);
			}

			iStatus = Status();
			if(iStatus == 7016 || iStatus == 7017)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);
			
			if (iStatus == 3022)
			{
				// GetVar may throw before the next line; the trigger value reaches the exception
				// only when GetVar succeeds.
				string returnCode = GetVar("@TRIGGER.RETURN.CODE");				
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.TRIGGER_ERROR, returnCode);
			}

			// SV_OK
			if (iStatus != 0)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.WRITE_ERROR, "Status = " + iStatus.ToString());
		}

		/// <summary>
		/// Del, Extract, Ins and Replace pass the field, value and subvalue positions straight to
		/// the native call and return the string it builds. No Status check is made, and a null
		/// pointer yields an empty string.
		/// </summary>
		public static unsafe string Del(string Src, int Fno, int Vno, int Svno)
		{
			byte * p;
			string r;

			p = QMDel(Src, Fno, Vno, Svno);
			r = ConvertFromPtrToString(p);

			return r;
		}

		public static unsafe string Extract(string Src, int Fno, int Vno, int Svno)
		{
			byte * p;
			string r;

			p = QMExtract(Src, Fno, Vno, Svno);
			r = ConvertFromPtrToString(p);			
			
			return r;
		}

		/// <summary>
		/// Returns the native text for the given file number and name, converted and freed like the
		/// other pointer results.
		/// </summary>
		public static unsafe string Indices(int Fno, string Name)
		{
			byte * p;
			string r;

			p = QMIndices(Fno, Name);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		public static unsafe string Ins(string Src, int Fno, int Vno, int Svno, string NewData)
		{
			byte * p;
			string r;

			p = QMIns(Src, Fno, Vno, Svno, NewData);
			r = ConvertFromPtrToString(p);
			
			return r;
		}
		
		public static unsafe string Replace(string Src, int Fno, int Vno, int Svno, string NewData)
		{
			byte * p;
			string r;

			p = QMReplace(Src, Fno, Vno, Svno, NewData);
			r = ConvertFromPtrToString(p);			

			return r;
		}

		/// <summary>
		/// Decrypt and Encrypt return their result through ConvertFromPtrToString, which stops at
		/// the first zero byte, so output that contains a zero byte is cut off there.
		/// </summary>
		public static unsafe string Decrypt(string Data, string KeyString)
		{
			byte * p;
			string r;

			p = QMDecrypt(Data, KeyString);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		public static unsafe string Encrypt(string Data, string KeyString)
		{
			byte * p;
			string r;
			
			p = QMEncrypt(Data, KeyString);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		/// <summary>
		/// Occurrences is passed by reference, so the caller's variable holds whatever the native
		/// call writes into it.
		/// </summary>
		public static unsafe string Field(string Str, string Delimited, int Start, ref int Occurrences)
		{
			byte * p;
			string r;

			p = QMField(Str, Delimited, Start, ref Occurrences);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		/// <summary>
		/// Returns the component selected by Component from the native pattern match, or an empty
		/// string for a null pointer.
		/// </summary>
		public static unsafe string Matchfield(string Src, string Template, int Component)
		{
			byte * p;
			string r;

			p = QMMatchfield(Src, Template, Component);
			r = ConvertFromPtrToString(p);
			
			return r;
		}
		
		/// <summary>
		/// Returns the output text of the command. The error number comes back through ErrNo and is
		/// left for the caller to inspect rather than mapped to exceptions.
		/// </summary>
		public static unsafe string Execute(string Cmnd, ref int ErrNo)
		{
			byte * p;
			string r;
			
			p = QMExecute(Cmnd, ref ErrNo);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		/// <summary>
		/// Sends the response text through QMRespond. The returned output is converted and freed,
		/// and ErrNo is passed back to the caller unchanged.
		/// </summary>
		public static unsafe string Respond(string Cmnd, ref int ErrNo)
		{
			byte * p;
			string r;

			p = QMRespond(Cmnd, ref ErrNo);
			r = ConvertFromPtrToString(p);
			
			return r;
		}

		/// <summary>
		/// Spreads the array over the fixed slots of QMCallx by its length. With 3 elements it
		/// calls QMCallx(Name, 3, args[0], args[1], args[2]) and leaves the other seventeen slots
		/// at their empty defaults. A null array throws inside the try and is reported as
		/// CALLX_ERROR, as is any exception from the call.
		/// </summary>
		public static int Callx(string Name, string[] args)
		{
			int status;

			try
			{
				switch (args.Length)
				{
					case 1:
						status = QMCallx(Name, 1, args[0]);
						break;
					case 2:
						status = QMCallx(Name, 2, args[0], args[1]);
						break;
					case 3:
						status = QMCallx(Name, 3, args[0], args[1], args[2]);
						break;
					case 4:
						status = QMCallx(Name, 4, args[0], args[1], args[2], args[3]);
						break;
					case 5:
						status = QMCallx(Name, 5, args[0], args[1], args[2], args[3], args[4]);
						break;
					case 6:
						status = QMCallx(Name, 6, args[0], args[1], args[2], args[3], args[4], args[5]);
						break;
					case 7:
						status = QMCallx(Name, 7, args[0], args[1], args[2], args[3], args[4], args[5], args[6]);
						break;
					case 8:
						status = QMCallx(Name, 8, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7]);
						break;
					case 9:
						status = QMCallx(Name, 9, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8]);
						break;
					case 10:
						status = QMCallx(Name, 10, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9]);
						break;
					case 11:
						status = QMCallx(Name, 11, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10]);
						break;
					case 12:
						status = QMCallx(Name, 12, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10], args[11]);
						break;
					case 13:
						status = QMCallx(Name, 13, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10], args[11], args[12]);
						break;
					case 14:
						status = QMCallx(Name, 14, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10], args[11], args[12], args[13]);
						break;
					case 15:
						status = QMCallx(Name, 15, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10], args[11], args[12], args[13], args[14]);
						break;
					case 16:
						status = QMCallx(Name, 16, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10], args[11], args[12], args[13], args[14], args[15]);
						break;
					case 17:
						status = QMCallx(Name, 17, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10], args[11], args[12], args[13], args[14], args[15], args[16]);
						break;
					case 18:
						status = QMCallx(Name, 18, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10], args[11], args[12], args[13], args[14], args[15], args[16], args[17]);
						break;
					case 19:
						status = QMCallx(Name, 19, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10], args[11], args[12], args[13], args[14], args[15], args[16], args[17], args[18]);
						break;
					case 20:
						status = QMCallx(Name, 20, args[0], args[1], args[2], args[3], args[4], args[5], args[6], args[7], args[8], args[9], args[10], args[11], args[12], args[13], args[14], args[15], args[16], args[17], args[18], args[19]);
						break;
					// Reached for an empty array and for more than twenty arguments. It returns 0
					// without making the native call.
					default:
						status = 0;
						break;
				}
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.CALLX_ERROR, ex.Message);
			}

			return status;
		}

		/// <summary>
		/// Reads an argument value by number. Status 0 and 1004 are both accepted, 7016 or 7017
		/// throws QMNET_ERROR, and any other non-zero status throws GET_ARG_ERROR.
		/// </summary>
		public static unsafe string GetArg(short ArgNo)
		{
			byte * p = null;
			int iStatus;
			string r="";

			try
			{
				p = QMGetArg(ArgNo);
				r = ConvertFromPtrToString(p);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.GET_ARG_ERROR, ex.Message);
			}

			iStatus = Status();
			if(iStatus == 7016 || iStatus == 7017)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);
			
			if ((iStatus != 0) && !(iStatus == 1004))
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.GET_ARG_ERROR, "Status = " + iStatus.ToString());

			return r;
		}

		/// <summary>
		/// Passes false to the converter, so the QMError buffer is copied but not handed to QMFree,
		/// unlike the other wrappers.
		/// </summary>
		public static unsafe string Error()
		{
			byte * p;
			string r;

			p = QMError();
			r = ConvertFromPtrToString(p, false);

			return r;
		}

		/// <summary>
		/// A null or empty name throws a plain System.Exception with an empty message before any
		/// native call. Otherwise the value is read and Status is checked as in Close, with
		/// failures reported as GET_VAR_ERROR. Write, Writeu, Delete and Deleteu call it for the
		/// trigger return code.
		/// </summary>
		public static unsafe string GetVar(string Name)
		{
			if (string.IsNullOrEmpty(Name))
			{
				throw new System.Exception("");
			}
			byte * p = null;
			string r="";
			int iStatus;

			try
			{
				p = QMGetVar(Name);
				r = ConvertFromPtrToString(p);
			}
			catch (System.Exception ex)
			{
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.GET_VAR_ERROR, ex.Message);
			}
			
			iStatus = Status();
			if(iStatus == 7016 || iStatus == 7017)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.QMNET_ERROR);
			
			// SV_OK
			if (iStatus != 0)
				throw new QmCliLibException(QmCliLibException.ErrorCodeType.GET_VAR_ERROR, "Status = " + iStatus.ToString());		

			return r;
		}

		#endregion

		#region Conversion a C#

		/// <summary>
		/// Walks the zero-terminated buffer one byte at a time and widens each byte to a char, so
		/// byte 0xE9 becomes U+00E9 rather than being decoded through a code page. For the bytes
		/// 'Q','M',0 the result is "QM". p0 keeps the start address because the loop advances p,
		/// and QMFree has to receive the original pointer. A null pointer returns "" and frees
		/// nothing.
		/// </summary>
		public static unsafe string ConvertFromPtrToString(byte * p, bool freeMemory=true)
		{
			if (p == null) 
			{
				return "";
			}
			else
			{
				byte * p0=p;
				StringBuilder r = new StringBuilder();
				while(*p != 0)
					r.Append((char)*(p++));
				
				if (freeMemory)
					QMFree(p0);
				return r.ToString();
			}
		}

		/// <summary>
		/// Copies exactly longi bytes, zeros included, so binary data stays whole. With longi 3 the
		/// loop fills r[0], r[1] and r[2] while counting longi down to 0. A null pointer, or the
		/// default longi of -1, returns null, and in the -1 case the buffer is not freed.
		/// </summary>
		public static unsafe byte[] ConvertFromPtrToByte(byte * p, bool freeMemory = true, int longi = -1)
		{
			if (p == null)
			{
				return null ;
			}
			else
			{
				byte* p0 = p;
				byte[] r = null;

				if (longi == -1)
				{
					return null;
				}
				else
				{
					r = new byte[longi];
					for (int i = 0; longi > 0; longi--, i++)
						r[i] = *(p++);

					if (freeMemory)
						QMFree(p0);
					return r;
				}
			}
		}

		/// <summary>
		/// Maps the ErrNo of a read: SV_OK returns true, and each of the five other SV_ constants
		/// throws the code of the same name. Any other value returns false, so the caller falls
		/// back to Status.
		/// </summary>
		private static bool GestionGenericaErrores(int ErrNo)
		{
			bool devolver = false;

			switch (ErrNo)
			{
				case SV_OK:
					devolver = true;
					break;
				case SV_ELSE:
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.SV_ELSE);
				case SV_ERROR:
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.SV_ERROR);
				case SV_ON_ERROR:
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.SV_ON_ERROR);
				case SV_LOCKED:
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.SV_LOCKED);
				case SV_PROMPT:
					throw new QmCliLibException(QmCliLibException.ErrorCodeType.SV_PROMPT);
			}

			return devolver;
		}


		#endregion

	}

}
