using System;
using System.Threading;

namespace MsgConnect
{
	/// <summary>
	/// Base class for sender/receiver threads
	/// </summary>
	public class MCUDPThread
	{
		//class variables

		protected internal Thread ThreadObj=null;
		protected internal bool Terminated=false;

		protected MCUDPTransport Owner=null;

		/// <summary>
		/// Socket that thread uses to send/receive data
		/// </summary>
		protected internal MCSocket FSocket=null;

		/// <summary>
		/// Socket used to awake inactive thread
		/// </summary>
		protected internal MCSocket FKickSocket=null;



		/// <summary>
		/// Creates a constructor, all derived classes must call MCUDPThread(true)
		/// </summary>
		/// <param name="suspended">Start suspended if true</param>
		public MCUDPThread(bool suspended)
		{
			ThreadStart P=new ThreadStart(Execute);
		
			this.ThreadObj=new Thread(P);
			this.Terminated=false;

			if(!suspended)
			{
				this.ThreadObj.Start();
			}
		}

		/// <summary>
		/// For initializatio of this thread object -- e.g. stuff that needs to execute before the actual
		/// .Start() function call, no need to call the base class. 
		/// </summary>
		/// <param name="Owner"></param>
		public virtual void Initialize(MCUDPTransport Owner)
		{
			this.Owner=Owner;
			
			#region "Receive Socket"
			this.FSocket=new MCStdSocket();

			this.FSocket.LocalPort=0;
			this.FSocket.LocalAddress="0.0.0.0";


			MCSockConst.WinsockErrorCheck(this.FSocket.Init(MCSocketType.istDatagram));
			MCSockConst.WinsockErrorCheck(this.FSocket.Bind());

			#endregion
			

			#region "Awake Socket"

			this.FKickSocket=new MCStdSocket();
			MCSockConst.WinsockErrorCheck(this.FKickSocket.Init(MCSocketType.istDatagram));

			#endregion

			
		}

		public void KickThread()
		{
			System.Random RAND=new System.Random(255);
			byte[] R=new byte[]{(byte)RAND.Next(255)};
			int Written;
				
			this.FKickSocket.SendTo(R,1,out Written,"127.0.0.1",this.FSocket.LocalPort);
		}

		public void PopFromCtlSocket()
		{
			int Written;
			string PeerHost;
			int PeerPort;
			int Size=4;
			byte[] R=new byte[Size];
			this.FSocket.ReceiveFrom(R,Size,out Written,out PeerHost,out PeerPort);
		}

		~MCUDPThread()
		{
			this.ThreadObj=null;
			this.FSocket=null;
			this.FKickSocket=null;
		}
        
		public static bool ParseRemoteAddr(string S,out string IP,out int Port)
		{
			IP="";
			Port=0;
			if(S==null)
			{
				return false;
			}

			int I=S.IndexOf(":",0);
			if(-1!=I)
			{
				IP=S.Substring(0,I);
				Port=int.Parse(S.Substring(I+1));
				return true;
			}
			else
			{
				return false;
			}
		}


		public virtual void Execute()
		{
		}
	}
}
