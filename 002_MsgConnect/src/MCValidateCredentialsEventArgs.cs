/*
 * Pairs a message with credentials for a validation handler; both are stored by reference, and
 * Handled starts false.
 */
using System;

namespace MsgConnect
{
	public class MCValidateCredentialsEventArgs : EventArgs
	{
		public MCMessage Message;
		public MCMessageCredentials Credentials;
		public bool Handled = false;

		public MCValidateCredentialsEventArgs(MCMessage message, MCMessageCredentials credentials)
		{
			Message = message;
			Credentials = credentials;
		}
	}
}
