/*
 * Three empty EventArgs types: the socket connect, creation and disconnect events carry no data.
 */
using System;

namespace MsgConnect
{
	public class MCSocketConnectedEventArgs : EventArgs
	{
	}

	public class MCSocketCreationEventArgs : EventArgs
	{
	}

	public class MCSocketDisconnectedEventArgs : EventArgs
	{
	}
}
