using System.Threading;

namespace MsgConnect
{
	/// <summary>
	/// Summary description for MCSemaphore.
	/// </summary>
	public class MCSemaphore
	{
		protected uint semValue=0;
		protected AutoResetEvent semSignal = new AutoResetEvent(false);

		public MCSemaphore(uint initial)
		{
			semValue=initial;
		}

		public bool WaitOne(uint timeout)
		{
			bool B;
			do
			{
				Monitor.Enter(this);
				if(semValue!=0)
				{
					semValue--;
					// pass the signal on while releases are left, else clear it
					if(semValue!=0) semSignal.Set(); else semSignal.Reset();
					Monitor.Exit(this);
					return true;
				}
				Monitor.Exit(this);

				B=semSignal.WaitOne((int)timeout,false);
			} while(B);
			return B;
		}

		public void Release()
		{
			Monitor.Enter(this);
			semValue++;
			semSignal.Set();
			Monitor.Exit(this);
		}
	}
}
