/*
 * Socket-based transport built on the Internet transport base. It registers under the name SOCKET
 * and creates plain connection entries and socket jobs. Each job is sized by the owner's buffer
 * settings and speed limits. Delivery needs a live connection and is retried at the attempts
 * interval.
 */
using System.Net.Sockets;
using System.Drawing; 

namespace MsgConnect
{
	[ToolboxBitmapAttribute(typeof(MCSocketTransport))]
	public class MCSocketTransport: MCInetTransport
	{
		protected bool FHandshakeWaitingReply = false;
		protected bool FInHandshake = false;

		public MCSocketTransport(): base()
		{
			DefaultTransportName = "SOCKET";
		}

		internal override MCInetConnectionEntry CreateConnectionEntry()
		{
			MCInetConnectionEntry Entry = new MCInetConnectionEntry();
			return Entry;
		}

		internal override MCInetTransportJob CreateTransportJob()
		{
			MCInetTransportJob Job = new MCSocketTransportJob();
			Job.AdjustBufferSize(FIncomingBufferSize, FOutgoingBufferSize); 
			// Both speed limits are narrowed to int before they are handed to the job.
			Job.AdjustSpeedLimits((int)FIncomingSpeedLimit, (int)FOutgoingSpeedLimit);
			return Job;
		}

		protected override bool NeedLiveConnectionForDelivery()
		{
			return true;
		}

		internal override long getDeliveryInterval()
		{
			return FAttemptsInterval;
		}

		internal override void NotifyJob(MCInetTransportJob Job)
		{
			if (Job != null)
			{
				// The cast holds because CreateTransportJob creates only MCSocketTransportJob
				// instances.
				MCSocketTransportJob SocketJob = (MCSocketTransportJob)Job;
				// A job that is still sending or handshaking is left alone. Only an idle job gets
				// its entry's socket kicked.
				if (!SocketJob.IsSending && !SocketJob.InHandshake)
					KickEntrySocket(SocketJob.Entry);
			}
		}
	}
}
