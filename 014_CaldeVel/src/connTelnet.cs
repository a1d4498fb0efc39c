/*
 * Logs into a remote host over telnet on an existing TcpClient, answering option negotiation along
 * the way. connect sets the receive timeout and runs open, which waits for a login prompt and
 * notes a host type from the banner; Login then sends the user and password. Each Receive does one
 * socket read into buffin. ProcessOptions splits that chunk into plain text and command bytes
 * collected in m_options, and Responder turns those into replies through GenerarRespuesta and
 * writes them at once. buffin, m_received, m_options and m_position are shared state rebuilt on
 * every Receive, so these steps must run in that order.
 */
using System;
using System.Diagnostics;
using System.Timers;
using System.Net.Sockets;
using System.Text;
using System.Runtime.CompilerServices;

namespace CaldeVel
{
    /// <summary>
    /// Summary description for connTelnet.
    /// </summary>
    public sealed class connTelnet{
        /// <summary>
        /// Line terminator appended to the user, password and terminal type.
        /// </summary>
        string CRLF= "\n";
        private Socket s ;
        /// <summary>
        /// Receive buffer; each Receive reads up to its full length.
        /// </summary>
        byte[] buffin=new byte[65554];
        private NetworkStream  _in;
        private System.Windows.Forms.Button button1;

        private NetworkStream _out;

        // Los Estados 
        byte IAC = (byte) 255;
        byte DO  = (byte) 253;
        byte DONT = (byte) 254;
        byte WILL = (byte) 251;
        byte WONT = (byte) 252;
        byte SB =   (byte) 250;
        byte SE =   (byte) 240;
        // Algunas constantes
        byte TTY =  (byte) 24;
        byte SEND = (byte)  1;
        byte INFO = (byte)  2;
        byte VALUE= (byte)  1;
        byte ESC  = (byte)  2;
        byte USERVAR = (byte)3;
        byte IS = (byte) 0;
        byte VAR =(byte) 0;
        // Donde guardar las opciones negociazadas
        int c_options;
        byte[] m_options=new byte[32000];
        // Donde guadar las respuestas 
        byte[] m_answer= new byte[32000];
        private string m_User;
        private string m_Password;
        private string m_Host;
        private TcpClient m_S;
        private int m_Port;
        private int m_received;
        private int m_position;
        /// <summary>
        /// Set from the login banner to 1, 2 or 3 by matched text, or left at 0; only type 1
        /// changes what Login does.
        /// </summary>
        private int m_unixType;
        private bool m_debug;
        private Timer m_timer;
        /// <summary>
        /// Makes Responder append IAC WILL TTY to the first non-empty reply only.
        /// </summary>
        private bool firstime=true;

        private string[] TestResp= new String[]{"Password;","type","Login:"};

        

        
        internal connTelnet() {
        }

        /// <summary>
        /// Input and output share one stream. If getting it fails, both stay null and later reads
        /// or writes fail.
        /// </summary>
        internal connTelnet(string User, string Password,TcpClient Sock ){
            m_User=User;
            m_Password=Password;
            m_S=Sock;
            try{
                _in= m_S.GetStream();
                _out= m_S.GetStream();
            }catch(Exception){}
        }


        /// <summary>
        /// TimeOut becomes the socket's ReceiveTimeout in milliseconds, so a silent server makes
        /// Receive return null and ends the wait loops instead of blocking. Returns false if the
        /// timeout cannot be set.
        /// </summary>
        internal bool connect(int TimeOut,bool Debug ){
            m_debug=Debug;
            try {
                m_S.ReceiveTimeout=TimeOut;
            }catch (Exception e){
                if (m_debug) Trace.WriteLine (e.Message);
                return false;
            }
            return open(Debug);
        }
        
        private bool open(bool Debug) {
            bool lResult=true;
            string Buffer;
            Buffer=waitForLogin();
            if (Buffer==null) return false;
            Buffer=Buffer.ToUpper();
            // The checks run in order, so a later match overwrites an earlier type.
            if (Buffer.ToUpper().IndexOf("SUSE")>=0) m_unixType=1;
            if (Buffer.ToUpper().IndexOf("AIX")>=0) m_unixType=2;
            if (Buffer.ToUpper().IndexOf("RED HAT")>=0) m_unixType=3;
            lResult=Login();
            return lResult;
        }

        /// <summary>
        /// Sends the user, waits for "Password:" and sends the password; for type 1 it also waits
        /// for "type" and answers "dumb". Returns true once these steps finish, without waiting for
        /// any reply after the password. A missing prompt or any exception returns false.
        /// </summary>
        private bool Login() {
            bool lResult=false;
            try {
                Send (m_User+CRLF);
                if (!waitForText("Password:")) return false ;
                Send (m_Password+CRLF);
                if (m_unixType==1){
                if (waitForText("type")) Send ("dumb"+CRLF);
                else return false;
                }                
                lResult=true;
            }catch(Exception){
                return false;}
            return lResult;

        }

        private void Send(string Text) {
            // Encoding.Default turns the text into bytes. Errors are traced when debugging and
            // rethrown to the caller.
            byte[] outB=Encoding.Default.GetBytes(Text);
            try {       
                _out.Write(outB,0,outB.Length);
                _out.Flush();
            }catch(Exception e){
                if (m_debug) Trace.WriteLine (e.Message);
                throw;
            }
        }
        
        /// <summary>
        /// Does one Read per call and returns only that chunk's text, with telnet commands removed.
        /// Any exception, including a receive timeout, returns null, and so does a closed connection. Pending negotiation is
        /// answered before returning.
        /// </summary>
        private string Receive() {
            string x="";
            try {
                m_received = _in.Read(buffin, 0, 65554);
                if (m_received == 0) return null; // the server closed the connection
                x = ProcessLine();
                Responder();    
            }
            catch (Exception )
            {
                return null;
            }
            return x;
        } 

        private string ProcessLine() {
            string x=ProcessOptions();
            return x;

        }

        private string ProcessOptions()
        {
            // Negotiation state restarts with each chunk.
            m_position=0;
            c_options=0;
            int i=0;
            System.IO.StringWriter wt=new System.IO.StringWriter();
            while (i<m_received)
            {
                if (buffin[i]==IAC)
                {
                    // A command cut off at the end of the chunk stops the scan, and its bytes are
                    // dropped.
                    if (i+1>=m_received) break;
                    byte opt=buffin[i+1];
                    byte info=(i+2<m_received) ? buffin[i+2] : (byte)0;
                    // Three-byte records of IAC, verb and option are copied whole into m_options.
                    // Example: IAC DO TTY 'o' 'k' stores three bytes, sets m_position to 3 and
                    // returns "ok".
                    if (opt==DO||opt==WILL||opt==WONT||opt==DONT){
                        if (i+2>=m_received || m_position+3>m_options.Length) break;
                        c_options++;
                        m_options[m_position]=IAC;m_position++;
                        m_options[m_position]=opt;m_position++;
                        m_options[m_position]=info;m_position++;
                        i=i+3;
                        continue;
                    }
                    else if (opt==IAC) 
                    {
                        wt.Write((char)IAC);
                        i=i+3;
                        continue;
                    }
                    else if (opt==SB) 
                    {
                        // Subnegotiation bytes from IAC up to SE go into m_options, bounded by
                        // both the chunk and the array.
                        while (i<m_received && buffin[i]!=SE && m_position<m_options.Length) {
                             m_options[m_position]=buffin[i];
                             m_position++;
                             i++;
                        }
                        i++;
                        if (i>=m_received || m_position>=m_options.Length) break;
                        m_options[m_position]=buffin[i];m_position++;
                        continue;
                    }
                }
                // Each non-zero byte becomes one char; zero bytes are dropped.
                if (buffin[i]!=0) wt.Write((char)buffin[i]);
                i++;
            }
            wt.Close();
            return wt.ToString();
        }


        /// <summary>
        /// Writes nothing when the chunk held no commands. A write failure is rethrown as a new
        /// Exception, which Receive catches and turns into null.
        /// </summary>
        private void Responder() {
            if (m_position==0) return;
            int max =GenerarRespuesta();
            if (max>0) {
                if (firstime) {
                    firstime=false;
                    m_answer[max]=IAC;max++;
                    m_answer[max]=WILL; max++;m_answer[max]=TTY; max++;
                }
                try {   
                    _out.Write(m_answer,0,max);
                    _out.Flush();
                } catch(Exception e) {
                    throw(new Exception("PickDPConnectivity Telnet Protocol Failed: "+e.Message));
                }
            }
        }

        /// <summary>
        /// Walks m_options three bytes at a time as IAC, verb, option and returns the reply length
        /// in m_answer. Options 1 and 3 are accepted: DO gets WILL, WILL gets DO, DONT gets WONT
        /// and WONT gets DONT. Other options are refused: DO or DONT gets WONT, and WILL or WONT
        /// gets DONT. Example: IAC DO TTY gives IAC WONT TTY.
        /// </summary>
        private int GenerarRespuesta()
        {
            if (m_position==0) return 0;
            byte accion,opcion;
            int i=0;
            int byes=0;
            for (i=0;i+2<m_position;i=i+3){
                // Stops when fewer than 12 bytes remain, which is enough room for the longest
                // reply.
                if (byes+12>m_answer.Length) break;
                bool Si=false;
                 accion =m_options[i+1]; opcion=m_options[i+2];
                if (opcion==1 || opcion == 3) Si=true;
                // Los tres posibles 
                m_answer[byes]=IAC;byes++;
                if (Si) {
                    if (accion==DO) {m_answer[byes]=WILL;byes++;m_answer[byes]=opcion;byes++;}
                    if (accion==DONT) {m_answer[byes]=WONT;byes++;m_answer[byes]=opcion;byes++;}
                    if (accion==WILL) {m_answer[byes]=DO; byes++;m_answer[byes]=opcion;byes++;}
                    if (accion==WONT) {m_answer[byes]=DONT;byes++;m_answer[byes]=opcion;byes++;}
                    // A terminal-type request (SB, TTY, SEND) is answered with SB TTY IS "dumb"
                    // IAC SE.
                    if (accion==SB && i+3<m_position && m_options[i+3]==SEND && opcion==TTY) {
                        m_answer[byes]=SB;byes++;m_answer[byes]=TTY;byes++;
                        m_answer[byes]=IS;byes++;m_answer[byes]=(byte)'d';byes++;m_answer[byes]=(byte)'u';byes++;m_answer[byes]=(byte)'m';byes++;m_answer[byes]=(byte)'b';byes++;
                        m_answer[byes]=IAC;byes++;m_answer[byes]=SE;byes++;
                    }
                }else {
                    if (accion==DO) {m_answer[byes]=WONT;byes++;m_answer[byes]=opcion;byes++;}
                    if (accion==DONT) {m_answer[byes]=WONT;byes++;m_answer[byes]=opcion;byes++;}
                    if (accion==WILL) {m_answer[byes]=DONT;byes++;m_answer[byes]=opcion;byes++;}
                    if (accion==WONT) {m_answer[byes]=DONT;byes++;m_answer[byes]=opcion;byes++;}
                    if (accion==SB && i+3<m_position && m_options[i+3]==SEND && opcion==TTY) {
                        m_answer[byes]=SB;byes++;m_answer[byes]=TTY;byes++;
                        m_answer[byes]=IS;byes++;m_answer[byes]=(byte)'d';byes++;m_answer[byes]=(byte)'u';byes++;m_answer[byes]=(byte)'m';byes++;m_answer[byes]=(byte)'b';byes++;
                        m_answer[byes]=IAC;byes++;m_answer[byes]=SE;byes++;
                        i=i+3;
                    }
                }
                
            }
            return byes;

        }


        /// <summary>
        /// Keeps reading until a chunk contains lowercase "login:", then returns all text read so
        /// far; returns null if any read fails or times out.
        /// </summary>
        private string waitForLogin() {
            string Buffer="";
            string BufferTmp="";
            while (Buffer.IndexOf("login:") <0){
                Buffer=Receive();
                if (Buffer==null) return null;
                BufferTmp=BufferTmp+Buffer;
            }
            if (m_debug)Trace.WriteLine ("WaitForLogin: "+BufferTmp);
            return BufferTmp;

        }

        /// <summary>
        /// Same loop as waitForLogin, but returns only whether Text arrived before a read failed.
        /// </summary>
        private bool waitForText(string Text) {
            string Buffer="";
            string BufferTmp="";
            while (Buffer.IndexOf(Text) <0){
                Buffer=Receive();
                if (Buffer==null) return false;
                BufferTmp=BufferTmp+Buffer;
            }
            return true;
        }



        /// <summary>
        /// Sends IAC WILL TTY as characters, then reads and discards three chunks.
        /// </summary>
        private void TerminalNegotiation() {
            string opt="";
            opt=opt+Convert.ToChar(255);
            opt=opt+Convert.ToChar(251);
            opt=opt+Convert.ToChar(24);
            Send(opt);
            opt=Receive();
            opt=Receive();
            opt=Receive();
            
    }


    
}


}
