/*
 * Declares contracts for a job queue (post, fetch, lock, busy count, exit flag), a factory making
 * MCWorkerThread instances, and a termination query.
 */
using System.Threading;


namespace MsgConnect
{
	public interface IMCJobQueue
	{
		 void PostJob(MCThreadJob Job);
		 MCThreadJob GetJob();
		 void Lock();
		 void Unlock();
		 void IncrementBusy();
		 void DecrementBusy();
		 void AddProcessingObject(object obj);
		 void RemoveProcessingObject(object obj);
		 bool getToExit();
	}

	internal interface IMCThreadFactory
	{
		MCWorkerThread CreateThread();
	}

	public interface IMCThreadRef
	{
		 bool getTerminated();
	}
}
