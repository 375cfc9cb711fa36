/*
 * Implements the dispose pattern: Dispose() runs Dispose(true) and skips finalization, while the
 * finalizer runs Dispose(false).
 */
using System;
using System.Security.Permissions;
using System.Runtime.ConstrainedExecution;

namespace MsgConnect
{
    public abstract class DisposableObject : IDisposable
	{
		protected abstract void Dispose(bool disposing);

		 ~DisposableObject()
		 {
			 this.Dispose(false);
		 }

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}
	} 
}
