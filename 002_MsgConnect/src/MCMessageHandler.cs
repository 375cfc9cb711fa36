/*
 * Describes one queue handler: an enabled flag, an inclusive range of message codes and an
 * OnMessage event. MCQueue.ProcessMessage walks its handlers in order and calls FireOnMessage on
 * each enabled handler whose range holds the message code. It stops at the first handler whose
 * subscribers set Handled. The converter lets a designer serialize a handler as a call to the
 * three-argument constructor.
 */
using System;
using System.Drawing.Design;
using System.Collections;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using System.Reflection;
using System.Globalization;

namespace MsgConnect
{
	[Serializable]
	[TypeConverter(typeof(MCMessageHandlerConverter))]
	public class MCMessageHandler
	{
		private bool FEnabled;
		private int FMsgCodeHigh;
		private int FMsgCodeLow;
		private event MCHandleMessageEvent FOnMessage;

		public MCMessageHandler(ArrayList Collection)
		{
			// By default the handler matches every code from 0 to Int32.MaxValue; negative codes
			// match nothing until MsgCodeLow is lowered.
			FEnabled=true;
			FMsgCodeHigh=Int32.MaxValue;
		}

		public MCMessageHandler()
		{
			FEnabled=true;
			FMsgCodeHigh=Int32.MaxValue;
		}

		public MCMessageHandler (int MsgCodeLow, int MsgCodeHigh, bool Enabled)
		{
			this.MsgCodeLow = MsgCodeLow;
			this.MsgCodeHigh = MsgCodeHigh;
			this.Enabled = Enabled;
		}


		/// <summary>
		/// Copies only the flag and the range; event subscribers stay as they are, and a source of
		/// any other type is ignored.
		/// </summary>
		public void Assign(object Source)
		{
			if (Source is MCMessageHandler)
			{
				this.FEnabled = ((MCMessageHandler)Source).Enabled;
				this.FMsgCodeHigh = ((MCMessageHandler)Source).FMsgCodeHigh;
				this.FMsgCodeLow = ((MCMessageHandler)Source).FMsgCodeLow;
			}
		}


		/// <summary>
		/// Property Enabled - allows to identify if handler can accept messages or not
		/// </summary>
		public bool Enabled
		{
			get {return FEnabled;}
			set {FEnabled=value;}
		}

		/// <summary>
		/// Property MsgCodeHigh defines high limit of acceptible message codes for this handler
		/// </summary>
		public int MsgCodeHigh
		{
			get {return FMsgCodeHigh;}
			set {FMsgCodeHigh=value;}
		}

		/// <summary>
		/// Property MsgCodeLow defines low limit of acceptible message codes for this handler
		/// </summary>
		public int MsgCodeLow
		{
			get {return FMsgCodeLow;}
			set {FMsgCodeLow=value;}
		}

		/// <summary>
		/// Event MCMessageHandler.OnMessage
		/// </summary>
		public event MCHandleMessageEvent OnMessage
		{
			add {FOnMessage += value;}
			remove {FOnMessage -= value;}
		}

		/// <summary>
		/// Does nothing when there are no subscribers, which leaves args.Handled false.
		/// </summary>
		protected internal void FireOnMessage(Object sender, MCHandleMessageEventArgs args)
		{
			if (FOnMessage!=null)
			{
				FOnMessage(sender, args);
			}
		}
	}

	internal class MCMessageHandlerConverter	: TypeConverter
	{
		public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
		{
			if (destinationType == typeof(InstanceDescriptor)) 
				return true;
			return base.CanConvertTo(context, destinationType);
		}

		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value,
			Type destinationType)
		{
			if (destinationType == typeof(InstanceDescriptor)) 
			{
				MCMessageHandler h = (MCMessageHandler)value;
				ConstructorInfo ctor = typeof(MCMessageHandler).GetConstructor(
					new Type[] { typeof(int), typeof(int), typeof(bool) });
				// Captures only the range and the flag, so OnMessage subscribers are not part of
				// the serialized form; true marks the description as complete.
				return new InstanceDescriptor(ctor, new object[] { h.MsgCodeLow, h.MsgCodeHigh, h.Enabled}, true);
			}
			
			return base.ConvertTo(context, culture, value, destinationType);
		}
	}
}
