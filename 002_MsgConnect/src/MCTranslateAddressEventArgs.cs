/*
 * Carries an address to translate, plus RouteTo and UseDefaultRoutingTable for a handler to fill,
 * which start as empty and false.
 */
using System;

namespace MsgConnect
{
	public class MCTranslateAddressEventArgs : EventArgs
	{
		public string Address;
		public string RouteTo;
		public bool UseDefaultRoutingTable;

		public MCTranslateAddressEventArgs(string addr)
		{
			Address = addr;
			UseDefaultRoutingTable = false;
			RouteTo = "";
		}
	}
}
