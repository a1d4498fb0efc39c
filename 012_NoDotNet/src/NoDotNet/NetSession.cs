/*
 * Logs on to a server and hands out the objects that work through that connection. The host string
 * may name several hosts separated by ';'. These are stored in the static ipClusters list and
 * tried in order on port 9003, and MessageController later uses the same list with clusterPointer
 * for failover. For type "qm", the logon goes through QmCliLib on port 4243 instead. The
 * MessageController created at logon is passed to each NetFile, NetDictionary, NetSelectList,
 * NetSubroutine and NetCommand, so they all share one connection until Close.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
namespace NoDotNet
{
    public class NetSession
    {
        /// <summary>
        /// Made by the constructor that logged on. Open replaces it, but objects created earlier
        /// keep the old one.
        /// </summary>
        MessageController msg;
        public string Hostname { get; set; }
        public string IpAddress { get; set; }
        public string Account { get; set; }
        public string UserName { get; set; }
        [System.ComponentModel.PasswordPropertyText(true)]
        public string Password { get; set; }
        public bool IsActive { get; set; }
        public int Status { get; set; }
        public int Timeout { get; set; }
        /// <summary>
        /// Static, so one value serves every session and file in the process. Each constructor
        /// resets them to lock 0, release 0 and blocking 2, and NetFile copies them when it is
        /// built.
        /// </summary>
        public static int LockStrategy { get; set; }
        public static int ReleaseStrategy { get; set; }
        public static int BlockingStrategy { get; set; }
        /// <summary>
        /// Set only on the qm path; the netbasic constructors leave it at its default, Netbasic.
        /// </summary>
        public ServerTypes ServerType { get; set; }
        /// <summary>
        /// Tries each host in turn until one logs on, then records the caller's values and returns.
        /// A connect failure or refused logon keeps its message and moves on to the next host, and
        /// other exceptions also advance clusterPointer. If every host fails, a NetSessionException
        /// carries the last message.
        /// </summary>
        public NetSession(string hostName,string accountName, string userName, string password)
        {
            LockStrategy = 0; BlockingStrategy = 2; ReleaseStrategy = 0;
            // For example, "hostA;hostB" gives two entries, tried in that order.
            string[] clusters = hostName.Split(';');
            string errMessage = "Unknown exception";
            string[] result = new string[0];
            // Clearing the static list also affects failover for every other session in the
            // process.
            ipClusters.Clear();
            foreach(string cluster in clusters)
            {
                ipClusters.Add(cluster);
            }

            foreach(string ipCluster in ipClusters)
            {

                try
                {

                    msg = new MessageController(ipCluster, 9003);
                    if (!msg.Connected)
                    {
                        throw new NetSessionException("Invalid Hostname or Port");
                    }
                    string[] message = new string[3];
                    message[0] = userName;
                    message[1] = password;
                    message[2] = accountName;
                    result = msg.SendMessage(NetSession.MessageType.Logon, message);

                    if (result[0] != "0")
                    {
                        throw new NetSessionException(result[1]);
                    }
                    else
                    {
                        this.Account = accountName;
                        this.Hostname = hostName;
                        this.UserName = userName;
                        this.Password = password;

                        // RemoteEndPoint prints as address:port, so the part before the first ':'
                        // is kept; for example, "a.b.c.d:9003" gives "a.b.c.d".
                        this.IpAddress = msg.session.Client.RemoteEndPoint.ToString().Split(':')[0];
                        this.IsActive = true;
                        return;
                    }
                }
                catch(NetSessionException nse)
                {
                    errMessage = nse.Message;
                }
                catch(Exception ex)
                {
                    clusterPointer++;
                    errMessage = ex.Message;
                }

            }

            this.IsActive = false;

            throw new NetSessionException(errMessage);
            
        }
        /// <summary>
        /// MessageController's serverType picks the transport from this enum: Netbasic and
        /// MvonSharp use the socket, and OpenQm uses QmCliLib.
        /// </summary>
        public enum ServerTypes
        {
            Netbasic,
            MvonSharp,
            Mvon,
            OpenQm,
            Jbase
        }
        /// <summary>
        /// type must already be lowercase; NetObjects lowercases it. "mvon#" and "netbasic" take
        /// the socket path and "qm" the QmCliLib path. Any other value returns at once with
        /// IsActive false, msg unset and no exception.
        /// </summary>
        public NetSession(string hostName, string accountName, string userName, string password, string type)
        {
            LockStrategy = 0; BlockingStrategy = 2; ReleaseStrategy = 0;
            string[] clusters = hostName.Split(';');
            string errMessage = "Unknown exception";
            ipClusters.Clear();
            foreach(string cluster in clusters)
            {
                ipClusters.Add(cluster);
            }
            switch (type)
            {
                case "mvon#":
                case "netbasic":
                    foreach (string ipCluster in ipClusters)
                    {

                        try
                        {

                            msg = new MessageController(ipCluster, 9003);
                            if (!msg.Connected)
                            {
                                // A host that could not be reached is skipped without touching
                                // errMessage or clusterPointer.
                                continue;
                            }
                            string[] message = new string[3];
                            message[0] = userName;
                            message[1] = password;
                            message[2] = accountName;
                            string[] result = msg.SendMessage(NetSession.MessageType.Logon, message);

                            if (result[0] != "0")
                            {
                                throw new NetSessionException(result[1]);
                            }
                            else
                            {
                                this.Account = accountName;
                                this.Hostname = hostName;
                                this.UserName = userName;
                                this.Password = password;

                                this.IpAddress = msg.session.Client.RemoteEndPoint.ToString().Split(':')[0];
                                this.IsActive = true;
                                return;
                            }
                        }
                        catch (NetSessionException nse)
                        {
                            errMessage = nse.Message;
                        }
                        catch (Exception ex)
                        {
                            clusterPointer++;
                            errMessage = ex.Message;
                        }

                    }
                    break;
                case "qm":
                    try
                    {
                        ServerType = ServerTypes.OpenQm;
                        // Drops an already open QmCliLib connection before connecting.
                        if (QmCliLib.QmCliLib.Connected())
                        {
                            QmCliLib.QmCliLib.Disconnect();
                        }
                        bool bResult = false;
                        try
                        {
                            this.Account = accountName;
                            this.Hostname = hostName;
                            this.UserName = userName;
                            this.Password = password;
                            bResult = QmCliLib.QmCliLib.Connect(hostName, 4243, userName, password, accountName);
                            // This constructor sets serverType to OpenQm, so later requests go
                            // through Callx rather than a socket.
                            msg = new MessageController();
                            this.IsActive = bResult;
                            // On refusal, QmCliLib's own error text becomes the message of the
                            // exception thrown below.
                            if (!bResult) errMessage = QmCliLib.QmCliLib.Error();
                        }
                        catch (Exception ex)
                        {
                            this.IsActive = false;
                            errMessage = ex.Message;
                        }

                        
                    }
                    catch (Exception ex)
                    {
                        this.IsActive = false;
                        errMessage = ex.Message;
                    }
                    // A session that did not connect is refused, as a failed netbasic logon is.
                    if (this.IsActive) return;
                    break;
                default:
                    return;
            }

            this.IsActive = false;

            throw new NetSessionException(errMessage);
        }
        public void Open()
        {
            // Connects again as the constructor did, with the type names its switch takes, and
            // this session goes on over the new connection.
            NetSession session = new NetSession(Hostname, Account, UserName, Password, ServerType == ServerTypes.OpenQm ? "qm" : ServerType == ServerTypes.MvonSharp ? "mvon#" : "netbasic");
            // Objects created earlier keep the old MessageController; only objects made after this
            // call use the new one. The inner constructor has also reset the static strategies and
            // ipClusters.
            msg = session.msg;
            IpAddress = session.IpAddress;
            IsActive = session.IsActive;
        }
        /// <summary>
        /// Returns true whenever SendMessage returns, whatever the reply. The single null entry is
        /// sent as an empty field, so the request is "32" followed by one separator. SendMessage
        /// may fail over to another host during this call.
        /// </summary>
        public bool HeatBeat()
        {
            string[] message = new string[1];
            try
            {
                string[] result = this.msg.SendMessage(NetSession.MessageType.HeatBeat, message);

            }
            catch(Exception ex)
            {
                return false;
            }
            return true;
        }
        public void Dispose()
        {
        }
        /// <summary>
        /// For server types other than the three handled, nothing is closed and IsActive stays as
        /// it was.
        /// </summary>
        public void Close()
        {
            switch(this.ServerType)
            {
                case ServerTypes.Netbasic:
                case ServerTypes.MvonSharp:
                    // Closes only the socket; msg is kept, and Open later builds a new connection.
                    this.msg.session.Client.Close();
                        break;

                case ServerTypes.OpenQm:
                    QmCliLib.QmCliLib.Disconnect();
                    break;
                default:
                    return;
            }
            this.IsActive = false;
        }
        /// <summary>
        /// The NetXML runs its commands through a new NetCommand on this session's connection.
        /// </summary>
        public NetXML CreateNetXML()
        {
            return new NetXML(this.CreateNetCommand());
        }
        public NetCommand CreateNetCommand()
        {
            NetCommand command = new NetCommand(msg);
            return command;
        }
        public NetSelectList CreateNetSelectList(int selectListNo)
        {
            NetSelectList select = new NetSelectList(selectListNo, msg);
            return select;
        }
        /// <summary>
        /// Any failure, including a network error, surfaces as "Invalid File Name Specified".
        /// </summary>
        public NetFile CreateNetFile(string fileName)
        {

            try
            {
                NetFile file = new NetFile(fileName, msg);
                return file;
            }
            catch(Exception ex)
            {
                throw new NetFileException("Invalid File Name Specified");
            }
        }
        public NetDictionary CreateNetDictionary(string fileName)
        {
            try
            {
                NetDictionary file = new NetDictionary(fileName, msg);
                return file;
            }
            catch (Exception)
            {
                throw new NetFileException("Invalid File Name Specified");
            }
        }
        /// <summary>
        /// The subroutine uses msg, the same connection as every other object of this session.
        /// </summary>
        public NetSubroutine CreateNetSubroutine(string subroutineName, int noArgs)
        {
            NetSubroutine subroutine = new NetSubroutine(subroutineName, noArgs, msg);
            return subroutine;
        }
        public NetDynArray CreateNetDynArray()
        {
            return new NetDynArray();
        }
        public NetDynArray CreateNetDynArray(string array)
        {
            return new NetDynArray(array);
        }
        public NetDataSet CreateNetDataSet()
        {
            return new NetDataSet(this);
        }
        public enum ClientCommandStatus
        {
            CommandInProgress,
            CommandComplete
        }
        public enum ErrorCodes
        {
            BadLoginName = 8011,
            BasdPassword = 80019
        }
        /// <summary>
        /// The same char 1 separator that MessageController uses internally.
        /// </summary>
        public static string sep = ((char)1).ToString();
        /// <summary>
        /// Sent as the number itself: Logon is 1 and each later member counts up by one (OpenFile
        /// is 12, HeatBeat 32). Inserting or reordering members therefore changes what the server
        /// receives.
        /// </summary>
        public enum MessageType
        {
            Logon = 1,
            Exit,
            ExecuteCommand,
            ClearList,
            FormList,
            GetList,
            ReadList,
            SaveList,
            SelectNext,
            Select,
            CheckLastRecordRead,
            OpenFile,
            OpenDictionary,
            ReadRecord,
            ClearFile,
            CloseFile,
            DeleteRecord,
            IsRecordLocked,
            LockFile,
            UnLockFile,
            iType,
            LockRecord,
            UnLockRecord,
            ReadField,
            ReadFields,
            ReadNamedField,
            ReadNamedFields,
            Write,
            WriteField,
            WriteFields,
            CallSubroutine,
            HeatBeat
        }
        /// <summary>
        /// Static and shared by all sessions: each constructor refills the list, and failover in
        /// MessageController reads it.
        /// </summary>
        public static List<string> ipClusters = new List<string>();
        /// <summary>
        /// Index of the host in use for failover; the loops here and in MessageController only ever
        /// increase it.
        /// </summary>
        public static int clusterPointer = 0;
    }
}
