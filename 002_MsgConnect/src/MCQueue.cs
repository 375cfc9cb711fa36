using System.Drawing;
using System.Collections;
using System.ComponentModel;

namespace MsgConnect
{
	[ToolboxBitmap(typeof(MCQueue), "MCQueue.bmp")]
	public class MCQueue : System.ComponentModel.Component
	{
		protected MCMessageHandlers FHandlers = null;
		protected MCMessenger FMessenger = null;
		protected string FQueueName = null;
		protected event MCHandleMessageEvent FOnUnhandledMessage;

		#region | PUBLIC CONSTRUCTION |

		public MCQueue()
		{

			FHandlers = new MCMessageHandlers(this);
			
		}

		public MCQueue(System.ComponentModel.IContainer container) : this()
		{
			container.Add(this);
		}

		~MCQueue()
		{
			this.Messenger = null;
			FHandlers = null;
			base.Dispose(true);
		}
		#endregion
		#region | PUBLIC PROPERTIES |

		/// <summary>
		/// Property Handlers. It is collection of event handlers
		/// </summary>
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Browsable(true)]
		public MCMessageHandlers Handlers
		{
			get
			{
				if (FHandlers == null) FHandlers = new MCMessageHandlers(this);
				return FHandlers;
			}

			set
			{
				FHandlers.Clear();
				FHandlers.AddRange(value);
			}
		}


		/// <summary>
		/// Property Messenger allows to associate queue with messenger before association queue with
		/// messenger messages with code of queue will be rejected.
		/// </summary>
		[Browsable(true)]
		public MCMessenger Messenger
		{
			get {return FMessenger;}
		    set
		    {
				if ((FMessenger != value))
				{
					if (FMessenger != null) FMessenger.RemoveQueue(this);
					FMessenger = value;
					if (FMessenger != null) FMessenger.AddQueue(this);
				}
			}
		}

		/// <summary>
		/// Event OnUnhandled message is fired when there was not found any suitable handler
		/// for message with code indicated
		/// </summary>
		[Browsable(true)]
		public event MCHandleMessageEvent OnUnhandledMessage
		{
			add {FOnUnhandledMessage += value;}
			remove {FOnUnhandledMessage -= value;}
		}
	

		/// <summary>
		/// Queue name. It is identifier of queue within one messenger. This code will be used as
		/// queue identifier from other messengers.
		/// </summary>
		[Description("This is the name of the queue as it will be known to the sender.")]
		public string QueueName
		{
			get {return FQueueName;}
			set
			{
						FQueueName = value;
			}
		}		
		#endregion
		#region | PROTECTED METHODS |

		protected internal void ProcessMessage(MCMessageInfo Info)
		{
			bool handled = false;
			MCMessageHandler Handler;
			
			if (FMessenger == null) return;
			
			Info.State = MCMessageState.imsProcessing;
			for (int i = 0; i < Handlers.Count; i++)
			{
				handled = false;
				Handler = Handlers[i];
				if ((Handler.MsgCodeHigh >= Info.Message.MsgCode) && (Handler.MsgCodeLow <= Info.Message.MsgCode) && (Handler.Enabled))
				{
					MCHandleMessageEventArgs e = new MCHandleMessageEventArgs(ref Info.Message);
					Handler.FireOnMessage(this, e);
					handled = e.Handled;
				}
				if (handled) break;
			}


			if (!handled)
			{
				if (FOnUnhandledMessage != null)
				{
					MCHandleMessageEventArgs e = new MCHandleMessageEventArgs(ref Info.Message);
					FOnUnhandledMessage(this, e);
					handled = e.Handled;
				}
				if (!handled) Info.Message.Result = 0;
			}

			FMessenger.MessageProcessed(ref Info.Message);
		}


        #endregion
    }
}
