/*
 * Defines the exception used across the messaging code. It carries a numeric error code and an
 * optional sub-code, and its message is looked up from that code. Integer constants name the
 * codes, grouped by numeric range. Three enums alias some of these codes under other names. Codes
 * with no entry in the message table still get a generic message that includes the number, so any
 * integer can be passed.
 */
using System;

namespace MsgConnect
{
	public class MCError:Exception
	{
		/// <summary>
		/// General messaging, transport, security and transform codes.
		/// </summary>
		public const int WrongReceiverThread = 1;
		public const int WrongSenderThread = 2;
		public const int NoQueueName = 3;
		public const int BadTransport = 4;
		public const int BadDestinationName = 5;
		public const int SecurityInitFailed = 6;
		public const int GenTransportFailure = 8;
		public const int NoDecryptor = 9;
		public const int NoDecompressor = 10;
		public const int NoSignatureHandler = 11;
		public const int InvalidSignature = 12;
		public const int TransportTimeout = 13;
		public const int InvalidEncryptionKey = 14;
		public const int NotEnoughMemory = 15;
		public const int WrongCredentials = 16;
		public const int ReplyDeferred = 25;
		public const int NoTransformer = 26;
		public const int RoutingNotAllowed = 27;
		public const int TransportInactive = 28;

		/// <summary>
		/// Cancellation, shutdown and oversized packet codes.
		/// </summary>
		public const int Cancelled = 50;
		public const int Shutdown = 51;
		public const int PacketTooLarge = 52;

		/// <summary>
		/// Messenger naming and memory-mapping codes.
		/// </summary>
		public const int NoMessengerName = 101;
		public const int MMFCreationFailed = 102;
		public const int MutexCreationFailed = 103;

		/// <summary>
		/// Socket codes.
		/// </summary>
		public const int NotASocket = 201;
		public const int WrongSocketState = 202;
		public const int WinsockInitFailed = 203;
		public const int InvalidAddress = 204;
		public const int ConnectionFailed = 205;
		public const int ConnectionLost = 206;
		public const int WrongSocketResult = 207;
		public const int WrongSocketType = 208;

		public const int InvalidHTTP = 301;

		/// <summary>
		/// SOCKS codes; none of them has its own message text, so each falls through to the generic
		/// message.
		/// </summary>
		public const int SocksNoAcceptableAuthMethods = 501;
		public const int SocksAuthFailure = 502;
		public const int SocksGenFailure = 503;
		public const int SocksNotAllowed = 504;
		public const int SocksNetUnreachable = 505;
		public const int SocksHostUnreachable = 506;
		public const int SocksConnectionRefused = 507;
		public const int SocksTTLExpired = 508;
		public const int SocksCmdNotSupported = 509;
		public const int SocksAddrTypeNotSupported = 510;

		/// <summary>
		/// Stays 0 when the exception is built from a plain message.
		/// </summary>
		protected int FErrorCode = 0;
		protected int FSubCode = 0;

		#region | PUBLIC CONSTRUCTION |
		/// <summary>
		/// Uses the text as given and leaves ErrorCode and SubCode at 0.
		/// </summary>
		public MCError(string msg) : base(msg)

		{
		}
		
		/// <summary>
		/// The message comes from GetMessageFromErrorCode, and SubCode stays 0.
		/// </summary>
		public MCError(int ErrorCode) : base (GetMessageFromErrorCode(ErrorCode))
		{
			FErrorCode = ErrorCode;
		}

		
		/// <summary>
		/// SubCode is only stored; it does not change the message text.
		/// </summary>
		public MCError(int ErrorCode, int SubCode) : base (GetMessageFromErrorCode(ErrorCode))
		{
			FErrorCode = ErrorCode;
			FSubCode = SubCode;
		}
		#endregion
		/// <summary>
		/// Maps a code to fixed English text. Cancelled, Shutdown, PacketTooLarge, the socket
		/// result and socket type codes, and every SOCKS code have no case here.
		/// </summary>
		protected static string GetMessageFromErrorCode(int ErrorCode)
		{
			switch (ErrorCode)
			{
				case MCError.TransportInactive : return "Transport is inactive";
				case MCError.BadTransport : return "No suitable transport found";
				case MCError.BadDestinationName : return "Bad destination address format.";
				case MCError.WrongSenderThread : return "Use destination messenger's thread context.";
				case MCError.WrongReceiverThread : return "This method should be called within Messenger creator thread.";
				case MCError.NoQueueName : return "Messenger Queue name must be specified.";
				case MCError.SecurityInitFailed : return "Security descriptor initialization failed.";
				case MCError.InvalidEncryptionKey : return "Invalid key specified for encryption component.";
				case MCError.NotEnoughMemory : return "Not enough memory to perform operation.";
				case MCError.WrongCredentials : return "Sender presented invalid credentials.";
				case MCError.GenTransportFailure : return "Transport failure due to unexpected error.";
				case MCError.NoDecryptor : return "Decryptor is not found.";
				case MCError.NoDecompressor : return "Decompressor is not found.";
				case MCError.NoSignatureHandler : return "Handler is not found for incoming signature.";
				case MCError.InvalidSignature : return "Invalid signature in data stream.";
				case MCError.TransportTimeout : return "Timeout occured during message's transferring.";
				case MCError.ReplyDeferred : return "Reply to message is deferred. It is internal error. Please write us bug report.";
				case MCError.MMFCreationFailed : return "Creation of memory mapping failed";
				case MCError.MutexCreationFailed : return "Creation of memory mapping access mutex failed";
				case MCError.NoMessengerName : return "No messenger name specified";
				case MCError.WinsockInitFailed : return "Failed to initialize Winsock";
				case MCError.InvalidAddress : return "Invalid address specified";
				case MCError.ConnectionFailed : return "Connection failed";
				case MCError.ConnectionLost : return "Connection to remote host was lost";
				case MCError.NotASocket : return "Operation called on invalid socket";
				case MCError.WrongSocketState : return "Socket is in state that is not acceptable for current operation";
				case MCError.InvalidHTTP : return "Cannot parse HTTP header - seems it is invalid.";
			
				// For example, new MCError(MCError.Shutdown) gets "Unspecified error with code
				// 51."
				default:
					return "Unspecified error with code "+ErrorCode.ToString()+".";
			}
		}
		
		#region | PUBLIC PROPERTIES |

		public int ErrorCode
		{
			get
			{
				return FErrorCode;
			}
		}

		public int SubCode
		{
			get
			{
				return FSubCode;
			}
		}

		#endregion
	}

	// codes thrown by MCMessenger, mapped onto the MCError codes above
	public enum MCErrorCode
	{
		/// <summary>
		/// Each member takes the value of its MCError constant, so casting it to int yields a code
		/// that MCError(int) accepts.
		/// </summary>
		ERR_INVALIDTHREADSINK = MCError.WrongReceiverThread,
		ERR_UNAVAILABLEBYPROTOCOL = MCError.BadTransport,
		ERR_INVALIDMSGRECIPIENT = MCError.BadDestinationName,
		ERR_TRANSPORTDISABLED = MCError.TransportInactive
	}

	/// <summary>
	/// Gives the transport timeout code a second enum name.
	/// </summary>
	public enum MCNetErrorCode
	{
		MCC_ERR_MSGTIMEOUT = MCError.TransportTimeout
	}

	// results of MCStdSocket calls; any other non-zero result is a socket error code
	public enum MCGenErrors
	{
		/// <summary>
		/// Zero marks success; the other members share their values with MCError codes.
		/// </summary>
		MCERR_OK = 0,
		MCERR_SOCKCREATEFAILED = MCError.NotASocket,
		MCERR_WRONGSKTSTATE = MCError.WrongSocketState,
		MCERR_HOSTRESOLVFAILED = MCError.InvalidAddress
	}
}
