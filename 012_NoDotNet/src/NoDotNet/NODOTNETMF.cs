using System;
namespace NoDotNet
{
	/// <summary>
	/// Each of these four types derives straight from Exception with no shared base, so code that
	/// handles all of them must catch each type or catch Exception itself.
	/// </summary>
	public class NetFileException : Exception
	{
		/// <summary>
		/// With no message given, Message falls back to the default text Exception supplies.
		/// </summary>
		public NetFileException()
		{}

		/// <summary>
		/// The lazy message constructor.
		/// </summary>
		public NetFileException(string message) : base(message)
		{}

		/// <summary>
		/// The you really got to do it constructor.
		/// </summary>
		public NetFileException(string message, Exception inner) : base(message, inner)
		{}
	}
	public class NetSubroutinException : Exception
	{
		public NetSubroutinException()
		{}

		/// <summary>
		/// The lazy message constructor.
		/// </summary>
		public NetSubroutinException(string message) : base(message)
		{}

		/// <summary>
		/// The you really got to do it constructor.
		/// </summary>
		public NetSubroutinException(string message, Exception inner) : base(message, inner)
		{}
	}
	public class NetDataSetException : Exception
	{
		public NetDataSetException()
		{}

		/// <summary>
		/// The lazy message constructor.
		/// </summary>
		public NetDataSetException(string message) : base(message)
		{}

		/// <summary>
		/// The you really got to do it constructor.
		/// </summary>
		public NetDataSetException(string message, Exception inner) : base(message, inner)
		{}
	}
	public class NetSessionException : Exception
	{
		public NetSessionException()
		{}

		/// <summary>
		/// The lazy message constructor.
		/// </summary>
		public NetSessionException(string message) : base(message)
		{}

		/// <summary>
		/// The you really got to do it constructor.
		/// </summary>
		public NetSessionException(string message, Exception inner) : base(message, inner)
		{}
	}
}
