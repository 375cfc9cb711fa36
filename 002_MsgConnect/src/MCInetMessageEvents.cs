using System;

namespace MsgConnect
{
	public delegate void MCValidateCredentialsEvent(Object Sender, MCValidateCredentialsEventArgs Arg);
	public delegate void MCHandleMessageEvent(Object Sender, MCHandleMessageEventArgs Args);
	public delegate void MCTranslateAddressEvent(Object Sender, MCTranslateAddressEventArgs Args);
}
