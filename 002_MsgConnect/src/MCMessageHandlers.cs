/*
 * Holds the handler list for one queue and records the owning MCQueue. Its indexer casts each
 * entry to MCMessageHandler.
 */
using System;
using System.Collections;


namespace MsgConnect
{
	public class MCMessageHandlers : ArrayList
	{
		private System.ComponentModel.Component FOwner;

		public MCMessageHandlers(MCQueue Queue)
		{
			FOwner=Queue;
		}

		public MCMessageHandler this[int Index]
		{
			get
			{
				return (MCMessageHandler)base[Index];
			}
			set
			{
				base[Index]=value;
			}
		}

		protected object GetOwner()
		{
			return FOwner;
		}
	}
}
