using System;


namespace MsgConnect
{
	using MCDataTree;
	public class MCThreadJob
	{
		public MCThreadJob()
		{

		}
		protected IMCThreadRef FThread = null;

		public void setThread(IMCThreadRef Thread) 
		{
			FThread = Thread;
		}

		public bool getTerminated() 
		{
			return FThread == null ? true:FThread.getTerminated();
		}

		public virtual void Run()
		{

		}
	}

	public class MCSocketJob: MCThreadJob
	{
		protected MCStdSocket FKickSocket;
		protected MCSocket FSocket;
		protected Type FTransportSocketClass;

		public MCSocketJob()
		{
		}

		public void KickSocket()
		{
			byte[] pBuf = new byte[1];
			int Sent;
			FSocket.SendTo(pBuf, 1, out Sent, "127.0.0.1", FSocket.LocalPort);
		}

		~MCSocketJob()
		{
			FSocket = null;
			FKickSocket = null;
		}

		public virtual void Initialize(Type SocketClass)
		{
			FSocket = (MCSocket)Activator.CreateInstance(SocketClass);
			FSocket.LocalPort = 0;
			FSocket.LocalAddress = "0.0.0.0";
			MCSockConst.WinsockErrorCheck(((MCStdSocket)FSocket).Init(MCSocketType.istDatagram));
			MCSockConst.WinsockErrorCheck(((MCStdSocket)FSocket).Bind());
			FKickSocket = new MCStdSocket();
			MCSockConst.WinsockErrorCheck(FKickSocket.Init(MCSocketType.istDatagram));
		}

		protected internal MCSocket Socket 
		{
			get 
			{
				return FSocket;
			}
		}

		protected internal Type TransportSocketClass 
		{
			get 
			{
				return FTransportSocketClass;
			}
			set 
			{
				FTransportSocketClass = value;
			}
		}
	}
}
