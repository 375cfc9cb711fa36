using System.Threading;

namespace MsgConnect
{
	/// <summary>
	/// A pool thread: takes jobs from its queue and runs them until it is terminated or
	/// the queue tells it to exit while no job is waiting.
	/// </summary>
	public class MCWorkerThread : IMCThreadRef
	{
		protected Thread FThread;
		protected IMCJobQueue FQueue;
		protected bool FTerminated = false;

		public MCWorkerThread(IMCJobQueue Queue)
		{
			FQueue = Queue;
			FThread = new Thread(new ThreadStart(this.Execute));
			FThread.IsBackground = true;
		}

		public void Start()
		{
			FThread.Start();
		}

		public void Terminate()
		{
			FTerminated = true;
		}

		public bool getTerminated()
		{
			return FTerminated;
		}

		protected void Execute()
		{
			try
			{
				while (!FTerminated)
				{
					MCThreadJob Job = FQueue.GetJob();
					if (Job == null)
					{
						// no job within the idle time
						if (FQueue.getToExit())
							break;
						continue;
					}

					FQueue.Lock();
					FQueue.IncrementBusy();
					FQueue.Unlock();
					try
					{
						Job.setThread(this);
						Job.Run();
					}
					finally
					{
						FQueue.Lock();
						FQueue.DecrementBusy();
						FQueue.Unlock();
					}
				}
			}
			finally
			{
				FQueue.Lock();
				FQueue.RemoveProcessingObject(this);
				FQueue.Unlock();
			}
		}
	}
}
