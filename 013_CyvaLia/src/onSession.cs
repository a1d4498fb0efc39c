/*
 * Wraps a NoDotNet NetSession so callers can open a host account, create subroutines on it and run
 * them. Every OpenSession overload routes to OpenMvonSharpSession, which builds the NetSession
 * from the host, the account and the current username and password fields. InitSubroutine hands
 * out Subroutine objects that keep a reference to this session. Opening and Call both return 0 on
 * every path and report their outcome by setting the session's return code and error message,
 * which are read back with getReturnCode and getReturnErrmsg.
 */
using System;
using CyvaLia;
using NoDotNet;
using System.Net.Sockets;
using System.Diagnostics;
using System.Net.NetworkInformation;
using Microsoft.Win32;


namespace CyvaLia
{
    public class onSession
    {

        /// <summary>
        /// Holds one NetSubroutine made on the parent's NetSession, so the parent must be opened
        /// before a Subroutine is created.
        /// </summary>
        public class Subroutine
        {

            string m_SubrName;
            onSession m_sess;
            string m_callHeader;
            private NetSubroutine noSub = null;

            public Subroutine(string Name, int ArgCount, onSession sess)
            {
                m_sess = sess;
                noSub = m_sess.noSession.CreateNetSubroutine(Name, ArgCount);
            }

            public int SetArg(int idx, object Value)
            {
                // Each value is passed in its string form, so a null Value throws here.
                this.noSub.SetArg(idx, Value.ToString());
                return (0);
            }

            public string GetArg(int idx)
            {
                return (this.noSub.GetArg(idx));
            }

            /// <summary>
            /// Resets the parent's status first, so an error left by an earlier call is not
            /// reported again.
            /// </summary>
            public int Call()
            {
                this.m_sess.m_returncode = "00000";
                this.m_sess.m_returnerrmsg = "";

                try
                {
                    this.noSub.Call();

                }
                catch (Exception e)
                {
                    // An exception whose message is exactly 99999 closes the parent session and
                    // leaves the status at 00000. Any other exception sets 00001 and keeps its
                    // message.
                    if (e.Message == "99999")
                    {
                        this.m_sess.m_returncode = "00000";
                        this.m_sess.m_returnerrmsg = ""; ;
                        this.m_sess.CloseSession();
                        return 0;
                    }
                    this.m_sess.m_returnerrmsg = e.Message;
                    this.m_sess.m_returncode = "00001";

                }

                return (0);
            }

        }

        private int HostPort;
        private string HostName;
        private string Account;
        private int Pid;
        private string m_returndata;
        /// <summary>
        /// Five-digit status: 00000 for success, 00001 for a general error whose text is in
        /// m_returnerrmsg, and 99995 for a rejected account.
        /// </summary>
        private string m_returncode;
        private string m_returnerrmsg;

        private NetSession noSession = null;

        public string userno;
        public string username = "";
        public string password = "";
        private int m_timeout;

        public int Timeout
        {

            get
            {
                return (this.m_timeout);
            }
            set
            {
                if (m_timeout != value)
                {
                    m_timeout = value;
                }
            }
        }

        /// <summary>
        /// Stores the timeout only while a session exists and is active, and then returns the
        /// stored value. Otherwise it returns 0 and leaves m_timeout unchanged. The Timeout
        /// property sets the same field without these checks.
        /// </summary>
        public int SetTimeout(int timeout_in)
        {

            if (this.noSession == null)
            {
                return (0);
            }

            if (this.noSession.IsActive == false)
            {
                return (0);
            }

            try
            {
                this.m_timeout = timeout_in;
                return (timeout_in);
            }
            catch (Exception)
            {
                return (-1);
            }

        }

        public onSession()
        {
            this.HostPort = 0;

            Process p = Process.GetCurrentProcess();
            this.Pid = p.Id;
        }

        public int OpenSession(String HostNameIN, String accountIN)
        {
            return OpenMvonSharpSession(HostNameIN, accountIN);
        }
        /// <summary>
        /// Only the host and the account are forwarded to OpenMvonSharpSession.
        /// </summary>
        public int OpenSession(String HostNameIN, String accountIN, int port)
        {
            return OpenMvonSharpSession(HostNameIN, accountIN);
        }
        public int OpenSession(String HostNameIN, String accountIN, int port, bool bCreateFlag)
        {
            return OpenMvonSharpSession(HostNameIN, accountIN);
        }

        public int OpenMvonSharpSession(String HostNameIN, String accountIN)
        {
            m_returncode = "00000";
            m_returnerrmsg = "";

            try
            {
                // username and password are read here, so set them before opening. If this
                // constructor throws, noSession keeps its previous value.
                this.noSession = new NetSession(HostNameIN, accountIN, this.username, this.password, "netbasic");
            }
            catch (NetSessionException err)
            {
                // For example, a failed setup for account ACC gives 99995 with the message Invalid
                // account:ACC.
                if (err.Message.StartsWith("Invalid Account Setup"))
                {
                    this.m_returncode = "99995";
                    this.m_returnerrmsg = "Invalid account:" + accountIN;

                }
                else
                {
                    this.m_returncode = "00001";
                    this.m_returnerrmsg = err.Message;
                }

                return (0);
                

            }
            catch (Exception err)
            {
                this.m_returncode = "00001";
                this.m_returnerrmsg = err.Message;
            }

            return (0);
        }


        public Subroutine InitSubroutine(String Name, int ArgCount)
        {
            Subroutine newroutine = new Subroutine(Name, ArgCount, this);
            return (newroutine);
        }
        public bool isActive()
        {
            if (this.noSession == null)
            {

                return (false);
            }
            else
            {
                return this.noSession.IsActive;
            }
        }

        /// <summary>
        /// Needs a successful open first, because noSession is used without a null check. IsActive
        /// is also set to false here.
        /// </summary>
        public int CloseSession()
        {
            this.noSession.Close();
            this.noSession.IsActive = false;
            return (0);
        }

        public string getUsername()
        {
            return this.username;
        }

        public void setUsername(string usernameIn)
        {
            this.username = usernameIn;
        }

        public void setPassword(string passwordIn)
        {
            this.password = passwordIn;
        }

        public string getReturnCode()
        {
            return (this.m_returncode);
        }

        public string getReturnErrmsg()
        {
            return (this.m_returnerrmsg);
        }
    }
}
