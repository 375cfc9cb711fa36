using System;
using System.ComponentModel;
using System.Drawing;


namespace MsgConnect
{
	/// <summary>
	/// An MCRouter object defines rules that determine to what machines
	///specific messages should be routed. If the component is placed
	///on your form and connected to an MCMessenger or an MCBroadcastServer
	///component throug the MCMessenger.Router or the MCBroadcastServer.Router
	///properties, routing rules will automatically be used.
	/// </summary>
	[ToolboxBitmap(typeof(MCRouter))]
	public class MCRouter : MCBaseRouter
	{
		private StringList FRoutingTable;			// Where [Address] Hosts the Destination and [Value] the route to

		/// <summary>
		/// for Designer to dock the component
		/// </summary>
		/// <param name="container">An implementation of the IContainer interface
		///that is used to build containers for components.</param>
		public MCRouter(IContainer container) : this()
		{
			container.Add(this);
		}

		/// <summary>
		/// Just initializes a new instance of the MCRouter class.
		/// </summary>
		public MCRouter()
		{
			FRoutingTable = new StringList();
		}

		/// <summary>
		/// Erases all routes until then set for the messenger.
		/// </summary>
		public void ClearRoutingRules()
		{
			FRoutingTable.Clear();
		}

		/// <summary>
		/// Sets the route through which the associated messenger sends messages
		/// for an address. An empty route removes the rule for that address.
		/// </summary>
		/// <param name="Address">For the MMF transport it is just the name of
		/// the remote object to connect to, for the LANBroadcast transport is
		/// the IP address of the remote computer, and for Berkeley sockets-based
		/// transports is the name or IP address of the remote computer, folowed by
		/// a colon and the port number on which to send messages (eg. "hostname:2345")</param>
		/// <param name="RouteTo">The route address to send messages to one stage forward.</param>
		public void SetRoutingRule(string Address, string RouteTo)
		{
			if (Address.Length == 0) return;
			int i = Address.IndexOf(":");
			if (i < 2 || i > Address.Length - 1) return;

			//----Find Address in FRoutingTable----
			lock(FRoutingTable)
			{
				if(RouteTo.Length > 0)
				{
					FRoutingTable.Add(Address, RouteTo);
				}
				else
				{
					FRoutingTable.Remove(Address);
				}
			}
		}

		/// <summary>
		/// Translates a destination address (using the connected router if any),
		/// ussually operated internally.
		/// </summary>
		/// <param name="Address">Address to translate</param>
		/// <returns>the translated router address or an empty string if an address 
		///couldn't be found in the connected router or the current component.</returns>
		internal override string TranslateAddress(string Address)
		{
			string Result = "";
			// Fire OnTranslateAddress event and let the user override
			MCTranslateAddressEventArgs e = new MCTranslateAddressEventArgs(Address);
			e.UseDefaultRoutingTable = true;
			FireOnTranslateAddress(this, e);

			// If user didn't override the routing
			if (!e.UseDefaultRoutingTable) 
			{
				return e.RouteTo;
			}
			//----Look for Address in Internal Connections----
			string DestAddress = "";
			string RuleAddress = "";
			string RuleMask;
			string Mask;

			// Get messenger name and transport name
			int i = Address.IndexOf(":");
			DestAddress = Address.Substring(0, i).ToLower();
			RuleAddress = Address.Substring(i+1, Address.Length-(i+1)).ToLower();

			// Look for exact match or update wild char rule
			if (DestAddress.Length > 0 && RuleAddress.Length > 0)
			{
				//----Look for Address in Internal Connections----
				lock(FRoutingTable)
				{
					// Look for exact match or update wild char rule
					for(int p=0; p < FRoutingTable.Count; ++p)
					{
						Mask = FRoutingTable.Name(p);					// take routing table line
						i = Mask.IndexOf(":");
						RuleMask = Mask.Substring(0, i).ToLower();			// messenger name
						Mask = Mask.Substring(i+1, Mask.Length-(i+1)).ToLower();	// cut off messenger name
						if (DestAddress.Equals(RuleMask))		// if messenger names match
						{
							if (Mask.Equals("*") || RuleAddress.Equals(Mask))
							{
								Result = FRoutingTable.Value(p);	// routing rule
								break;
							}
						}
					}
				}
			}
		
			return Result;
		}
	}
}
