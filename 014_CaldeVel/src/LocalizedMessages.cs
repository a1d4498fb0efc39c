using System;
using System.Globalization;
using System.Collections;

namespace CaldeVel
{
	/// <summary>
	/// Summary description for PickDPMessages.
	/// </summary>
	internal sealed class LocalizedMessages
	{
		/// <summary>
		/// Two-letter ISO language name of the current culture, forced to "en", "es" or "fr" so it
		/// always matches a slot in PickDPMessage.Text.
		/// </summary>
		private	String CultureName;
		private Hashtable Messages;

		/// <summary>
		/// Constructor for this class
		/// </summary>
		internal LocalizedMessages() {
			CultureName=System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName;
			// Any culture outside the three catalogued languages falls back to English rather than
			// producing an empty lookup.
			if (!CultureName.Equals("en") && !CultureName.Equals ("es") && !CultureName.Equals ("fr")) {
				CultureName = "en";
			}
			Messages = new Hashtable (100);
			Build();
		}

		/// <summary>
		/// Build the messages 
		/// </summary>
		private void Build(){
			//Messages for connDatabase object
			Hashtable Database=new Hashtable(80);
			// Catalog is keyed first by the caller's runtime type name, then by the status code as
			// a string; the outer key must equal Class.GetType().Name exactly.
			Messages.Add("connDatabase",Database);
			Database.Add("80",new PickDPMessage("Illegal Account","Cuenta Invalida",""));
			Database.Add("81",new PickDPMessage("Logto Failed. Review the account password","Ha fallado la conexión. Revise el password de la cuenta",""));
			Database.Add("82",new PickDPMessage("No MasterDictionary","No hay Maestro de Diccionario",""));
			Database.Add("83",new PickDPMessage("There are no MasterTable","No existe la tabla MASTER",""));
			Database.Add("84",new PickDPMessage("The file PDP_Cons not exists","No existe la tabla PDP_Cons",""));
			Database.Add("85",new PickDPMessage("The file PDP_Logconnectios not exists","No existe la Tabla PDP_Logconnections",""));
			Database.Add("88",new PickDPMessage("No Users File","Falta el fichero de Usuarios",""));
			// Code "0" is the success status for a connection, not an error.
			Database.Add("0",new PickDPMessage("Success","Conectado",""));
			Database.Add("97",new PickDPMessage("Demo License Expired","La licencia de Prueba ha expirado",""));
			Database.Add("98",new PickDPMessage("No Available Licenses","Numero de usuarios excedido",""));
			Database.Add("99",new PickDPMessage("Wrong License","Licencia Errónea",""));
			Database.Add("89",new PickDPMessage("No Host","No se encuentra el Host",""));
			Database.Add("90",new PickDPMessage("Socket Error","Error en el Socket",""));
			Database.Add("91",new PickDPMessage("Wrong Server Version","Version de la base de datos Erronea",""));
			Database.Add("92",new PickDPMessage("Minimun of 8 runtime licenses are needed to run PickDPADO.Net","Un minimo de 8 licencias run time son necesarias para ejecutar el PickDPADO.Net",""));
			Database.Add("93",new PickDPMessage("The Licenses of the DataBase has been reached","Las licencias de la base de datos han sido excedidas",""));
			Database.Add("94",new PickDPMessage("Can not perform the telnet connection","No se puede ejecutar la conexion telnet",""));

			Database.Add("95",new PickDPMessage("The ADO Server has not been activated","El Servidor ADO no ha sido activado",""));
			Database.Add("100",new PickDPMessage("Invalid Credentials","El nombre del usuario o la contraseña es invalida",""));
			Database.Add("101",new PickDPMessage("The version of the PickDP Server program is invalid, must be 5.0.0.1","La version del servidor PickDP es invalida, debe ser 5.0.0.1",""));
			Database.Add("102",new PickDPMessage("The PickDP Server is not running","El Servidor PickDP no se esta ejecutando",""));
			Database.Add("900",new PickDPMessage("Invalid status code","Codigo de estado invalido",""));

			Database.Add("8001",new PickDPMessage("The server has entered in debug mode","El servidor ha entrado en debug",""));

			//Messages for LocalizedMessages class
			Hashtable Locala=new Hashtable(80);
			// The "LocalizedMessages" group holds the fallback text returned for any unknown code,
			// so it must keep an entry under "0".
			Messages.Add("LocalizedMessages",Locala);
			Locala.Add("0",new PickDPMessage("Unknow Code","Codigo Desconocido",""));
		}  

		/// <summary>
		/// Searches the catalog of messages and return the corresponding text for a concrete message number.
		/// </summary>
		/// <param name="Class">Is the caller. Usually you can pass the value <I>this</I></param>
		/// <param name="code">Is the concrete numeric code, although is passed as string</param>
		/// <returns>The message catalog that corresponds</returns>
		internal String getMessage ( Object Class,String code ) {
				
			// Lookup uses the short type name only, so two caller classes with the same name in
			// different namespaces would share one group.
			String nombreDeClase=Class.GetType().Name;
			// A caller type with no registered group yields null here, and the indexer on the next
			// line then throws NullReferenceException.
			Hashtable interior=(Hashtable)Messages[nombreDeClase];
			PickDPMessage valor=(PickDPMessage)interior[code];
			// Unknown codes recurse with this object, which resolves to the "LocalizedMessages"
			// group, code "0"; that entry must exist or the recursion would loop.
			if ( valor == null) 
				return getMessage(this,0);

			return valor.getMessage(CultureName);
		}
  
		/// <summary>
		/// Searches the catalog of messages and return the corresponding text for a concrete message number.
		/// </summary>
		/// <param name="Class">Is the caller. Usually you can pass the value <I>this</I></param>
		/// <param name="code">Is the concrete numeric code</param>
		/// <returns>The message catalog that corresponds</returns>
		internal String getMessage ( Object Class, int code ) {
			// An int code becomes its decimal string, so 80 looks up key "80"; codes are stored
			// without padding.
			return getMessage ( Class , code.ToString());
		}

		#region Inner Classes
		/// <summary>
		/// Class for assembly the message for each language
		/// </summary>
		internal sealed class PickDPMessage {
			/// <summary>
			/// Array of strings contains the message for each language
			/// </summary>
			public String[] Text;

			internal PickDPMessage() {
				this.Text=new string[3];
			}

			/// <summary>
			/// Slot order is fixed: 0 English, 1 Spanish, 2 French; the lookup below depends on it.
			/// </summary>
			internal PickDPMessage(String en,String es,String fr) {
				this.Text=new string[3];
				Text[0]=en;
				Text[1]=es;
				Text[2]=fr;
			}

			internal String getMessage(String culture) {
				int LangPosition=0;
				// Any unrecognised culture leaves LangPosition at 0, English.
				if ( culture.ToUpper().Equals("EN") ) 
					LangPosition=0;
				if ( culture.ToUpper().Equals("ES") ) 
					LangPosition=1;
				if ( culture.ToUpper().Equals("FR") ) 
					LangPosition=2;
				String retorno=Text[LangPosition];
				// An empty or null translation falls back to English; every French entry is empty,
				// so French callers always receive English. If the English text itself were empty
				// this would recurse without end.
				if ( retorno==null || retorno.Length == 0)
					return getMessage("en");
				return retorno;
			}
		}
		#endregion
	}
}
