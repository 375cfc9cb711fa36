/*
 * Base router component holding a routing string list, an attached messenger and an
 * address-translation event; TranslateAddress is virtual and returns null here.
 */
using System;
using System.ComponentModel;

namespace MsgConnect
{
	public abstract class MCBaseRouter : Component
	{
		private StringList FRoutingTable;
		private MCMessenger FMessenger;
		protected internal void FireOnTranslateAddress(object sender, MCTranslateAddressEventArgs args)
		{
			if (FOnTranslateAddress != null)  FOnTranslateAddress(sender, args);
		}
		public MCBaseRouter(System.ComponentModel.IContainer container) : this()
		{
			container.Add(this);
		}
		public MCBaseRouter()
		{
			FRoutingTable = new StringList();
		}
		internal virtual string TranslateAddress(string Address)
		{
			return null;
		}
		public MCMessenger Messenger
		{
			get
			{
				return FMessenger;
			}
			set
			{
				// The link runs both ways, so the old messenger is detached with SetRouter(null)
				// before the new one gets SetRouter(this); otherwise the old messenger would still
				// point at this router.
				if (FMessenger != value)
				{
					lock(this)
					{
						if (FMessenger != null)  FMessenger.SetRouter(null);
						FMessenger = value;
						if (FMessenger != null)  FMessenger.SetRouter(this);
					}
				}
			}
		}
		public event MCTranslateAddressEvent OnTranslateAddress
		{
			add
			{
				// Delegate.Combine and Remove build new delegate lists.
				FOnTranslateAddress = (MCTranslateAddressEvent) System.Delegate.Combine(FOnTranslateAddress, value);
			}
			remove
			{
				FOnTranslateAddress = (MCTranslateAddressEvent) System.Delegate.Remove(FOnTranslateAddress, value);
			}
		}
		private event MCTranslateAddressEvent FOnTranslateAddress;
	}
}
