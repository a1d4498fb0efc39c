/*
 * Holds the fixed strings and codes of the client-server protocol. Each message code is wrapped
 * between MSG_METADATA_BGN "!!" and MSG_METADATA_END "¡¡", which is the shape connCommunication
 * checks in every reply: it must start with "!!" and carry "¡¡" after index 3. Numbered codes
 * cover requests such as open, read, write, execute and transactions, and others cover server
 * answers and login or licence failures. The integers at the end are status codes used in
 * connException.
 */
using System;

namespace CaldeVel
{
	/// <summary>
	/// Internal messages used between Clilent and Server
	/// </summary>
	/// <devdoc>
	/// Used for family operations to notify the server what to do.
	/// </devdoc>
	internal sealed class connInternalConstants
	{
		/// <summary>
		/// The private constructor keeps the class from being instantiated; every member is static.
		/// </summary>
		private connInternalConstants() {}

		/// <summary>
		/// getBuffer treats a first reply line starting with "*" as the server's debugger prompt
		/// and aborts the session.
		/// </summary>
		internal static string MSG_BASIC_DEBUGGER			= "*";
		/// <summary>
		/// Static initializers run in textual order, so both markers must stay above the messages
		/// built from them; otherwise those messages would be built from null and hold only their
		/// bare code.
		/// </summary>
		internal static string MSG_METADATA_BGN = "!!";
		internal static string MSG_METADATA_END				= "¡¡";
		/// <summary>
		/// For example, MSG_OK is "!!OK¡¡". The fields are not readonly, but the composed strings
		/// are fixed when the type initializes, so reassigning a marker later does not change them.
		/// </summary>
		internal static string MSG_OK						= MSG_METADATA_BGN + "OK"			+ MSG_METADATA_END;
		/// <summary>
		/// getBuffer flags the connection as closed when a reply starts with "!!999¡¡", and cuts
		/// this marker off text that follows a debugger dump.
		/// </summary>
		internal static string MSG_DISCONECT				= MSG_METADATA_BGN + "999"			+ MSG_METADATA_END;
		internal static string MSG_OPENFILE					= MSG_METADATA_BGN + "001"			+ MSG_METADATA_END;
		internal static string MSG_NOK						= MSG_METADATA_BGN + "NOK"			+ MSG_METADATA_END;
		internal static string MSG_LOCKED					= MSG_METADATA_BGN + "RBLK"			+ MSG_METADATA_END;
		internal static string MSG_READU					= MSG_METADATA_BGN + "003"			+ MSG_METADATA_END;
		internal static string MSG_READ						= MSG_METADATA_BGN + "004"			+ MSG_METADATA_END;
		internal static string MSG_RECORD					= MSG_METADATA_BGN + "REG"			+ MSG_METADATA_END;
		internal static string MSG_GRABAR					= MSG_METADATA_BGN + "005"			+ MSG_METADATA_END;
		internal static string MSG_GRABARU					= MSG_METADATA_BGN + "006"			+ MSG_METADATA_END;
		internal static string MSG_EXECUTE					= MSG_METADATA_BGN + "008"			+ MSG_METADATA_END;
		internal static string MSG_READNEXT					= MSG_METADATA_BGN + "009"			+ MSG_METADATA_END;
		internal static string MSG_CLEARSELECT				= MSG_METADATA_BGN + "010"			+ MSG_METADATA_END;
		internal static string MSG_SETINDEX					= MSG_METADATA_BGN + "011"			+ MSG_METADATA_END;
		internal static string MSG_READFWD					= MSG_METADATA_BGN + "012"			+ MSG_METADATA_END;
		internal static string MSG_READFWDU					= MSG_METADATA_BGN + "013"			+ MSG_METADATA_END;
		internal static string MSG_READBCK					= MSG_METADATA_BGN + "014"			+ MSG_METADATA_END;
		internal static string MSG_READBCKU					= MSG_METADATA_BGN + "015"			+ MSG_METADATA_END;
		internal static string MSG_CONECTAR					= MSG_METADATA_BGN + "016"			+ MSG_METADATA_END;
		internal static string MSG_RELEASE					= MSG_METADATA_BGN + "017"			+ MSG_METADATA_END;
		internal static string MSG_CREALISTA				= MSG_METADATA_BGN + "018"			+ MSG_METADATA_END;
		internal static string MSG_BORRARREG				= MSG_METADATA_BGN + "019"			+ MSG_METADATA_END;
		internal static string MSG_SUBRUTINA				= MSG_METADATA_BGN + "020"			+ MSG_METADATA_END;
		internal static string MSG_OBJETO					= MSG_METADATA_BGN + "021"			+ MSG_METADATA_END;
		internal static string MSG_SCRIPT					= MSG_METADATA_BGN + "022"			+ MSG_METADATA_END;
		internal static string MSG_PAGINA					= MSG_METADATA_BGN + "023"			+ MSG_METADATA_END;
		internal static string MSG_TRASLA					= MSG_METADATA_BGN + "024"			+ MSG_METADATA_END;
		internal static string MSG_LOGTO					= MSG_METADATA_BGN + "025"			+ MSG_METADATA_END;
		internal static string MSG_USUARIOS					= MSG_METADATA_BGN + "026"			+ MSG_METADATA_END;
		internal static string MSG_INDICES					= MSG_METADATA_BGN + "027"			+ MSG_METADATA_END;
		internal static string MSG_CLOSE					= MSG_METADATA_BGN + "028"			+ MSG_METADATA_END;
		internal static string MSG_CLEARFILE				= MSG_METADATA_BGN + "029"			+ MSG_METADATA_END;
		internal static string MSG_SUBRUTINA_WITH_PARAMS	= MSG_METADATA_BGN + "030"			+ MSG_METADATA_END;
		internal static string MSG_BEGIN_TRANS				= MSG_METADATA_BGN + "031"			+ MSG_METADATA_END;
		internal static string MSG_COMMIT					= MSG_METADATA_BGN + "032"			+ MSG_METADATA_END;
		internal static string MSG_ROLLBACK					= MSG_METADATA_BGN + "033"			+ MSG_METADATA_END;
		
		internal static string MSG_EXPIRADO					= MSG_METADATA_BGN + "097"			+ MSG_METADATA_END;
		internal static string MSG_EXCEDIDO					= MSG_METADATA_BGN + "098"			+ MSG_METADATA_END;
		internal static string MSG_PIRATA					= MSG_METADATA_BGN + "099"			+ MSG_METADATA_END;
		/// <summary>
		/// Holds the same string as MSG_NOK, so the two replies cannot be told apart.
		/// </summary>
		internal static string MSG_NOEXISTE					= MSG_NOK;

		/// <summary>
		/// Codes 080 to 088 name account, file and user failures.
		/// </summary>
		internal static string MSG_ACCOUNT_NOT_IN_THE_REPOSITORY= MSG_METADATA_BGN + "080" + MSG_METADATA_END;
		internal static string MSG_LOGTO_FAILED					= MSG_METADATA_BGN + "081" + MSG_METADATA_END;
		internal static string MSG_NO_VOC						= MSG_METADATA_BGN + "082" + MSG_METADATA_END;
		internal static string MSG_NO_MASTER					= MSG_METADATA_BGN + "083" + MSG_METADATA_END;
		internal static string MSG_NO_CONNECTIONS_FILE			= MSG_METADATA_BGN + "084" + MSG_METADATA_END;
		internal static string MSG_NO_LOG_CONECTIONS_FILE		= MSG_METADATA_BGN + "085" + MSG_METADATA_END;
		internal static string MSG_USER_NOT_EXISTS				= MSG_METADATA_BGN + "086" + MSG_METADATA_END;
		internal static string MSG_BAD_PASSWORD					= MSG_METADATA_BGN + "087" + MSG_METADATA_END;
		internal static string MSG_NO_USERS_FILE				= MSG_METADATA_BGN + "088" + MSG_METADATA_END;
		
		/// <summary>
		/// Zero signals success.
		/// </summary>
		internal static int kSuccess = 0;
		/// <summary>
		/// A one-character string, the character with code 2.
		/// </summary>
		internal static string PARAM_SEPARATOR = Convert.ToString((char)2);
		
		internal static string MSG_WRONG_SERVER_VERSION		= MSG_METADATA_BGN+"091"		+ MSG_METADATA_END;
		internal static string MSG_NO_MINIMUM_LICENSES		= MSG_METADATA_BGN+"092"		+ MSG_METADATA_END;
		internal static string MSG_NO_ADO_ACTIVATED			= MSG_METADATA_BGN+"095"		+ MSG_METADATA_END;
		
		/// <summary>
		/// These limit texts carry no protocol markers, and the UV and UD values are identical.
		/// </summary>
		internal static string MSG_LIMIT_REACHED_UV			= "HAS BEEN REACHED";
		internal static string MSG_LIMIT_REACHED_UD			= "HAS BEEN REACHED";
		internal static string MSG_LIMIT_REACHED_PI			= "CANNOT CONNECT TO VME";

		/// <summary>
		/// getBuffer throws MSG_IN_DEBUG or MSG_SERVER_CLOSED as status codes; they equal
		/// ProtocolStatus.InDebug and SocketClosedByServer.
		/// </summary>
		internal static int MSG_IN_DEBUG = 8001;
		internal static int MSG_SOCKET_EXCEPTION = 8002;
		internal static int MSG_SERVER_CLOSED = 8003;
		internal static int MSG_WRONG_MESSAGE_FROM_SERVER = 8004;
	}
}
