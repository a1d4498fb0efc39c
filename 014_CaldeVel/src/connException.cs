using System;

namespace CaldeVel
{
    /// <summary>
    /// Represents any error that occurs during Connectivity operations. Provides information specific to Connectivity and VME users.
    /// </summary>
    /// <threadsafety static="false" instance="true" />
    public sealed class connException : Exception
    {
        private int m_StatusCode;
        private string m_Message;

        /// <summary>
        /// Constructor for connException
        /// </summary>
        /// <param name="StatusCode">Status code of the exception</param>
        /// <param name="Message">Exception message</param>
        public connException(int StatusCode, string Message) : base(Message) 
        {
            m_StatusCode = StatusCode;
            m_Message = Message;

        }

        /// <summary>
        /// Status code of the exception
        /// </summary>
        public int StatusCode { get { return this.m_StatusCode; } }
        /// <summary>
        /// Status protocol of the exception
        /// </summary>
        public ProtocolStatus Status { get { return (ProtocolStatus)this.m_StatusCode; } }
        
        /// <summary>
        /// Exception internal codes
        /// </summary>
        public enum ProtocolStatus
        {
            /// <summary>
            /// VME BASIC has found an error and is in DEBUG mode waiting for user command
            /// </summary>
            InDebug					= 8001,
            /// <summary>
            /// An exception at socket level has been catched
            /// </summary>
            SocketException			= 8002,
            /// <summary>
            /// The connection has been aborted by VME BASIC server
            /// </summary>
            SocketClosedByServer	= 8003,
            /// <summary>
            /// Proccess to retreive the status from VME BASIC server has failed
            /// </summary>
            WrongMessageFromServer	= 8804
        }
    }
}
