using System;
using System.Text;
using System.Diagnostics;
using System.Net.Sockets;
using System.IO;
using System.Threading;

namespace CaldeVel
{
	#region connCommunication class
	/// <summary>
	/// Pipe between the client and the server
	/// </summary>
	/// <devdoc>
	/// This class is responsible of sending messages to the client and receiving them.
	/// Also it is responsible for check statuses of the operations
	/// </devdoc>
	internal sealed class connCommunication
	{
		private connConstants Constants = new connConstants();
		private string CR = connConstants.CR;
		private string LF = connConstants.LF;
		private int LFn = 10;
		private int CRn = 13;
		const int LONG_BUFF = 65536;
		/// <summary>
		/// Every write goes through _out and every read through bufin; bufin decodes with
		/// Encoding.Default, the same encoding escribe_salida uses to build its bytes.
		/// </summary>
		private NetworkStream _out = null;
		private StreamReader  bufin = null;
		/// <summary>
		/// Set to true only when a reply starts with MSG_DISCONECT.
		/// </summary>
		private bool desconectar=false;
		private bool _lock = false;
		/// <summary>
		/// Both counters add string lengths in characters (decoded replies, unencoded commands),
		/// not bytes on the wire.
		/// </summary>
		private long BytesEntrados = 0;
		private long BytesSalidos = 0;
		private string MSG_DISCONECT = connInternalConstants.MSG_DISCONECT;
		private char[] buff_ent=new char[LONG_BUFF];
		private long duracion_emision=0;
		private long duracion_recepcion=0;
		private DateTime HoraInicio=DateTime.Now;
		private connEnvironment Entorno = null;
		/// <summary>
		/// When true, bytes 254, 253 and 252 are sent as 6, 5 and 4, and mapped back on receipt.
		/// </summary>
		private bool need_conv = false;
		private connFunctions func = new connFunctions();
		private bool Debug = false;
		private string BuffSal = null;
		/// <summary>
		/// Drain buffer for RestoSocket, reused on every call.
		/// </summary>
		private char[] entra = new Char[1024 * 1024 - 1];
		private NetworkStream Stream = null;

		/// <summary>
		/// Captured once when the instance is created; WriteMessage puts its log files here.
		/// </summary>
		private string m_TmpPath = System.Environment.CurrentDirectory;
		private connDatabase m_DataBase;
		private StringBuilder _Rec= new StringBuilder(1024*1024 - 1);

		internal connCommunication(TcpClient Socket)
		{

			_out = Socket.GetStream();
			bufin = new System.IO.StreamReader(Socket.GetStream(), System.Text.Encoding.Default);
			this.desconectar = false;

			Debug = false;

		}

		internal connCommunication(TcpClient Socket, bool Debug)
		{
			this._out = Socket.GetStream();
			this.bufin = new System.IO.StreamReader(Socket.GetStream(), System.Text.Encoding.Default);
			this.desconectar = false;
			this.Debug = Debug;
		}

		internal void setEntorno(connEnvironment entorno) { 
			Entorno = entorno;
			// need_conv is only ever switched on, so a later call with a non-D3 environment leaves
			// it set.
			if (Entorno.isD3())
				need_conv = true;
		}
		
		internal void setDebug(bool value) { Debug = value; }

		public void start()
		{
		}

		internal connDatabase DataBase { set { m_DataBase = value; } }
			

		/// <summary>
		/// Writes a message to the server and reads the server response
		/// </summary>
		internal string escribe_salida(string Buffer)
		{
			// Holding the lock across both the write and the read keeps threads that share this
			// instance from taking each other's replies.
			lock(this)
			{
				this._lock = true;
				
				long tFin =0 , tIni;
				tIni = DateTime.Now.Ticks;

				// An empty command returns null before anything is sent or counted.
				if (Buffer.Length == 0)
					return null;

				if (Debug)
				{
					Trace.WriteLine("---> " + getFlow(Buffer));
					Trace.Flush();
				}

				Byte[] Data = Encoding.Default.GetBytes(Buffer);
				// Once LF is swapped out, the only byte 10 sent is the terminator written after
				// the payload; for example "A\nB" goes out as 65, 127, 66, 10. Replace edits the
				// array in place.
				Data = this.Replace(Data, (byte)LFn, (byte)127);
				Data = this.Replace(Data, (byte)CRn, (byte)128);
				
				if (need_conv)
				{
					// Runs after the CR/LF swap, on the same array.
					Data = Replace(Data, (byte)254, (byte)6);
					Data = Replace(Data, (byte)253, (byte)5);
					Data = Replace(Data, (byte)252, (byte)4);
				}
			
				BuffSal = Buffer;
				int l = Buffer.Length;
				this.BytesSalidos += l;


				try
				{
					_out.Write(Data, 0, Data.Length);
					_out.WriteByte((byte)10);
					_out.Flush();
					tFin = DateTime.Now.Ticks;
					this.duracion_emision += tFin-tIni;

				}
				catch(Exception e)
				{
					Trace.WriteLine("Send: " + e.Message + " command: " + Buffer);
					Trace.WriteLine(e.StackTrace);
					return null;
				}

				// If getBuffer throws, its connException leaves this method and InitTimeout is not
				// called.
				string ret = this.getBuffer();
				this.m_DataBase.InitTimeout();

				if (ret == null)
					WriteMessage("Entrada = null, buffsal =" + Buffer + "=", new Exception());

				return ret;
			}
		}

		/// <summary>
		/// Reads the server response
		/// </summary>
		private string getBuffer()
		{
			string retString = "";
			int n;
			string convString = "";
			string salida = "";
			bool Cabecero = true;
			int Count = 0;

			int Bytes = 0;

			connException r;

			this._Rec.Length = 0;
			this._Rec = new StringBuilder(256000);
			
			try
			{
				do
				{
					// Whole lines: under Mono, Read(char[], ...) waits for more data once a reply
					// with multibyte characters leaves decoded characters over.
					string line = this.bufin.ReadLine();
					// One is added to the length to count the line break that ReadLine removed.
					n = line == null ? 0 : line.Length + 1;
					if (n == 0)
					{
						// A null read waits 500 ms and retries; the sixth null throws, after about
						// 3 seconds of waiting in total.
						Thread.Sleep(500);
						Count++;
						if (Count > 5)
						{
							r = new connException((int)connException.ProtocolStatus.SocketClosedByServer, "GetBuffer: " + retString);
							throw r;
						}
						continue;
					}
					Bytes += n;
					// Because LF is appended here, the loop condition is met after the first line
					// is read, so a reply is one line.
					convString = line + this.LF;
					_Rec.Append(convString);

					// Cabecero limits both checks to the first line received.
					if ((Cabecero)&&(convString.StartsWith(connInternalConstants.MSG_BASIC_DEBUGGER)))
					{
						string Abort = this.CloseServerInDebug();
						retString = retString + Abort;
						this.bufin.Close();
						this.m_DataBase.ConnectionAbort();
						throw new connException((int)connException.ProtocolStatus.InDebug, retString);
					}
					// A first line without the "!!" prefix aborts the connection and throws
					// WrongMessageFromServer, carrying whatever text was drained.
					if ((Cabecero) && (!convString.StartsWith(connInternalConstants.MSG_METADATA_BGN)))
					{
						string Abort = this.CloseServerInDebug();
						this.bufin.Close();
						this.m_DataBase.ConnectionAbort();
						throw new connException((int)connException.ProtocolStatus.WrongMessageFromServer, retString + Abort);
					}

					Cabecero = false;
				}
				while (!convString.EndsWith(this.LF));
			}
			catch (Exception ex) when (ex is SocketException || ex.InnerException is SocketException)
			{
				// The reader wraps a socket's failure in an IOException.
				SocketException e = ex as SocketException ?? (SocketException)ex.InnerException;
				// Only socket failures reach this handler; the connException thrown inside the
				// loop does not match the filter and reaches the caller unchanged.
				string Error ="En getBuffer: ;" + this.BuffSal + ";";
				this.WriteMessage(Error, e);
								
				int StatusCode = (int)connException.ProtocolStatus.SocketClosedByServer;
				throw new connException(StatusCode, e.Message + ": " + retString + "\r\nError Code=" + e.ErrorCode + " Native Code=" + e.NativeErrorCode);
			}
			
			
			retString = _Rec.ToString();
			// Removes the appended terminator: two characters if the text ends with CR and LF,
			// otherwise one.
			if (convString.EndsWith(CR + LF))
				retString = retString.Substring(0, retString.Length - 2);
			else
				retString = retString.Substring(0, retString.Length - 1);


			// A reply starting with "!!999¡¡" marks the connection as closed before anything else
			// is checked.
			if (retString.StartsWith(MSG_DISCONECT))
			{
				this.desconectar = true;
				throw new connException((int)connException.ProtocolStatus.SocketClosedByServer, "The server has closed the service");
			}

			// When the reply lacks the protocol markers, isInDebug appends the rest of the socket
			// data to retString, and the whole text is thrown.
			if (isInDebug(ref retString))
			{
				int StatusCode = connInternalConstants.MSG_IN_DEBUG;
				// The header check guarantees the text starts with "!!", and a leading disconnect
				// marker was handled above, so a match here is at index 1 or later. The Substring
				// drops the marker and the character just before it.
				if ((Count = retString.IndexOf(connInternalConstants.MSG_DISCONECT)) >= 0)
				{
					retString = retString.Substring(0,Count-1);
					StatusCode = connInternalConstants.MSG_SERVER_CLOSED;
				}
				throw new connException(StatusCode, retString);
			}

			// Undoes the substitutions escribe_salida applies to outgoing text: '€' becomes CR and
			// character 127 becomes LF.
			retString = retString.Replace('€', (char)CRn);
			retString = retString.Replace((char)127, (char)LFn);

			if (need_conv)
			{
				retString = retString.Replace((char)6, (char)254);
				retString = retString.Replace((char)5, (char)253);
				retString = retString.Replace((char)4, (char)252);
				// The search starts at index 1, but once a match is found every character 8 is
				// removed, including one at index 0.
				if (retString.IndexOf((char)8, 1) >= 0  )
					retString = retString.Replace("" + (char)8, ""); //Cambio numérico
			}
			this.BytesEntrados += retString.Length;

			if (Debug)
			{
				salida = getFlow(retString);
				if (salida.Length > 1)
				{
					// Trace output is capped at 8192 characters.
					if (salida.Length > 8192)
						salida = salida.Substring(0,8192);
					
					Trace.WriteLine("<--- " + salida + " <" + salida.Length + ">");
					Trace.Flush();
				}

			}

			Count = retString.IndexOf("!");
			if (Count < 0)
			{
				WriteMessage("Entrada sin !->" + retString + "<-", new Exception());
				return null;
			}

			// Any text before the first "!" is dropped from the result.
			retString = retString.Substring(retString.IndexOf("!"));

			return retString;

		}

		/// <summary>
		/// Appends to a per-thread file named from the thread's hash code, and swallows every
		/// failure so logging never breaks a call.
		/// </summary>
		private void WriteMessage(string Msg, Exception ex)
		{
			try
			{
				int Thread = System.Threading.Thread.CurrentThread.GetHashCode();
				string path = this.m_TmpPath + "\\conector" + Thread + ".log";
				StreamWriter log = File.AppendText(path);
				log.WriteLine(Msg);
				log.WriteLine("---------------------------------->");
				log.WriteLine(ex.StackTrace);
				log.Close();
			}
			catch (Exception) { }
		}

		/// <summary>
		/// Returns the prefix up to and including the first "¡¡". If the marker is missing, pos is
		/// -1 and only the first character is returned; an empty string throws.
		/// </summary>
		private string saca_orden(string Buffer) 
		{ 
			string Cadena="";
			int pos = Buffer.IndexOf("¡¡");
			Cadena = Buffer.Substring(0, pos + 2);
			return Cadena;
		}

		private string getFlow(string value) { return func.field(value, "¡¡", 2); }
		internal long getEntrados() { return this.BytesEntrados; }
		internal long getBytesReceived() { return this.BytesEntrados; }
		internal long getSalidos() { return this.BytesSalidos; }
		internal long getBytesEmited() { return this.BytesSalidos; }
		private bool Consola(string texto) {return true; }
		internal long getTiempoEmision() { return duracion_emision; }
		internal long getTiempoRecepcion() { return duracion_recepcion; }
		public Object MemberwiseClone() { return null; }

		/// <summary>
		/// Modifies the given array and returns that same array.
		/// </summary>
		private byte[] Replace(byte[] buff, byte oldvalue, byte newvalue)
		{
			for (int i = 0; i < buff.Length; i++) 
				if (buff[i] == oldvalue)
					buff[i] = newvalue;
			return buff;
		}

		private bool isInDebug(ref string value)
		{
			// A protocol reply passes and nothing more is read. Only non-protocol text triggers
			// the extra socket read and the debug path.
			if (seeProtocol(value))
				return false;

			string Resto = this.RestoSocket();
			value = value + Resto;
			return true;

		}

		/// <summary>
		/// Pending input is drained before ABORT (or END for a D3 environment) is sent, so the
		/// returned text is what the server sent beforehand.
		/// </summary>
		private string CloseServerInDebug()
		{
			string Mensaje = "";

			//Nos traemos todo lo que haya en el buffer de entrada
			Mensaje = this.RestoSocket();

			//Compondremos mensaje
			string accion = "ABORT";
			if (this.m_DataBase.getEnvironment().isD3())
				accion = "END";

			
			byte[] Data = System.Text.Encoding.Default.GetBytes(accion);
			_out.Write(Data, 0, Data.Length);
			_out.WriteByte((byte)10);
			_out.Flush();

			return Mensaje;
		}

		private string RestoSocket()
		{
			int n;
			System.Text.StringBuilder sb = new StringBuilder();

			System.IO.StreamReader reader = bufin;

			// Caps each drain read at one second; the timeout exception ends the loop. The
			// stream's own timeout is put back afterwards.
			int timeout = reader.BaseStream.ReadTimeout;
			// The read timeout is lowered to 1000 ms; a timeout or any other read error is
			// swallowed and the text gathered so far is returned, possibly empty.
			reader.BaseStream.ReadTimeout = 1000;

			do 
			{
				try
				{
					n = bufin.Read(entra, 0, 1024 * 1024 - 1);
					sb.Append(entra, 0, n);
					n = -1;
				}
				catch (Exception) { n = -1; }
			}
			while (n > 0);
			reader.BaseStream.ReadTimeout = timeout;

			return sb.ToString();
		}


		private bool seeProtocol(string value)
		{
			// "!!OK¡¡" passes because "¡¡" sits at index 4; "!!¡¡" fails because "¡¡" sits at
			// index 2.
			if (value.StartsWith(connInternalConstants.MSG_METADATA_BGN) &&
				(value.IndexOf(connInternalConstants.MSG_METADATA_END) > 3))
				return true;

			return false;
		}

	}

	#endregion

}
