/*
 * Provides base classes for background jobs. MCThreadJob links a job to its thread reference and
 * reports the job as terminated until one is set. MCSocketJob adds two datagram sockets:
 * Initialize binds Socket to the loopback address on a system-chosen port and prepares KickSocket,
 * and the finalizer closes both.
 */
using System.Threading;


namespace MsgConnect
{
	public class MCThreadJob
	{
		protected IMCThreadRef FThread = null;
		public MCThreadJob()
		{
		}

		public void setThread(IMCThreadRef Thread){
			FThread = Thread;
		}

        public bool getTerminated(){
            // With no thread set, the job counts as terminated, so a loop that polls this exits at
            // once.
            return FThread == null || FThread.getTerminated();
        }
        /**
		This method is called right before the thread is launched. This is
		the only time that the class is allowed to reference thread related
		objects or methods.
		*/
		public virtual void Run() {}
	}
	
	public class MCSocketJob : MCThreadJob
	{
		internal bool FNotifyStop = false;
		internal bool FNotifyMsg = false;
		protected MCStdSocket FKickSocket;
		protected MCSocket FSocket;
		protected bool FNoUDPNotify = false;

		public MCSocketJob()
		{
		}
		~MCSocketJob()
		{
			if(FSocket != null)
				FSocket.Close(false);
			FSocket = null;

			if(FKickSocket != null)
				FKickSocket.Close(false);
			FKickSocket = null;
		}
        /**
		The default Initialize creates a random port UDP kick socket, and
		assigns it to 'Socket'.
		*/
		public virtual void Initialize(MCSocket ASocket)
		{
			FSocket = new MCStdSocket();
			FSocket.LocalPort = 0;
			FSocket.LocalAddress = "127.0.0.1";
			MCSockConst.WinsockErrorCheck(FSocket.Init(MCSocketType.istDatagram));
			MCSockConst.WinsockErrorCheck(FSocket.Bind());

			FKickSocket = new MCStdSocket();
			// KickSocket is initialized but not bound, so it gets no fixed local address here.
			MCSockConst.WinsockErrorCheck(FKickSocket.Init(MCSocketType.istDatagram));
		}

		protected internal MCSocket Socket
		{
			get{ return FSocket;}
		}
		protected internal MCSocket KickSocket
		{
			get{return FKickSocket;}
		}
		protected internal bool NoUDPNotify
		{
			get{ return FNoUDPNotify; }
			set{ FNoUDPNotify = value; }
		}
	}
}
