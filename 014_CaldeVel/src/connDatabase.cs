/*
 * Opens and runs one TCP session with a database service. Each open overload sets an idle timeout
 * and calls opendb, which connects a TcpClient, optionally makes up to five telnet login attempts,
 * starts a connCommunication channel, waits for the server's ready line and sends a connect
 * instruction carrying credentials, the local host name, a caller code and a runtime flag. Only
 * after that succeeds are the file manager, environment and helper objects built, and the
 * subroutine, list, transaction and select methods forward to them, so those methods need a
 * successful open first. The last failure code is kept for getErrorMessage. Tables handed out by
 * getTable are counted per name, and close, Dispose or the idle timer close those tables, send a
 * disconnect line and drop every reference.
 */
using System;
using System.Collections;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Net.Sockets;
using System.Net.Security;
using Microsoft.Win32;

namespace CaldeVel
{
    /// <summary>
    /// One object holds at most one live session at a time: opendb returns at once while conectado
    /// is true. The finalizer and both Dispose entry points end in Dispose(bool), so an object that
    /// is dropped without being closed still gets close called, from the finalizer thread.
    /// </summary>
    public sealed class connDatabase : IDisposable
    {
        #region Variables locales

        /// <summary>
        /// Connection status code success
        /// </summary>
        public const int kDatabase_Success = 0;
        /// <summary>
        /// Status codes returned by open and stored in noConnectionReason. Server replies carry
        /// their own number, and getReason rewrites the server codes 86 and 87 to
        /// kDatabase_InvalidCredentials (100).
        /// </summary>
        public const int kDatabase_IllegalAccount = 80;
        public const int kDatabase_DemoLicenseExpired = 97;
        public const int kDatabase_LogtoFailed = 81;
        public const int kDatabase_NoAvailableLicenses = 98;
        public const int kDatabase_NoConnectionsFile = 84;
        public const int kDatabase_NoHost = 89;
        public const int kDatabase_NoLogConnectionsFile = 85;
        public const int kDatabase_NoMasterDictionary = 82;
        public const int kDatabase_NoMasterTable = 83;
        public const int kDatabase_NoUsersFile = 88;
        public const int kDatabase_SocketError = 90;
        public const int kDatabase_WrongLicense = 99;
        public const int kDatabase_WrongVersion = 91;
        public const int kDatabase_NoMinimunLicenses = 92;
        public const int kDatabase_LicenceReached = 93;
        public const int kDatabase_InvalidCredentials = 100;
        public const int kDatabase_WrongServerVersion = 101;
        public const int kDatabase_PickDPIsNotRunning = 102;
        /// <summary>
        /// Compared for exact string equality with the version the server reports, and only when
        /// m_controlVersion is true; any other text fails the open with
        /// kDatabase_WrongServerVersion.
        /// </summary>
        public const string kDatabase_ServerVersionRequired = "5.0.0.1";
        public const int kDatabase_WrongTelnet = 94;
        public const int kDatabase_NoAdo = 95;
        private const int LONG_BUFF = 65536; //65536
        connConstants pConstantes = new connConstants();
        private string Estado = "";
        private char[] buff_ent = new char[connDatabase.LONG_BUFF];
        private string Entrada = "";
        /// <summary>
        /// Set to true as soon as the TCP connect succeeds, before login, and set back to false on
        /// every failure path and by close. While it is true, opendb returns 0 without looking at
        /// its arguments.
        /// </summary>
        private Boolean conectado;
        /// <summary>
        /// Parser for server replies (field, toInteger, saca_orden). opendb and Verifica replace it
        /// and Clean sets it to null, so it exists only between an open and the next close.
        /// </summary>
        connFunctions DSFunc = new connFunctions();
        private string[] Datos;
        private string[] Nombres;
        private string[] Paginas;
        private string[] Nom_Paginas;
        private string _Host;
        private int _Port;
        private string _DataBaseName;
        private string _UserLogin;
        private string _Password;
        private string _D3Password;
        /// <summary>
        /// Session objects. opendb sets them after the connect and login steps, and Clean sets all
        /// of them to null, so any forwarding method called before open or after close dereferences
        /// null.
        /// </summary>
        private NetworkStream Stream;
        private TcpClient server;
        private connFileManager DSCfile;
        private connFunctions DSFuncio;
        private connCommunication DSCCanal;
        private connEnvironment Entorno;
        /// <summary>
        /// Caller codes sent as a field of the connect instruction. Verifica picks one by scanning
        /// the namespaces on the call stack and sends kCaller_Nobody (0) when none match.
        /// </summary>
        private int kCaller_Extensions = 1;
        private int kCaller_WebExtensions = 2;
        private int kCaller_PickDPAdo = 3;
        private int kCaller_ReportingServices = 4;
        private Boolean Expired, Pirated;
        private bool m_Debug = false;
        private int Status = 0;
        /// <summary>
        /// Runtime flag sent as the last field of the connect instruction. The constructor sets it
        /// to "1" only when a development environment instance is found outside design mode.
        /// </summary>
        private string Runtime = "0";
        private bool v_closeServer = true;
        private Microsoft.Win32.RegistryKey ClaveRegistro, GracePeriod;
        private string c_UserName;
        private string c_ComputerName;
        /// <summary>
        /// Last failure code. open returns it, and getErrorMessage turns it into localized text;
        /// kDatabase_Success means that no failure has been recorded since the last successful
        /// open.
        /// </summary>
        private int noConnectionReason = kDatabase_Success;
        private LocalizedMessages LocalMsg;
        private int kCaller_Nobody = 0;
        private int v_Caller;
        /// <summary>
        /// Filled from Dns.GetHostName, so it holds the local machine's host name rather than an
        /// address, and it is sent to the server as one field of the connect instruction.
        /// </summary>
        private string Ip = "";
        /// <summary>
        /// Transactions support
        /// </summary>
        private bool v_TransactionStarted = false;
        /// <summary>
        /// Isolation level numbers passed to the file manager's BeginTrans; BeginTransaction()
        /// without arguments uses m_Trans_ReadCommited (2).
        /// </summary>
        private int m_Trans_NoIsolation = 0;
        private int m_Trans_ReadUncommited = 1;
        private int m_Trans_ReadCommited = 2;
        private int m_Trans_RepeatableRead = 3;
        private int m_Trans_Serializable = 4;
        /// <summary>
        /// Telnet support
        /// </summary>
        private Boolean telnet = false;
        /// <summary>
        /// Holds m_Tables wrappers, each pairing a connTable with the number of instances handed
        /// out. getTable, AddTable, RemoveTable, RemoveTableInstance and realclose lock on this
        /// list object itself.
        /// </summary>
        private ArrayList v_Tables = new ArrayList();
        private ArrayList v_TablesInstances = new ArrayList();
        private ArrayList v_Instances = new ArrayList();
        private bool disposed;
        /// <summary>
        /// Idle timeout in minutes; InitTimeout multiplies it by 60000 to get milliseconds, and
        /// zero or less means no timer. For example 0.5 gives a 30000 ms interval.
        /// </summary>
        private double k_Database_Timeout = 0D;
        private System.Timers.Timer m_Timer;
        private EnvDTE.DTE AppDte = null;
        private bool m_controlVersion;
        /// <summary>
        /// Set by ConnectionAbort; realclose then skips writing the disconnect line and only drops
        /// references.
        /// </summary>
        private bool m_ConnectionAborted;
        private connFunctions m_BasicFunctions;

        #endregion
        #region Constructor de Clase, creación de instancia,+ control de recursos

        #region Constructor y propiedades

        /// <summary>
        /// Creates the database connection object, detecting a running
        /// Visual Studio instance and loading the localized messages.
        /// </summary>
        public connDatabase()
            : base()
        {
            // GetActiveObject throws when no instance is registered under that ProgID. The catch
            // then leaves AppDte null, so Runtime stays "0" and no timeout is preset.
            try
            {
                AppDte = (EnvDTE.DTE)System.Runtime.InteropServices.Marshal.GetActiveObject("VisualStudio.DTE.9.0");
            }
            catch (Exception ex)
            {
                 ex.ToString();
                AppDte = null;
            }
            this.Runtime = "0";
            // An instance found outside design mode gives "1". One in design mode gives "0" and a
            // half-minute timeout. If reading Mode throws, the value stays "1".
            if(AppDte!=null)
            {
                this.Runtime = "1";
                try{
                    if (AppDte.Mode == EnvDTE.vsIDEMode.vsIDEModeDesign)
                    {
                            this.Runtime = "0";
                            k_Database_Timeout = 0.5D;
                    }
                }
                catch (Exception ex)
                {
                    ex.ToString();
                    this.Runtime = "1";
                }
            }
            LocalMsg = new LocalizedMessages(); 
            c_UserName = Environment.UserName;
            c_ComputerName = Environment.MachineName;
        }
        /// <summary>
        /// True when a Visual Studio instance is running and is not in design mode.
        /// </summary>
        public bool IsRuntime
        {
            get { return Runtime.Equals("1"); }
        }
        public bool Debug
        {
            get { return this.m_Debug; }
            set { this.m_Debug = value; }
        }
        public connFunctions BasicFunctions
        {
            get { return m_BasicFunctions; }
        }
        public double ConnectionTimeout
        {
            get { return this.k_Database_Timeout; }
            // Setting a positive value creates the timer or restarts it with its old interval. A
            // value of zero or less returns from InitTimeout without touching an existing timer.
            set { this.k_Database_Timeout = value; this.InitTimeout(); }
        }
        /// <summary>
        /// IP of host server name (from which the connection was established).
        /// </summary>
        public string Host
        {
            get
            {
                return _Host;
            }
        }
        /// <summary>
        /// Database name from which the connection was established.
        /// </summary>
        public string DataBaseName
        {
            get
            {
                return _DataBaseName;
            }
        }
        /// <summary>
        /// Username used to connect to the database.
        /// </summary>
        public string User
        {
            get
            {
                return _UserLogin;
            }
        }

        /// <summary>
        /// Password of user used to connect to the database.
        /// </summary>
        public string Password
        {
            get
            {
                return _Password;
            }
        }
        /// <summary>
        /// Port of the PICKDP service server, from which the connection was established.
        /// </summary>
        public int Port
        {
            get
            {
                return _Port;
            }
        }
        /// <summary>
        /// Password of user D3 account used to connect to the database.
        /// </summary>
        public string D3Password
        {
            get
            {
                return _D3Password;
            }
        }

        #endregion

        #region Abrir conexión con la BBDD

        /// <summary>
        /// Establecer la conexión.
        /// (el servidor de la BBDD debe estar levantado y la BBDD donde se conecta debe existir).		
        /// </summary>
        /// <param name="Host">IP del host</param>
        /// <param name="Port">Puerto de la BBDD</param>
        /// <param name="Database">BBDD en la que se quiere realizar la conexión</param>
        /// <param name="Username">Usuario con el que se quiere conectar</param>
        /// <param name="Password">Password del usuario</param>
        /// <returns></returns>
        public int open(string Host, int Port, string Database, string Username, string Password, string D3AccountPassword)
        {
            // With timeout 0, InitTimeout does nothing here or at the end of opendb, so this
            // session never closes itself on idle unless a timer already exists from an earlier
            // call.
            this.ConnectionTimeout = 0D;//No timeout in this case
            return this.opendb(Host, Port, Database, Username, Password, D3AccountPassword, "", "");
        }
        public int open(string Host, int Port, string Database, string Username, string Password, string D3AccountPassword,int ConnectionTimeout)
        {
            // The int is taken as minutes. The timer starts here, before the connection exists,
            // and opendb restarts it on success, so the idle period counts from the end of a
            // successful open.
            this.ConnectionTimeout = ConnectionTimeout;
            return this.opendb(Host, Port, Database, Username, Password, D3AccountPassword, "", "");
        }

        public int open(string Host, int Port, string Database, string Username, string Password, int ConnectionTimeout)
        {
            this.ConnectionTimeout = ConnectionTimeout;
            return this.opendb(Host, Port, Database, Username, Password, "", "", "");
        }

        public int open(string Host, int Port, string Database, string Username, string Password)
        {
            this.ConnectionTimeout = 0D;//No timeout in this case
            return this.opendb(Host, Port, Database, Username, Password, "", "", "");
        }

        /// <summary>
        /// Establecer la conexión con conexion telnet (Usuario y contraseña)
        /// </summary>
        /// <param name="Host">IP del host</param>
        /// <param name="Port">Puerto de la BBDD por defecto</param>
        /// <param name="Database">BBDD</param>
        /// <param name="Username">Usuario con el que se quiere conectar</param>
        /// <param name="Password">Password del usuario</param>
        /// <returns></returns>
        public int open(string Host, int Port, string Database, string Username, string Password, 
                        string D3AccountPassword, string TelNetUser, string TelNetPassword)
        {
            // This overload leaves ConnectionTimeout as it was. The telnet flag stays set on the
            // object, so later open calls on the same object also take the telnet path.
            this.telnet = true; // key to continue with telnet conection
            return this.opendb(Host, Port, Database, Username, Password, D3AccountPassword, TelNetUser, TelNetPassword);
        }
        private int opendb(string Host, int Port, string Database, string Username, string Password, 
                            string D3AccountPassword, string TelnetUser, string TelNetPassword)
        {
            // A null Host throws here, before the try block, so the exception reaches the caller
            // instead of becoming kDatabase_SocketError.
            String server_ip = Host.Trim(); ;
            // Fresh parser and table lists for this session. Clean sets these to null, so they
            // have to be rebuilt before any table tracking can work again.
            DSFunc = new connFunctions();
            v_Tables = new ArrayList();
            v_TablesInstances = new ArrayList();
            v_Instances = new ArrayList();
            disposed=false;
            if (conectado)
            {
                return 0;
            }
            else
            {
                // An empty or all-whitespace host fails with kDatabase_NoHost before any socket is
                // created.
                if (server_ip == "")
                {
                    return connDatabase.kDatabase_NoHost;
                }
                else
                {
                    int server_puerto = Port;
                    int iTryTelnet = 0;
                    try
                    {
                        // The TcpClient constructor connects synchronously. A failed name lookup
                        // or a refused connection throws and is turned into kDatabase_SocketError
                        // by the outer catch.
                        server = new TcpClient(server_ip, server_puerto);
                        if (!server.Connected)
                        {
                            conectado = false;
                            this.noConnectionReason = kDatabase_SocketError;
                            return kDatabase_SocketError;
                        }
                        else {
                            this.Ip = System.Net.Dns.GetHostName();
                        }
                        conectado = true;
                        if (telnet) // conexion con telnet
                        {
                            // Each failed attempt closes the client and sets it to null, so the
                            // next pass opens a new TCP connection. If the third attempt succeeds,
                            // the loop breaks with iTryTelnet at 2; if all five fail, it ends at 5
                            // with server null.
                            for (iTryTelnet = 0; iTryTelnet < 5; iTryTelnet++) //5 telnet Attemps
                            {
                                if (server == null) server = new TcpClient(server_ip, server_puerto); // a new connection for each new attempt
                                connTelnet connTelnetObj = new connTelnet(TelnetUser, TelNetPassword, server);
                                if (connTelnetObj.connect(5000, this.Debug)) //5 segundos
                                {
                                    break;
                                }
                                else {
                                    server.Close();
                                    server = null;
                                }
                            }
                            //Con telnet comprobamos que ha hecho correctamente la conexion
                            if (iTryTelnet == 5)
                            {
                                conectado = false;
                                this.noConnectionReason = kDatabase_WrongTelnet;
                                return this.noConnectionReason;
                            }
                        }
                        // Sin telnet, el primer mensaje "ID:contraseña" lo envía el Deamon,
                        // con telnet lo envía el script que inicia el Deamon
                        try
                        {
                            // A SendTimeout of 0 means writes have no time limit. Any failure to
                            // set it is ignored, and the open continues.
                            server.SendTimeout = 0;
                        }
                        catch (Exception)
                        {
                        }
                        // The channel is created and started before the first read, and it gets
                        // this object as its DataBase so that it can call back into the
                        // connection.
                        DSCCanal = new connCommunication(server, this.Debug);
                        DSCCanal.DataBase = this;
                        DSCCanal.start();
                        Stream = server.GetStream();
                        // waitForOk reads the server's greeting lines. When it gives up, the TCP
                        // connection is closed and the open reports kDatabase_PickDPIsNotRunning.
                        if (waitForOk())
                        {
                            // Channel debug output is off for the login exchange and is turned
                            // back on, following this.Debug, only after the connection is fully
                            // set up.
                            DSCCanal.setDebug(false);
                            if (Verifica(Database, Username, Password, D3AccountPassword))
                            {
                                // These helpers take this connection and are built only after the
                                // login is accepted, because their work goes through the channel
                                // that is now authenticated.
                                DSFuncio = new connFunctions(this);
                                DSCfile = new connFileManager(DSCCanal);
                                Entorno = new connEnvironment(this);
                                // The version check asks the server through Entorno. A mismatch
                                // goes through close, which sends the disconnect line because
                                // conectado is still true at this point.
                                if (this.m_controlVersion)
                                {
                                    if (!Entorno.PDPServerVerion().Equals(kDatabase_ServerVersionRequired))
                                    {
                                        close();
                                        this.noConnectionReason = kDatabase_WrongServerVersion;
                                        this.conectado = false;
                                        return kDatabase_WrongServerVersion; 
                                    }
                                }
                                DSCCanal.setEntorno(Entorno);
                                DSCCanal.setDebug(Debug);
                                this.noConnectionReason = kDatabase_Success;
                                // The connection properties are stored only on success. After a
                                // failed open, Host, User and the others keep their earlier
                                // values, or null if no open has ever succeeded.
                                _Host = Host; _Port = Port; _DataBaseName = Database; _UserLogin = Username; _Password = Password; _D3Password = D3AccountPassword;
                                // Restarts the idle timer so that the timeout counts from the
                                // moment the session is ready.
                                this.InitTimeout();
                                this.m_BasicFunctions = new connFunctions(this);
                                return 0;
                            }
                            else {
                                conectado = false;
                                server.Close();
                                // A reply that names no reason still fails the open.
                                if (noConnectionReason == kDatabase_Success) noConnectionReason = kDatabase_SocketError;
                                return noConnectionReason;
                            }
                        }
                        else {
                            server.Close();
                            conectado = false;
                            this.noConnectionReason = kDatabase_PickDPIsNotRunning;
                            return this.noConnectionReason;
                        }
                    }
                    catch (Exception)
                    {
                        conectado = false;
                        noConnectionReason = kDatabase_SocketError;
                        return kDatabase_SocketError;
                    }
                }
            }
        }
        /// <summary>
        /// Returns true on the first line that contains MSG_OK. A line that reports expiry records
        /// kDatabase_DemoLicenseExpired and sets Expired, then keeps reading, so a later OK still
        /// opens a session in which getTable allows only MASTER. Other failure markers record a
        /// reason and return false, and so do the end of the stream and any exception.
        /// </summary>
        private bool waitForOk()
        {
            string aux = "";
            // The reader decodes with the system default encoding and is not disposed, so the
            // network stream stays open for the rest of the session.
            StreamReader r = new StreamReader(Stream, System.Text.Encoding.Default);
            try
            {
                while ((aux = r.ReadLine()) != null)
                {
                    // The OK test comes first, so a line that contains both MSG_OK and a failure
                    // marker counts as success.
                    if (aux.IndexOf(connInternalConstants.MSG_OK) >= 0)
                    {
                        return true;
                    }
                    if (aux.IndexOf(connInternalConstants.MSG_PIRATA) >= 0 ||
                        aux.IndexOf(connInternalConstants.MSG_EXPIRADO) >= 0 ||
                        aux.IndexOf(connInternalConstants.MSG_EXCEDIDO) >= 0 ||
                        aux.IndexOf(connInternalConstants.MSG_NO_LOG_CONECTIONS_FILE) >= 0 ||
                        aux.IndexOf(connInternalConstants.MSG_NO_VOC) >= 0 ||
                        aux.IndexOf(connInternalConstants.MSG_NO_MASTER) >= 0 ||
                        aux.IndexOf(connInternalConstants.MSG_NO_CONNECTIONS_FILE) >= 0 ||
                        aux.IndexOf(connInternalConstants.MSG_NO_USERS_FILE) >= 0 ||
                        aux.IndexOf(connInternalConstants.MSG_NO_MINIMUM_LICENSES) >= 0 ||
                        aux.IndexOf(connInternalConstants.MSG_WRONG_SERVER_VERSION) >= 0)
                    {
                        // getReason runs for an expiry line too, but the code it parses is then
                        // replaced by kDatabase_DemoLicenseExpired (97).
                        getReason(aux);
                        if (aux.IndexOf(connInternalConstants.MSG_EXPIRADO) >= 0)
                        {
                            Expired = true;
                            noConnectionReason = connDatabase.kDatabase_DemoLicenseExpired;
                        }
                        else{
                            return false;
                        }
                    }
                    else if (aux.ToUpper().IndexOf(connInternalConstants.MSG_LIMIT_REACHED_UD) >= 0 ||
                        aux.ToUpper().IndexOf(connInternalConstants.MSG_LIMIT_REACHED_UV) >= 0 ||
                        aux.ToUpper().IndexOf(connInternalConstants.MSG_LIMIT_REACHED_PI) >= 0)
                    {
                        this.noConnectionReason = kDatabase_LicenceReached;
                        return false;

                    }
                }
            }
            catch (Exception ex) { 
                ex.ToString();
            }
            // Reached when the server closes the stream without ever sending OK, or after an
            // exception was swallowed.
            return false;
        }
        /// <summary>
        /// Reads the numeric reason embedded in a server reply. field takes the second
        /// "!!"-separated part, and then the first "¡¡"-separated part of that. For a reply like
        /// "text!!88¡¡more", tmp becomes "88", which is kDatabase_NoUsersFile.
        /// </summary>
        private void getReason(string value)
        {
            string tmp = DSFunc.field(value, "!!", 2);
            tmp= DSFunc.field(tmp, "¡¡", 1);
            this.noConnectionReason = DSFunc.toInteger(tmp);
            if (this.noConnectionReason == 86 || this.noConnectionReason == 87)//kDatabase_IllegalAccount 86 y kDatabase_LogtoFailed=87 ->kDatabase_InvalidCredentials= 100
                this.noConnectionReason = connDatabase.kDatabase_InvalidCredentials;
        }
        public bool isExpired()
        {
            return Expired;
        }
        /// <summary>
        /// Sends the connect instruction and reads the reply. The reply must equal MSG_OK exactly
        /// for the method to return true. A listed failure reply records its reason, closes the TCP
        /// client and returns false. Any other reply, or no reply, returns false without closing
        /// anything, and opendb then does the close.
        /// </summary>
        private Boolean Verifica(string BaseDatos, string Usuario, string Password, string D3AccountPassword)
        {
            string Instruccion = "";
            string Respuesta = "";
            string orden = "";
            DSFunc = new connFunctions();
            /*According with de Caller , the Sever should release all the
            * resources used
            **/
            v_Caller = kCaller_Nobody;
            System.Diagnostics.StackTrace stackTrace = new System.Diagnostics.StackTrace();
            Exception ex = new Exception();
            string s = ex.StackTrace;
            // Frame 0 is the innermost call, and the loop runs outward to the outermost one. A
            // later match overwrites an earlier one, so the outermost frame whose namespace
            // matches decides v_Caller.
            for (int i = 0; i < stackTrace.FrameCount; i++)
            {
                System.Diagnostics.StackFrame sf = stackTrace.GetFrame(i);
                if (sf != null)
                {
                    System.Reflection.MethodBase currentMethod = sf.GetMethod();
                    if (currentMethod != null)
                    {
                        string name = (currentMethod.DeclaringType.Namespace);
                        if (name != null)
                        {
                            if (name.CompareTo("VSAdministrator") == 0)
                            {
                                // This timeout is written to the field directly without
                                // InitTimeout; the call to InitTimeout at the end of opendb then
                                // starts a 30-second timer.
                                this.k_Database_Timeout = 0.5D;
                            }
                            if (name.ToUpper().Equals("SYSTEM.DATA.SELMEREL"))
                            {
                                v_Caller = kCaller_PickDPAdo;
                            }
                            if (name.ToUpper().Equals("SELMEREL.CONTROLS"))
                            {
                                v_Caller = kCaller_Extensions;
                            }
                            if (name.ToUpper().Equals("SYSTEM.WEB.UI.ONSYSCONTROLS"))
                            {
                                v_Caller = kCaller_WebExtensions;
                            }
                            if (name.ToUpper().Equals("SELMEREL.REPORTINGSERVICES"))
                            {
                                v_Caller = kCaller_ReportingServices;
                            }
                        }
                    }
                }
            }
            string dateformat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern;
            dateformat.CompareTo("dd/MM/yyyy");

            // The fields are joined with connConstants.RM and the string ends with a trailing RM.
            // The order is database, user, password, host name, D3 password, caller code and
            // runtime flag; with caller 3 and runtime "0", the string ends in RM, 3, RM, 0, RM.
            Instruccion = connInternalConstants.MSG_CONECTAR + BaseDatos + connConstants.RM +
                            Usuario + connConstants.RM + Password + connConstants.RM +
                            Ip + connConstants.RM + D3AccountPassword + connConstants.RM +
                            v_Caller.ToString() + connConstants.RM + Runtime + connConstants.RM; 
            // escribe_salida sends the instruction through the channel and returns the reply. A
            // null reply is treated as a failed login.
            if ((orden = escribe_salida(Instruccion)) != null)
            {
                Respuesta = saca_orden(orden);
                if (Respuesta.CompareTo(connInternalConstants.MSG_OK) == 0)
                {
                    return true; //para continuar con otro objeto que puede estar pendiente.
                }
                // The matching differs from marker to marker: some match anywhere in the reply,
                // two must start it (IndexOf == 0), and the rest must equal the whole reply
                // (CompareTo == 0).
                if (Respuesta.IndexOf(connInternalConstants.MSG_PIRATA) >= 0 ||
                    Respuesta.IndexOf(connInternalConstants.MSG_EXPIRADO) >= 0 ||
                    Respuesta.IndexOf(connInternalConstants.MSG_EXCEDIDO) >= 0 ||
                    Respuesta.IndexOf(connInternalConstants.MSG_NO_LOG_CONECTIONS_FILE) >= 0 ||
                    Respuesta.IndexOf(connInternalConstants.MSG_NO_VOC) >= 0 ||
                    Respuesta.IndexOf(connInternalConstants.MSG_NO_MASTER) >= 0 ||
                    Respuesta.IndexOf(connInternalConstants.MSG_NO_CONNECTIONS_FILE) == 0 ||
                    Respuesta.IndexOf(connInternalConstants.MSG_NO_USERS_FILE) == 0 ||
                    Respuesta.CompareTo(connInternalConstants.MSG_BAD_PASSWORD) == 0 ||
                    Respuesta.CompareTo(connInternalConstants.MSG_BAD_PASSWORD) == 0 ||
                    Respuesta.CompareTo(connInternalConstants.MSG_USER_NOT_EXISTS) == 0 ||
                    Respuesta.CompareTo(connInternalConstants.MSG_USUARIOS) == 0 ||
                    Respuesta.CompareTo(connInternalConstants.MSG_ACCOUNT_NOT_IN_THE_REPOSITORY) == 0 ||
                    Respuesta.CompareTo(connInternalConstants.MSG_DISCONECT) == 0 ||
                    Respuesta.CompareTo(connInternalConstants.MSG_LOGTO_FAILED) == 0 ||
                    Respuesta.CompareTo(connInternalConstants.MSG_NO_MINIMUM_LICENSES) == 0 ||
                    Respuesta.CompareTo(connInternalConstants.MSG_NO_ADO_ACTIVATED) == 0)
                {
                    // Only these recognized failures close the socket here. If the reply carries
                    // no number, opendb's later check turns a reason still at Success into
                    // kDatabase_SocketError.
                    getReason(Respuesta);
                    try
                    {
                        server.Close();//Cierro la conexion TCP
                        conectado = false;
                        return false;
                    }
                    catch (Exception ex1)
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return false;
            }
        }
        #endregion

        #region Cerrrar conexión con la BBDD

        /// <summary>
        /// Returns false only when the disconnect exchange itself throws. Either way, every session
        /// reference is dropped afterwards.
        /// </summary>
        public bool close()
        {
            return realclose();
        }
        /// <summary>
        /// Drops every session object, stops the idle timer and sets the table lists to null. After
        /// this, getTable returns null because the connection is no longer marked as connected, and
        /// a new open rebuilds the lists.
        /// </summary>
        private void Clean() {
            server = null;
            Stream = null;
            DSCCanal = null;
            DSCfile = null;
            DSFunc = null;
            DSFuncio = null;
            Entorno = null;
            m_BasicFunctions = null;
            if (m_Timer != null) { m_Timer.Stop(); m_Timer = null; }
            v_Instances = null;
            v_Tables = null;
            v_TablesInstances = null;
            System.GC.Collect();
        }
        /// <summary>
        /// Tracked tables are closed first, then the server is told to disconnect, unless the
        /// connection was aborted or the client is already gone. Clean runs on every path, but
        /// conectado is reset only on the disconnect paths, which is why ConnectionAbort resets it
        /// itself.
        /// </summary>
        private bool realclose() {
            if (!conectado)
            {
                Clean();
                return true;
            }
            int n;
            ArrayList t;
            // The lock is taken on the same list object that getTable and the other table methods
            // lock, so no table can be handed out while the tables are being closed. An exception
            // from any table's RealClose ends the loop inside the try.
            lock (t = v_Tables)
            {
                try
                {
                    for (n = 0; n < v_Tables.Count; n++)
                    {
                        ((connDatabase.m_Tables)v_Tables[n]).Tabla.RealClose();
                    }
                    v_Tables.Clear();
                }
                catch { }
            }
            // After ConnectionAbort, the link is treated as already broken, so nothing is written
            // to it.
            if (!this.m_ConnectionAborted)
            {
                if (server == null)
                {
                    Clean();
                    return true;
                }
                try
                {
                    // The disconnect line is encoded with the same default encoding that waitForOk
                    // reads with, and it ends with connConstants.LF.
                    byte[] orden = System.Text.Encoding.Default.GetBytes(connInternalConstants.MSG_DISCONECT + connConstants.LF);
                    this.server.GetStream().Write(orden, 0, orden.Length);
                    this.server.Client.Shutdown(System.Net.Sockets.SocketShutdown.Both);
                    this.server.Client.Close();
                    conectado = false;
                    Clean();
                    return true;
                }
                catch (Exception ex)
                {
                    conectado = false;
                    Clean();
                    return false;
                }
            }
            else
            {
                Clean();
                return true;
            }
        }

        #endregion
        #region Métodos de consulta

        private Boolean conected()
        {
            return conectado;
        }

        private String getEstado()
        {
            return Estado;
        }

        /// <summary>
        /// Text for the last failure code recorded by opendb, waitForOk or Verifica, taken from
        /// LocalizedMessages.
        /// </summary>
        public string getErrorMessage()
        {
            return this.getStatusMessage(this.noConnectionReason);
        }

        #endregion

        #endregion
        #region Creacion de listas, Ejecución de isntrucciones y llamadas a rutinas
        /// <summary>
        /// Create arrays with AccessStatement.s
        /// <param name="AccessStatement">String AccessStatement. A access statement is a pickBASIC sentence.</param>
        /// <param name="ListNumber">String.Number of list to use (0,...,9)</param>
        /// </summary>
        [Obsolete("Please use the Select Method.")]
        public string CreateSelectList(string AccessStatement, string ListNumber)
        {
            // Forwards to the file manager, which exists only after a successful open; before
            // that, DSCfile is null and this throws.
            return DSCfile.execute(AccessStatement, ListNumber);
        }
        /// <summary>
        /// Crear una lista con un AccessStatement.
        /// Crea en la BBDD dos listas a modo de diccionario nombre/dato (ej:userno(OP)/OP)
        /// similar a la sentencia de PickBASIC:
        ///	CREATELIST List.1 AS DICTIONARY WITH USERNO "OP" COMPANYNAME
        /// </summary>
        /// <param name="AccessStatement">Sent</param>
        /// <param name="KeyName">Key</param>
        /// <param name="ColumnName">ing</param>
        [Obsolete("Please use the Select Method")]
        public string CreateList(string AccessStatement,string KeyName,string ColumnName)
        {
            return DSCfile.createlist(AccessStatement, KeyName, ColumnName);
        }
        /// <summary>
        /// Ejecutar una SRTN pasandole un string como parámetro.
        /// Equivale la instrucion de PickBASIC:
		///		Abrir la SRTN -> Entrar los parametros -> 
		///		-> Tenemos en programa en CALLING mode y cuando se produce el Retorno en parametro nos devuelve
		///		un  String.
        /// </summary>
        /// <param name="Name">Nombre de la SRTN</param>
        /// <param name="Parameter">Parámetro(s) de entrada</param>
        /// <returns></returns>
        public string call(string Name, string Parameter)
        {
            // Forwards to the file manager's subrutina. Exceptions thrown by the call reach the
            // caller.
            string tmp = "";
            try
            {
                tmp = DSCfile.subrutina(Name, Parameter);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return tmp;
        }
        /// <summary>
        /// Ejecutar una SRTN pasandole un array como parámetro.
        /// Equivale la instrucion de PickBASIC:
        ///		Abrir la SRTN -> Entrar los parametros(tantos como tenga el array) -> 
        ///		-> Tenemos en programa en CALLING mode y cuando se produce el Retorno en parametro nos devuelve
        ///		un  String.
        /// </summary>
        /// <param name="Name">Nombre de la SRTN</param>
        /// <param name="Parameters">Array de parámetro(s) de entrada</param>
        /// <returns></returns>
        public string[] call(string Name, string[] Parameters)
        {
            // More than 20 parameters are rejected before anything is sent. A null array throws
            // when its Length is read.
            if (Parameters.Length > 20)
            {
                throw new Exception("Maximun parameters alowed are 20");
            }
            else
            {
                return DSCfile.subrutina(Name, Parameters);
            }
        }
        #endregion
        #region Transacciones

        public connTransStatus BeginTransaction()
        {
            v_TransactionStarted = false;
            // getEnvironment is null before a successful open, so this line throws
            // NullReferenceException in that state.
            if (!this.getEnvironment().supportTransactions())
                throw new InvalidOperationException("The transactions are not supported by this database");
            return this.BeginTransaction(m_Trans_ReadCommited);
        }
        public connTransStatus BeginTransaction(int IsolationLevel)
        {
            v_TransactionStarted = false;
            if (!this.getEnvironment().supportTransactions())
                throw new InvalidOperationException("The transactions are not supported by this database");
            // The status object returned here is what Commit and RollBack later take. They refuse
            // it unless its TransactionSuccess is true.
            return this.DSCfile.BeginTrans(IsolationLevel);
        }
        public connTransStatus Commit(connTransStatus value)
        {
            if (!this.getEnvironment().supportTransactions())
                throw new InvalidOperationException("The transactions are not supported by this database");
            if (!value.TransactionSuccess)
                throw new InvalidOperationException("The transaction not was initiated");
            // The outcome of the file manager's Commit is stored in the same status object that
            // was passed in, and that object is returned.
            value.SetCommited(this.DSCfile.Commit());
            return value;
        }
        public connTransStatus RollBack(connTransStatus value)
        {
            if (!this.getEnvironment().supportTransactions())
                throw new InvalidOperationException("The transactions are not supported by this database");
            if (!value.TransactionSuccess)
                throw new InvalidOperationException("The transaction not was initiated");
           // As with Commit, the rollback outcome is stored in the status object that was passed
           // in.
           value.SetRollBacked(this.DSCfile.RollBack());
           return value;
        }

        #endregion
        /// <summary>
        /// Reset some list ( 0 to 9)
        /// <param name="ListNumber">String.Number of list to use (0,...,9)</param>
        /// </summary>
        public void ClearSelectList(string ListNumber)
        {
            // Forwards the list number unchanged; the file manager receives it as a string.
            DSCfile.clearselect(ListNumber);
        }
        private Boolean Logto(string AccountName)
        {
            return DSCfile.Logto(AccountName);
        }

        /// <summary>
        /// All request and reply traffic goes through the channel object that opendb started.
        /// </summary>
        private string escribe_salida(string Buffer)
        {
            return DSCCanal.escribe_salida(Buffer); 
        }
        private void Consola(string Mensaje)
        {
        }
        private string saca_orden(string Buffer)
        {
            return DSFunc.saca_orden(Buffer);
        }
        /// <summary>
        /// Null before a successful open and after close, which the transaction methods depend on.
        /// </summary>
        public connEnvironment getEnvironment()
        {
            return Entorno;
        }
        public Boolean isConnected()
        {
            return this.conectado;
        }
        private string getMsgError()
        {
            return Estado;
        }
        /// <summary>
        /// Returns null when not connected. When the license has not expired, a name that is
        /// already tracked gets its count raised and a Clone is returned; a new name gets a fresh
        /// connTable, tracked with count 1. For example, two getTable("X") calls leave a count of
        /// 2, and two RemoveTableInstance calls are then needed before RealClose runs.
        /// </summary>
        public connTable getTable(string TableName)
        {
            if (!this.isConnected()) return null;
            if (!this.Expired)
            {
                int n;
                ArrayList t;
                lock (t = v_Tables)
                {
                    for (n = 0; n < v_Tables.Count; n++)
                    {
                        if (((connDatabase.m_Tables)v_Tables[n]).Tabla.getTableName().
                            CompareTo(TableName) == 0) {
                            ((connDatabase.m_Tables)v_Tables[n]).Instances++;
                            return ((connDatabase.m_Tables)v_Tables[n]).Tabla.Clone();
                        }
                    }
                }
                connTable ntable = new connTable(TableName, this);
                connDatabase.m_Tables mTable = new connDatabase.m_Tables();
                mTable.Instances++;
                mTable.Tabla = ntable;
                v_Tables.Add(mTable);
                return ntable;
            }
            else {
                // On an expired license only "MASTER" is served, as a new table that is not
                // tracked; any other name throws.
                if (TableName.CompareTo("MASTER") == 0) {
                    return new connTable("MASTER", this);
                }
                throw new Exception("The trial period has been expired");
            }
        }
        /// <summary>
        /// A module value of zero or less becomes 1, and the five values are joined with
        /// connConstants.AM. With Modulo_Dict 0 and Modulo_Data 7, the string ends with "1", AM,
        /// "7". A reply of "-1" means failure; the reply is kept in Estado in both cases.
        /// </summary>
        private bool CreateTable(string Dict_Tabla, string Data_Tabla, string Tipo, int Modulo_Dict, int Modulo_Data)
        {
            string parametros;
            string ret;
            //Nulls management
            if (Modulo_Dict <= 0)
                Modulo_Dict = 1;
            if (Modulo_Data <= 0)
                Modulo_Data = 1;
            parametros = Dict_Tabla + connConstants.AM +
                        Data_Tabla + connConstants.AM + Tipo + connConstants.AM +
                        Modulo_Dict.ToString() + connConstants.AM + Modulo_Data.ToString();
            ret = this.call("OBJ_CREAR_TABLA", parametros);
            if (ret == "-1")
            {
                this.Estado = ret;
                return false;
            }
            else
            {
                this.Estado = ret;
                return true;
            }
        }

        internal connCommunication getChannel()
        {
            return DSCCanal; 
        }
        internal connFileManager getFileManager()
        {
            return DSCfile;
        }

        #region Métodos usados por connRecordset
        /// <summary>
        /// Select.
        /// Similar a la instrucción PickBASIC -> SELECT TableName WITH Criteria BY SortBy 
        /// Returns a recordset, null in case of error
        /// </summary>
        /// <param name="TableName">Table Name</param>
        /// <param name="Criteria">Condition to filter the selection</param>
        /// <param name="SortBy">Sorting criteria</param>
        /// <param name="ColumnNames">Array columns to get</param>
        /// <param name="RecordsInCache">Number of record loaded in advance</param>
        /// <returns></returns>
        public connRecordset select(string TableName, string Criteria, string SortBy, string ColumnNames,int RecordsInCache)
        {
            // A constructor failure is rethrown as a plain Exception that carries only the
            // message. A recordset whose IsOk is false is returned as null rather than thrown.
            connRecordset ret = null;
            try
            {
                ret = new connRecordset(this, TableName, Criteria, SortBy, ColumnNames, RecordsInCache);
            }
            catch (Exception ex) {
                throw new Exception(ex.Message);
            }
            if (!ret.IsOk()) return null;
            return ret;
        }
        public connRecordset select(string TableName, string[] Criteria, string SortBy, string ColumnNames, int RecordsInCache)
        {
            connRecordset ret = null;
            try
            {
                ret = new connRecordset(this, TableName, Criteria, SortBy, ColumnNames, RecordsInCache);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            if (!ret.IsOk()) return null;
            return ret;
        }
        public connRecordset select(string TableName, string Criteria, string SortBy, string ColumnNames)
        {
            connRecordset ret = null;
            try
            {
                // Without a cache size, 10000 records are loaded in advance.
                ret = new connRecordset(this,TableName,Criteria,SortBy,ColumnNames,10000);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            if (!ret.IsOk()) return null;
            return ret;
        }
        public connRecordset select(string TableName, string[] Criteria, string SortBy, string ColumnNames)
        {
            connRecordset ret = null;
            try
            {
                ret = new connRecordset(this, TableName, Criteria, SortBy, ColumnNames, 10000);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            if (!ret.IsOk()) return null;
            return ret;
        }
        public connRecordset select(string TableName, string Criteria, string SortBy, string ColumnNames,bool CreateSchemaOnly)
        {
            connRecordset ret = null;
            try
            {
                // When CreateSchemaOnly is false, this overload behaves exactly like the
                // four-argument one, with a cache of 10000.
                if (CreateSchemaOnly)
                {
                    ret = new connRecordset(this, TableName, Criteria, SortBy, ColumnNames, CreateSchemaOnly);
                }
                else { 
                    ret = new connRecordset(this, TableName, Criteria, SortBy, ColumnNames, 10000);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            if (!ret.IsOk()) return null;
            return ret;
        }
        public connRecordset select(string TableName, string ColumnNames, string StoredProcedureName, string[] Parameters)
        {
            connRecordset ret = null;
            try
            {
                // Builds the recordset from a stored procedure and its parameters rather than from
                // a selection criterion.
                ret = new connRecordset(this, TableName, ColumnNames, StoredProcedureName, Parameters);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
            if (!ret.IsOk()) return null;
            return ret;
        }
        #endregion
        #region Métodos para consultar estado del protocolo usado en las comunicaciones
        /// <summary>
        /// Byte counters kept by the channel for the current session; DSCCanal is null before open
        /// and after close.
        /// </summary>
        public long getBytesReceived()
        {
            return DSCCanal.getEntrados();
        }
        public long getBytesSent()
        {
            return DSCCanal.getSalidos();
        }
        private long getTimeEmitedBytes()
        {
            return DSCCanal.getTiempoEmision();
		}
        private long getTimeReceivedByted()
        {
            return DSCCanal.getTiempoRecepcion();
        }
        #endregion
        #region Métodos para consultar el estado de la conexión
        /// <summary>
        /// LocalizedMessages receives this connection along with the code.
        /// </summary>
        public string getStatusMessage(int StatusCode)
        {
            return LocalMsg.getMessage(this, StatusCode);
        }
        public string getStatusMessage()
        {
            return this.getErrorMessage();
        }
        /// <summary>
        /// Return the sting message
        /// </summary>
        /// <param name="StatusCode"></param>
        /// <returns></returns>
        private string connDatabaseStatus(int StatusCode)
        {
            string result = "";
            switch (StatusCode)
            {
                case connDatabase.kDatabase_IllegalAccount:
                    result = "Illegal Account";
                    break;
                case connDatabase.kDatabase_DemoLicenseExpired:
                    result = "Demo license expired";
                    break;
                case connDatabase.kDatabase_LogtoFailed:
                    result = "Log to failed";
                    break;
                case connDatabase.kDatabase_NoAvailableLicenses:
                    result = "No available licenses.";
                    break;
                case connDatabase.kDatabase_NoConnectionsFile:
                    result = "No connections file.";
                    break;
                case connDatabase.kDatabase_NoHost:
                    result = "No host";
                    break;
                case connDatabase.kDatabase_NoLogConnectionsFile:
                    result = "No log connections file";
                    break;
                case connDatabase.kDatabase_NoMasterDictionary:
                    result = "No master dictionary";
                    break;
                case connDatabase.kDatabase_NoMasterTable:
                    result = "No master table";
                    break;
                case connDatabase.kDatabase_NoUsersFile:
                    result = "No users file";
                    break;
                case connDatabase.kDatabase_SocketError:
                    result = "Socket error";
                    break;
                case connDatabase.kDatabase_Success:
                    result = "Success";
                    break;
                case 1:
                    result = "Unknown code";
                    break;
            }
            return result;

        }

        /// <summary>
        /// realclose skips the disconnect line because of the flag set here. On that path it does
        /// not reset conectado, so that is done here after the call.
        /// </summary>
        internal void ConnectionAbort()
        {
            m_ConnectionAborted = true;
            this.realclose();
            this.conectado = false;
        }

        #endregion
        /// <summary>
        /// Return an array containing all the tables instanced
        /// </summary>
        internal connTable[] Tables
        {
            // Takes a snapshot of the tracked tables in list order. It throws after Clean, because
            // v_Tables is null then.
            get { connTable[] ret = new connTable[v_Tables.Count];
            for (int i = 0; i < ret.Length; i++)
            {
                ret[i] = ((connDatabase.m_Tables)v_Tables[i]).Tabla;
            }
            return ret;
            }
        }

        #region Table 
        /// <summary>
        /// A table whose name is already tracked is ignored, and the existing entry's count is not
        /// raised. A new name gets a wrapper with count 1.
        /// </summary>
        internal void AddTable(connTable table) {
            connTable xx;
            int j;
            ArrayList t;
            lock (t = v_Tables)
            {
                for (j = 0; j < v_Tables.Count; j++)
                {
                    xx = ((connDatabase.m_Tables)v_Tables[j]).Tabla;
                    if (xx.getTableName().Equals(table.getTableName()))
                    {
                        return;
                    }
                }
                // The list holds the wrappers that getTable adds.
                connDatabase.m_Tables mTable = new connDatabase.m_Tables();
                mTable.Instances++;
                mTable.Tabla = table;
                v_Tables.Add(mTable);
            }
        }
        /// <summary>
        /// Removes the entry whatever its count is, and does not call RealClose on the table.
        /// </summary>
        internal void RemoveTable(string TableName) {
            int k;
            ArrayList t;
            lock (t = v_Tables)
            {
                k = IndexOfTable(TableName);
                if (k >= 0)
                {
                    v_Tables.RemoveAt(k);
                }
            }
        }
        /// <summary>
        /// A linear search with case-sensitive Equals, returning -1 when no tracked table has that
        /// name.
        /// </summary>
        internal int IndexOfTable(string TableName) {
            for (int i = 0; i < v_Tables.Count; i++)
            {
                if (((connDatabase.m_Tables)v_Tables[i]).Tabla.getTableName().Equals(TableName))
                {
                    return i;
                }
            }
            return -1;
        }
        internal connTable getTableFromList(string TableName)
        {
            int k = IndexOfTable(TableName);
            if (k >= 0)
            {
                return ((connDatabase.m_Tables)v_Tables[k]).Tabla;
            }
            else {
                return null;
            }
        }
        /// <summary>
        /// Lowers the count of the entry with the same name. Only when the count reaches 0 does it
        /// call RealClose on the table that was passed in, remove the entry and return RealClose's
        /// result. A count of 2 drops to 1 and the method returns false. Exceptions are swallowed
        /// and also give false.
        /// </summary>
        internal bool RemoveTableInstance(connTable Tabla) {
            bool ret = false;
            if (v_Tables == null || v_Tables.Count == 0)
                return false;
            try
            {
                int n;
                ArrayList t;
                lock (t = v_Tables)
                {
                    for (n = 0; n < v_Tables.Count; n++)
                    {
                        if (((connDatabase.m_Tables)v_Tables[n]).Tabla.getTableName().
                            CompareTo(Tabla.getTableName()) == 0)
                        {
                            ((connDatabase.m_Tables)v_Tables[n]).Instances--;
                            if (((connDatabase.m_Tables)v_Tables[n]).Instances == 0)
                            {
                                // Remove from vector.
                                ret = Tabla.RealClose();
                                v_Tables.RemoveAt(n);
                                return ret;
                            }
                        }
                    }
                }
            }
            catch { };
            return false;
        }
        private void ClearTables() {
            v_Tables.Clear();
            v_TablesInstances.Clear();
        }
        #endregion

        #region Timeout 
        /// <summary>
        /// Minutes are converted to milliseconds: 2 gives 120000. The timer repeats by default, and
        /// Stop followed by Start restarts the full interval, so each call pushes the idle close
        /// back.
        /// </summary>
        internal void InitTimeout() {
            if (this.ConnectionTimeout <= 0)
            { return; }
            if (m_Timer == null)
            {
                m_Timer = new System.Timers.Timer(ConnectionTimeout * 60 * 1000D);//Minutos*60 segundos*1000 para milisegundos
                m_Timer.Elapsed += new System.Timers.ElapsedEventHandler(m_Timer_Elapsed);
                m_Timer.Start();
            }
            else {
                m_Timer.Stop();
                m_Timer.Start();    
            }
        }
        /// <summary>
        /// Runs on a timer thread. The channel is copied into a local because close calls Clean,
        /// which sets DSCCanal to null; Monitor.Exit must release the same object that was entered.
        /// </summary>
        private void m_Timer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // An exchange with the server in progress holds the channel: the connection is then
            // left open, and the end of the exchange starts the timeout again.
            connCommunication canal = DSCCanal;
            if (canal == null || !System.Threading.Monitor.TryEnter(canal)) return;
            try { this.close(); }
            finally { System.Threading.Monitor.Exit(canal); }
        }
        #endregion

        private bool DemoExpirada() {
            DateTime ini = new DateTime(2007, 7, 1);
            DateTime fin = new DateTime(2008,2,1);
            DateTime actual = DateTime.Now;
            if (actual.CompareTo(fin) > 0)
            {
                return true;
            }
            if (System.DateTime.Now.CompareTo(ini) < 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Pairs a tracked table with the number of instances handed out; the entry is removed when
        /// RemoveTableInstance brings the count to 0.
        /// </summary>
        internal class m_Tables
        {
            public int Instances;
            public connTable Tabla;
        }
        #region IDisposable Members

        /// <summary>
        /// SuppressFinalize keeps the finalizer from running again once this explicit disposal has
        /// run.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        ~connDatabase(){
            this.Dispose();
        }

        /// <summary>
        /// The first call closes the session if it is still connected and sets disposed; a later
        /// call only runs Clean. opendb resets disposed to false, so an object that is opened again
        /// is closed again by its next Dispose.
        /// </summary>
        public void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (this.isConnected())
                    this.close();
                disposed = true;
            }
            else
            {
                this.Clean();
            }
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// The explicit interface member forwards to the public Dispose, so both paths behave the
        /// same.
        /// </summary>
        void IDisposable.Dispose()
        {
            this.Dispose();
        }

        #endregion

        #region IDisposable Members


        /// <summary>
        /// Same value as isConnected: true from the TCP connect onward until a failure or close.
        /// </summary>
        public Boolean Connected
        {
            get 
            {
                return this.isConnected();
            }
        }

        #endregion
    }
}
