/*
 * Runs queued jobs on worker threads created by a factory, guarding the job and thread lists with
 * a monitor lock and counting posted jobs with a semaphore. PostJob queues a job and may start a
 * worker. Workers pull jobs with GetJob and check getToExit to know when to stop. Clear shuts the
 * pool down and waits until every worker has been removed from the list.
 */
using System;
using System.Collections;
using System.Threading;

namespace MsgConnect
{

	/// <summary>
	/// Summary description for MCThreadPool.
	/// </summary>
	class MCThreadPool : IMCJobQueue
	{
		/// <summary>
		/// The setter turns 0 into 1, so GetJob always waits at least 1000 ms.
		/// </summary>
		protected uint			FInactivityIdle; //specified in seconds
		protected ArrayList		FJobList=null;
		protected ArrayList		FThreadList=null;
		protected uint			FBusyCount=0;
		protected uint			FSize=0;
		protected uint			FMaxSize=0;
		protected IMCThreadFactory FFactory=null;
		protected bool			FToExit=false;
		protected uint			FLockCount=0;

		protected MCSemaphore	FNonEmpty=null;

		public MCThreadPool(IMCThreadFactory Factory)
		{
			this.FJobList=new ArrayList();
			this.FThreadList=new ArrayList();
			this.FNonEmpty=new MCSemaphore(0);
			this.FFactory=Factory;
		}

		~MCThreadPool()
		{
			this.Clear();
		}

		public uint BusyCount
		{
			get
			{
				return this.FBusyCount;
			}
		}

		public uint MaxSize
		{
			get
			{
				return this.FMaxSize;
			}
			set
			{
				this.FMaxSize=value;
			}
		}

		public uint Size
		{
			get
			{
				return this.FSize;
			}
			set
			{
				this.FSize=value;
			}
		}

		public uint InactivityIdle
		{
			get
			{
				return this.FInactivityIdle;
			}
			set
			{
				if(value!=0)
				{
					this.FInactivityIdle=value;
				}
				else
				{
					this.FInactivityIdle=1;
				}
			}
		}

		public void Clear()
		{
			this.Lock();
			this.FToExit=true;


			this.FJobList.Clear();
			for(uint i=0;i<this.FThreadList.Count;i++)
			{
				MCWorkerThread Worker=(MCWorkerThread)this.FThreadList[(int)i];
				Worker.Terminate();
			}
			this.Unlock();

			// Keeps waking blocked GetJob callers every millisecond until RemoveProcessingObject
			// has taken every thread out of the list; this runs after Unlock so that removal is
			// not held up by the lock.
			while(this.FThreadList.Count!=0)
			{
				this.FNonEmpty.Release();
				Thread.Sleep(1);
			}
			
			this.FBusyCount=0;
		}

		public void PostJob(MCThreadJob Job)
		{
			this.Lock();
			// Estimates idle workers as threads minus busy workers minus jobs already queued. With
			// 3 threads, 1 busy and 2 queued this is 0, so a new worker is started.
			bool RunningThreadPresent = (this.FThreadList.Count-(int)this.FBusyCount-this.FJobList.Count)>0;
			
			if(!RunningThreadPresent)
			{
				// A MaxSize of 0 means no cap.
				if((this.FMaxSize==0)||(this.FThreadList.Count<this.FMaxSize))
				{
					MCWorkerThread NewThread=this.FFactory.CreateThread();
					this.FThreadList.Add(NewThread);
					NewThread.Start();

				}
			}
			this.FJobList.Add(Job);
			// One release per queued job, so one waiting worker wakes for each job.
			this.FNonEmpty.Release();
			this.Unlock();
		}


		public bool getToExit()
		{
			// True after Clear, or when threads outnumber Size; for example, Size 2 with 3 threads
			// gives true.
			return (this.FToExit || this.FSize<this.FThreadList.Count);
		}

		public MCThreadJob GetJob()
		{
			//look for a job, wait for InactivityIdle seconds if there isn't one
			//		return null if there's no job within that time
			
			if(this.FNonEmpty.WaitOne(this.FInactivityIdle*1000))
			{
				this.Lock();
				// The semaphore can be signalled with no job queued, since Clear releases it
				// repeatedly, so a wake-up may still return null.
				if(this.FJobList.Count>0)
				{
					MCThreadJob Job=(MCThreadJob)this.FJobList[0];
					this.FJobList.RemoveAt(0);
					this.Unlock();
					return Job;
				}
				else
				{
					this.Unlock();

					return null;
				}
			}
			else
			{
				return null;
			}
		}

		public void Lock()
		{
			Monitor.Enter(this);
			// Monitor is re-entrant, so this count tracks nested Lock calls by the holding thread.
			this.FLockCount++;
		}

		public void Unlock()
		{
			this.FLockCount--;
			Monitor.Exit(this);
		}

		public void IncrementBusy()
		{
			this.FBusyCount++;
		}

		public void DecrementBusy()
		{
			
			this.FBusyCount--;
		}

		public void AddProcessingObject(Object obj)
		{
			this.FThreadList.Add(obj);
		}

		public void RemoveProcessingObject(Object obj)
		{
			this.FThreadList.Remove(obj);
		}
	}
}
