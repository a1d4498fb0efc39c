namespace CaldeVel{
    /// <summary>
    /// gets and sets a connTransStatus object from a connection
    /// </summary>
    public sealed class connTransStatus {
        /// <summary>
        /// Holds the state of one transaction request as parsed by connFileManager.GetStatus.
        /// </summary>
        private int _Isolation;
        private bool _Transaction_Started;
        private int _Transaction_Id;
        private int _Transaction_Level;
        /// <summary>
        /// Set only through SetCommited and SetRollBacked. GetStatus calls neither, so a status it
        /// builds reports false for both.
        /// </summary>
        private bool _CommitSuccess;
        private bool _RollBacked;

        /// <summary>
        /// Only code in this library creates these objects; callers receive them from BeginTrans.
        /// </summary>
        internal connTransStatus() { }

        /// <summary>
        /// Gets a value indicating the isolation level that the current connection is set to
        /// </summary>
        /// <value>
        /// <para>0 = No Isolation, 1 = Read Uncommited, 2 = Read Commited, 3 = Repetable Read, 4 = Serializable.</para>
        /// </value>
        public int IsolationLevel { get { return _Isolation; } }

        /// <summary>
        /// sets the isolation level
        /// </summary>
        /// <param name="value">An Int representing the Level</param>
        /// <returns>void</returns>
        internal void SetIsolationLevel(int value) { _Isolation = value; }

        /// <summary>
        /// Gets a value indicating if the transaction started successfully or not
        /// </summary>
        /// <value> A Bool value that is True if the transaction started successfully
        /// </value>
        public bool TransactionSuccess {get {return _Transaction_Started;}}

        /// <summary>
        /// sets the TransactionSucces 
        /// </summary>
        /// <param name="value">A boolean value</param>
        /// <returns>void</returns>
        internal void SetTransactionSuccess(bool value) {_Transaction_Started = value;}

        /// <summary>
        /// Gets whether a transaction was commited
        /// </summary>
        ///<value>An int that represents the number of the transaction that was commited</value>
        public int TransactionId {get {return _Transaction_Id;}}

        /// <summary>
        /// Sets the TransactionId
        /// </summary>
        /// <param name="value">An int that represents the number of the transaction</param>
        /// <returns>void</returns>
        internal void SetTransactionId(int value){ _Transaction_Id = value;}

        /// <summary>
        /// Gets a value indicating The number of transactions that are active.
        /// </summary>
        /// <value>In a value 0 no transactions are active</value>
        public int TransactionLevel {get {return _Transaction_Level;}}

        /// <summary>
        /// Sets The number of transactions that are active.
        /// </summary>
        /// <param name="value">An int representing the number</param>
        /// <returns>void</returns>
        internal void SetTransactionLevel(int value){ _Transaction_Level = value;}

        /// <summary>
        /// Gets a value indicating if the transaction was commited
        /// </summary>
        /// <value>A boolean value true/false</value>
        public bool Commited {get {return _CommitSuccess;}}

        /// <summary>
        /// Sets the commited var
        /// </summary>
        /// <param name="value">A boolean value</param>
        /// <returns>void</returns>
        internal void SetCommited(bool value){ _CommitSuccess = value;}

        /// <summary>
        /// Gets a value indicating if the transaction has rolled back
        /// </summary>
        /// <value>A Boolean true/false</value>
        public bool RollBacked {get {return _RollBacked;}}

        /// <summary>
        /// Sets the rolledback var
        /// </summary>
        /// <param name="value">A Boolean True/False</param>
        /// <returns>void</returns>
        internal void SetRollBacked(bool value){ _RollBacked = value;}
    }
}
