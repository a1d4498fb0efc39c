/*
 * Carries request and reply messages between the client objects and the server. Each request is
 * the message-type number and its fields, joined by the char 1 separator. For Netbasic and
 * MvonSharp it goes over a TCP socket behind a 10-digit zero-padded length; for OpenQm it is
 * passed through QmCliLib.Callx instead. Replies are collected into a growing string until the
 * announced length has arrived, then split on the same separator. When sending or receiving
 * breaks, SendMessage fails over to the next host in NetSession's static ipClusters list and moves
 * the shared clusterPointer forward.
 */
using System;
using System.Net.Sockets;
using System.Text;

namespace NoDotNet
{
    public class MessageController
    {
        /// <summary>
        /// Selects the transport branch in SendMessage and ContinueMessage; only the two
        /// constructors set it here.
        /// </summary>
        public NetSession.ServerTypes serverType;
        /// <summary>
        /// Replaced by the connecting constructor and again on each failover in SendMessage, so a
        /// TcpClient reference taken earlier may point at a client no longer in use.
        /// </summary>
        public TcpClient session = new TcpClient();

        /// <summary>
        /// True only after the constructor's Connect succeeded; failover in SendMessage does not
        /// change it.
        /// </summary>
        public bool Connected = false;
        /// <summary>
        /// Used for QmCliLib sessions: no socket is connected and every request goes through Callx.
        /// </summary>
        public MessageController()
        {
            serverType = NetSession.ServerTypes.OpenQm;
        }
        /// <summary>
        /// On any connection error the exception is swallowed and Connected stays false. serverType
        /// is still Netbasic in that case, because Netbasic is the enum's first member and so the
        /// field's default.
        /// </summary>
        public MessageController(string hostName, int port)
        {

            try
            {


                session = new TcpClient();
                session.Connect(hostName, port);
                this.Connected = true;
                this.serverType = NetSession.ServerTypes.Netbasic;
            }
            catch(Exception ex)
            {
            }
            
        }

        /// <summary>
        /// Reads one more framed reply without sending anything, for a reply the server sends after
        /// earlier input; NetSubroutine.WaitReply uses it. For server types other than Netbasic and
        /// MvonSharp nothing is read, and a one-element array holding null comes back.
        /// </summary>
        public string[] ContinueMessage()
        {
            
            string retVal = "";
            bool checkLength = false;
            int messageLength = 0;
            byte[] data;
            
            switch (this.serverType)
            {

         

             case NetSession.ServerTypes.Netbasic:
                case NetSession.ServerTypes.MvonSharp:
                    checkLength = false; messageLength = 0;
                    // Each Receive call fills at most 100 KB, so longer replies are assembled
                    // across loop passes in retVal.
                    data = new byte[102400];
                    int len;
                    while (true)
                    {
                        // Receive blocks until data arrives; a result of zero bytes means the peer
                        // closed the socket.
                        len = session.Client.Receive(data);
                        if (len < 1)
                        {
                            // The server closed the connection before the whole reply came.
                            throw new SocketException((int)SocketError.ConnectionReset);
                        }
                        // ISO-8859-1 maps each byte to one char, so retVal.Length counts bytes and
                        // can be compared directly with the length prefix.
                        retVal += Encoding.GetEncoding("iso-8859-1").GetString(data, 0, len);
                        // The first 10 chars give the decimal length of the rest. For example,
                        // "0000000011" gives messageLength 11, and the loop keeps reading until 11
                        // chars follow the prefix.
                        if ((retVal.Length >= 10) && !checkLength)
                        {
                            try
                            {
                                messageLength = Convert.ToInt32(retVal.Substring(0, 10));
                                retVal = retVal.Substring(10);
                                checkLength = true;
                            }
                            catch (Exception e)
                            {
                                // A prefix that is not a number ends the read with an empty array
                                // rather than an exception.
                                return new string[0];
                            }

                        }
                        if ((retVal.Length >= messageLength) && checkLength)
                        {
                            checkLength = false;
                            // Chars past the announced length, such as the start of a following
                            // message in the same packet, are dropped.
                            retVal = retVal.Substring(0, messageLength);
                            messageLength = 0;
                            // An empty body still yields one element, an empty string, because
                            // Split always returns at least one entry.
                            return retVal.Split(Convert.ToChar(sep));
                        }
                    }
            }
            return new string[1];
        }
        /// <summary>
        /// Same framed read as ContinueMessage, but with no server-type check and no failover: a
        /// closed socket throws.
        /// </summary>
        public string[] GetResponse()
        {
            string retVal = "";
            bool checkLength = false;
            int messageLength = 0;
            byte[] data = new byte[102400];
            int len;
            while (true)
            {
                len = session.Client.Receive(data);
                if (len < 1)
                {
                    // The server closed the connection before the whole reply came.
                    throw new SocketException((int)SocketError.ConnectionReset);
                }
                retVal += Encoding.GetEncoding("iso-8859-1").GetString(data, 0, len);
                if ((retVal.Length >= 10) && !checkLength)
                {
                    try
                    {
                        messageLength = Convert.ToInt32(retVal.Substring(0, 10));
                        retVal = retVal.Substring(10);
                        checkLength = true;
                    }
                    catch (Exception e)
                    {
                        return new string[0];
                    }

                }
                if ((retVal.Length >= messageLength) && checkLength)
                {
                    checkLength = false;
                    retVal = retVal.Substring(0, messageLength);
                    messageLength = 0;
                    return retVal.Split(Convert.ToChar(sep));
                }
            }
        }
        /// <summary>
        /// Builds and sends one request, then blocks until its full reply has arrived and returns
        /// the reply fields. Index 0 is the status code that callers test.
        /// </summary>
        public string[] SendMessage(NetSession.MessageType messageType, string[] message)
        {
            
            switch(messageType)
            {
                case NetSession.MessageType.WriteField:
                case NetSession.MessageType.WriteFields:
                case NetSession.MessageType.Write:
                    // For the three write types, message must hold at least three entries and
                    // message[2], the record text, must not be null; its char 255s are sent as
                    // char 254.
                    message[2] = message[2].Replace((char)255, (char)254);
                    break;
            }
            // Example: OpenFile (value 12) with fields CUST, 0 and 0 gives "12" sep "CUST" sep "0"
            // sep "0", which is 11 chars. A null entry is joined as an empty field.
            string sendMessage = Convert.ToInt32(messageType).ToString() + sep + String.Join(sep, message);
            string retVal = "";
            switch (serverType)
            {
                case NetSession.ServerTypes.Netbasic:
                case NetSession.ServerTypes.MvonSharp:
                    // The length is counted in chars, which equals bytes under ISO-8859-1; 11
                    // becomes "0000000011".
                    string sendMessageLength = sendMessage.Length.ToString().PadLeft(10, '0');
                    byte[] data = Encoding.GetEncoding("iso-8859-1").GetBytes(sendMessageLength + sendMessage);
                    try { session.Client.Send(data); } catch(Exception ex)
                    {
                        // Tries each later host on port 9003 once and stops at the first that
                        // connects and accepts the whole framed request. If none does, the loop
                        // below reads from the current session.
                        while (NetSession.clusterPointer < NetSession.ipClusters.Count - 1)
                        {
                            NetSession.clusterPointer++;
                            string ipCluster = NetSession.ipClusters[NetSession.clusterPointer];
                            try
                            {
                                session = new TcpClient();
                                session.Connect(ipCluster, 9003);
                                session.Client.Send(data);
                                break;
                            }
                            catch (Exception ex1)
                            {
                            }

                        }
                    }
                    bool checkLength = false;
                    int messageLength = 0;
                    byte[] recvdata = new byte[102400];
                    while (true)
                    {
                        int len = session.Client.Receive(recvdata);
                        if (len < 1)
                        {
                                // If the socket closes mid-reply, the same request is sent again
                                // to the next host; the partial reply is dropped and framing
                                // starts over.
                                bool reconnected = false;
                                while (NetSession.clusterPointer < NetSession.ipClusters.Count - 1)
                                {
                                    NetSession.clusterPointer++;
                                        string ipCluster = NetSession.ipClusters[NetSession.clusterPointer];
                                        try
                                        {
                                            session = new TcpClient();
                                            session.Connect(ipCluster, 9003);
                                        session.Client.Send(data);
                                        reconnected = true;
                                        break;
                                        }
                                        catch (Exception ex1)
                                        {
                                        }

                                    
                                    
                                }
                            if (reconnected)
                            {
                                // messageLength need not be reset: with checkLength false, it is
                                // read again from the new reply's prefix.
                                retVal = "";
                                checkLength = false;
                                continue;
                            }
                            // No node is left to fail over to.
                            throw new SocketException((int)SocketError.ConnectionReset);
                        }
                        retVal += Encoding.GetEncoding("iso-8859-1").GetString(recvdata, 0, len);
                        if ((retVal.Length >= 10) && !checkLength)
                        {
                            try
                            {
                                messageLength = Convert.ToInt32(retVal.Substring(0, 10));
                                retVal = retVal.Substring(10);
                                checkLength = true;
                            }
                            catch (Exception e)
                            {
                                return new string[0];
                            }

                        }
                        if ((retVal.Length >= messageLength) && checkLength)
                        {
                            checkLength = false;
                            retVal = retVal.Substring(0, messageLength);
                            messageLength = 0;
                            return retVal.Split(Convert.ToChar(sep));
                        }
                    }
                // QmCliLib path: the request text goes in as the first argument and the reply is
                // read back from the second, with no length framing.
                case NetSession.ServerTypes.OpenQm:
                    string[] args = new string[2];
                    args[0] = sendMessage;
                    args[1] = "";
                    QmCliLib.QmCliLib.Callx("NetObjects", args);
                    retVal = QmCliLib.QmCliLib.GetArg(2);
                    return retVal.Split(Convert.ToChar(sep));
            }
            return new string[1];
          }
        /// <summary>
        /// Char 1 separates message fields in both directions. It is static, so one value serves
        /// all instances.
        /// </summary>
        private static string sep = ((char)1).ToString();
    }
}
