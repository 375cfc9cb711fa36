namespace MsgConnect
{
	using System.Threading;

	interface IMCThreadFactory 
	{
		MCWorkerThread CreateThread();
	}

	public interface IMCJobQueue 
	{
		MCThreadJob GetJob();
		void Lock();
		void Unlock();
		void IncrementBusy();
		void DecrementBusy();
		void AddProcessingObject(object obj);
		void RemoveProcessingObject(object obj);
		bool getToExit();
	}


	public interface IMCThreadRef 
	{
		bool getTerminated();
	}
}
