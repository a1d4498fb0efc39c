using System;

namespace CaldeVel
{
	/// <summary>
	/// Summary description for connEnvironment.
	/// </summary>
	public sealed class connEnvironment
	{
		/// <summary>
		/// Each instance creates its own helper objects; connConstants is created only for its
		/// instance data.
		/// </summary>
		connFunctions fu=new	connFunctions();
		connConstants co=new connConstants();
		private String FechaInterna;
		private String FechaExterna;
		private String HoraInterna;
		private String HoraExterna;
		private String UID;
		private connDatabase BaseDatos;
     private String PickType;
    /// <summary>
    /// PickType variable value to know the current database type is a PI/OPEN UV/UNI database
    /// </summary>
    public static String kDBType_PI ="PI";
    /// <summary>
    /// PickType variable value for a UniVerse database
    /// </summary>
    public static String kDBType_UV ="UV";
    /// <summary>
    /// PickType variable value for a UniData database
    /// </summary>
    public static String kDBType_UD ="UD";

    private String NumLicence;
		private String DateInstalled;
		private String LicDemo;
		private String DiasFaltan;
		private String NumUsuarios;
		private String Autorizado;
		private String ServerVersion;
		private String ClientVersion;
		private bool   SupportTransactions;
		private String OSImplementation;
		private bool m_Evaluation;
		private DateTime m_EvaluationExpiration;

		/// <summary>
		/// Constructor for connEnvironment object
		/// </summary>
		/// <param name="Database"></param>
		internal connEnvironment(connDatabase Database) {
			BaseDatos=Database;
			// Reads the server environment once at construction; every getter below returns this
			// snapshot and never queries the server again.
			String Datos=BaseDatos.call("ENTORNO","");
			// The server reply separates fields with "*"; replacing each with an attribute mark
			// lets extract address them by position. A field that itself contains "*" would shift
			// every later position.
			Datos=fu.swap(Datos,"*",connConstants.AM);
			// Positions are one-based and fixed: 1 internal date, 2 external date, 3 internal
			// time, 4 external time, 5 user number, 6 database type, 7 demo flag, 8 licence
			// number, 9 install date, 10 days left, 11 users, 12 authorised, 13 server version, 14
			// transactions, 15 OS, 16 evaluation, 17 expiry day.
			FechaInterna=fu.extract(Datos,1);
			FechaExterna=fu.extract(Datos,2);
			HoraInterna =fu.extract(Datos,3);
			HoraExterna =fu.extract(Datos,4);
			UID         =fu.extract(Datos,5);
			PickType    =fu.extract(Datos,6);
			LicDemo     =fu.extract(Datos,7);
			NumLicence  =fu.extract(Datos,8);
			// Install date arrives as an internal day number and is stored already converted to
			// text with the "D2/" conversion.
			DateInstalled =  fu.oconv(fu.extract(Datos,9),"D2/");
			DiasFaltan	=fu.extract(Datos,10);
			NumUsuarios =fu.extract(Datos,11);
			Autorizado	=fu.extract(Datos,12);
			ServerVersion=fu.extract(Datos,13);
			String Transacciones=fu.extract(Datos,14);
			OSImplementation=fu.extract(Datos,15);
			String sFVer=this.GetType().Assembly.FullName;
			String [] parts = sFVer.Split(new char[]{','});                            
			ClientVersion=fu.field(parts[1],"=",2);
			// Transaction support is matched case-insensitively, so "yes" and "YES" both count,
			// unlike the evaluation flag below.
			if ( Transacciones.ToUpper().CompareTo("YES") == 0 ) {
				SupportTransactions=true;
			}
			// The evaluation flag must be exactly "Yes"; any other casing reads as false.
			m_Evaluation=	fu.extract(Datos,16).CompareTo("Yes") == 0;
			// Day zero is 31 Dec 1967, so an expiry value of 1 gives 1 Jan 1968 and 20000 gives 4
			// Oct 2022.
			int Expiration=fu.toInteger(fu.extract(Datos,17));
			DateTime offset=new DateTime(1967,12,31); 
			m_EvaluationExpiration=offset.AddDays(Expiration);
		} 

		/// <summary>
		/// Return true if the connection is an evaluation copy
		/// </summary>
		public bool isEvaluation {
			get { return this.m_Evaluation; }	
		}

		/// <summary>
		/// Return the expiration date for the evaluation product. It coul be
		/// not applicable since the evaluation copy is not evaluation
		/// </summary>
		public DateTime EvalExpiration {
			get { return this.m_EvaluationExpiration; }
		}
 
		/// <summary>
		/// Return the number of days to expire the current session. It is only 
		/// applicable when the license is a demo license.
		/// </summary>
		/// <returns></returns>
		public int getDaysToExpire() {	
			// A missing or non-numeric days-left field yields 0 instead of throwing.
			int Dias=0;
			try {
				Dias=Int32.Parse(this.DiasFaltan);
			} catch ( Exception ) {
				Dias=0;
			}
			return Dias;
		} 

		/// <summary>
		/// Returns true if the current license is a demo license
		/// </summary>
		/// <returns>True if the current license is a demo license</returns>
		public bool IsTrialVersion() {
			// Only the exact text "True" marks a demo licence.
			if ( LicDemo.CompareTo("True") == 0 ) {
				return true;
			}
			return false;
		} 

		/// <summary>
		/// Returns true if the license is authorized
		/// </summary>
		/// <returns>true if the license is authorized</returns>
		public bool isAuthorized() {
			// Only the exact text "1" counts as authorised.
			if ( Autorizado.CompareTo("1") == 0 ) {
				return true;
			}
			return false;
		} 

		/// <summary>
		/// Returns the maximun number of users of the current license
		/// </summary>
		/// <returns>A number representing the number of concurrent connections to the database</returns>
		public int getMaxUsers() {
			// A missing or non-numeric user count yields 0 instead of throwing.
			int Users=0;
			try {
				Users=Int32.Parse(this.NumUsuarios);
			} catch ( Exception ) {
				Users=0;
			}
			return Users;
		} 	

		/// <summary>
		/// Returns the server date in the format for the corresponding server. External format
		/// </summary>
		/// <returns></returns>
		public String getServerDate() {
			return this.FechaExterna;
		}

		/// <summary>
		/// Returns the server date in the format for the corresponding server. Internal format
	   /// </summary>
	   /// <returns></returns>
		public String getServerInternalDate() {
			return this.FechaInterna;
		}

		/// <summary>
		/// Returns the server time in seconds after the midnight. External format
		/// <br><center><b>Ej:</b>Devuelve 90066 = 1d+1h+1m+6s</center>
		/// </summary>
		/// <returns>The number of seconds after midnight</returns>
		public String getServerTime() {
			return this.HoraExterna;
		}

		/// <summary>
		/// Returns the server time in the format for the corresponding server. Internal
		/// <br><center><b>Ej:</b>Devuelve el tiempo en el formato especifico del servidor</center>
		/// </summary>
		/// <returns></returns>
		public String getServerInternalTime() {
			return this.HoraInterna;
		}

		/// <summary>
		/// Return the user number to the user handle. For this is useful when the database does not supports transactions.
		/// In this case the table Users must contains a key with the user number, so this method reads that value
		/// </summary>
		/// <returns></returns>
		public String getServerUserNumber() {		
			return this.UID;
		}

		/// <summary>
		/// Devuelve true si la base de datos es del tipo PI
		/// </summary>
		/// <returns></returns>
		public bool isD3() {
			// Both branches test the same condition, so this returns true only when the type is
			// exactly "PI".
			if ( PickType.Equals("PI") )
				return true;
			return PickType.Equals("PI");
		} 

		/// <summary>
		/// Devuelve true si la base de datos es del tipo Unidata
		/// </summary>
		/// <returns></returns>
		public bool isUniData() {
			return this.PickType.Equals("UD");
		} 

		/// <summary>
		/// Devuelve true si la base de datos es del tipo UniVerse
		/// </summary>
		/// <returns></returns>
		public bool isUniVerse() {		
			return this.PickType.Equals("UV");
		}

		public String getPickType() {
			return this.PickType;
		} 

		/// <summary>
		/// Devuelve la version del servidor
		/// </summary>
		/// <returns></returns>
		public String getServerVersion() {
			return this.ServerVersion;
		} 

		/// <summary>
		/// Devuelve la version del servidor
		/// </summary>
		/// <returns></returns>
		public String PDPServerVerion() {
			return this.ServerVersion;
		} 

		/// <summary>
		/// Devuelve la version del cliente
		/// </summary>
		/// <returns></returns>
		public String getClientVersion() {
			return this.ClientVersion;
		} 

		/// <summary>
		/// Devuelve si el entorno soporta transacciones o no
		/// </summary>
		/// <returns></returns>
		public bool supportTransactions() {
			return this.SupportTransactions;
		} 

		/// <summary>
		/// Devuelve la plataforma para la implementacion OS
		/// </summary>
		/// <returns></returns>
		public String getOSServerPlatform() {
			return this.OSImplementation;
		} 	
	}
}
