/*
 * Keeps a tree of named settings: each MCTreeItem holds a name, a key flag, one typed value in
 * MCValueData and an ordered list of children, and the evt tags say which value field is
 * meaningful. The Parent setter keeps each child list and the children's back references in step.
 * GetValue searches one level by name, and DubFrom copies a branch recursively into an existing
 * node.
 */
using System;
using System.Collections;

namespace MCDataTree
{
	public class MCTreeItem
	{
		private ArrayList FChildren = new ArrayList();
		private bool FIsKey = false;
		private MCTreeItem FParent = null;
		private MCValueData FValueData = new MCValueData();
		private string FValueName = "";

		public MCTreeItem()
		{
		}

		/// <summary>
		/// Searches direct children only, comparing lower-cased names trimmed of outer whitespace,
		/// so " Port " finds "port"; inner spaces still count, the first of several matching names
		/// wins, and a null Name throws.
		/// </summary>
		public MCTreeItem GetValue(string Name)
		{
            string CompName = Name.ToLower().Trim();
			for(long i = 1; i <= FChildren.Count; i++)
			{
                string UName = ((MCTreeItem)FChildren[(int)i-1]).FValueName;
                if(UName.ToLower().Trim() == CompName)
					return (MCTreeItem)FChildren[(int)i-1];
			}
			return null;
		}

		/// <summary>
		/// Existing children are kept, and the copies are appended after them; the result is false
		/// only when a null peer is reached.
		/// </summary>
		public bool DubFrom(MCTreeItem Peer, bool CopySubKeys, bool CopyValue)
		{
			MCTreeItem NewItem, OldItem;
			bool Result = true;
			if(Peer == null)
				return false;

			FIsKey = Peer.FIsKey;
			if(CopyValue)
			{
				FValueData.ValueType = Peer.FValueData.ValueType;
				switch(FValueData.ValueType)
				{
					case evt.Boolean: FValueData.BoolValue = Peer.FValueData.BoolValue;	break;
					case evt.Int: FValueData.IntValue = Peer.FValueData.IntValue;		break;
					case evt.Double: FValueData.DoubleValue = Peer.FValueData.DoubleValue; break;

					// Byte arrays are copied into new arrays, so later edits in one tree do not
					// reach the other.
					case evt.String:		
								if(Peer.FValueData.StrValue != null)
								{
									FValueData.StrValue = new byte[ Peer.FValueData.StrValue.Length ];
									Array.Copy(Peer.FValueData.StrValue, Peer.FValueData.StrValue.GetLowerBound(0),
										FValueData.StrValue, FValueData.StrValue.GetLowerBound(0), Peer.FValueData.StrValue.Length);
								}
								else
									FValueData.StrValue = null;
								break;
					case evt.WideString:	FValueData.WideStrValue = Peer.FValueData.WideStrValue; break;
					// The lists are new but share Peer's elements; a null list in Peer makes the
					// ArrayList constructor throw.
					case evt.MultiString:	FValueData.MStrValue = new ArrayList(Peer.FValueData.MStrValue); break;
					case evt.MultiWideString: FValueData.MWideStrValue = new ArrayList(Peer.FValueData.MWideStrValue); break;					
					
					case evt.Binary:		
										if(Peer.FValueData.DataValue != null)
									{
										FValueData.DataValue = new byte[ Peer.FValueData.DataValue.Length ];
									  	Array.Copy(Peer.FValueData.DataValue, Peer.FValueData.DataValue.GetLowerBound(0),
											   FValueData.DataValue, FValueData.DataValue.GetLowerBound(0), Peer.FValueData.DataValue.Length);
			     					}
									else
										FValueData.DataValue = null;
						break;
				}
			}


			// Key children are skipped unless CopySubKeys is set, every copied child always takes
			// its value, and the first false result stops the loop.
			for(long i = 1; i <= Peer.FChildren.Count;  i++)
			{
				OldItem = (MCTreeItem)Peer.FChildren[(int)i-1];
				if(CopySubKeys || !OldItem.FIsKey)
				{
					NewItem = new MCTreeItem();
					NewItem.Parent = this;
					NewItem.FValueName = OldItem.FValueName;
					Result = Result && NewItem.DubFrom(OldItem, CopySubKeys, true);
					if(!Result)
						break;
				}
			}
			return Result;
		}

		public string ValueName
		{
			get{ return FValueName;}
			set{ FValueName = value; }
		}
		public MCValueData ValueData
		{
			get{ return FValueData;}
		}
		public ArrayList Children
		{
			get{ return FChildren;}
		}

        public MCTreeItem Parent
        {
			get{ return FParent; }
			set
			{
				// Assigning the same parent again moves the node to the end of that parent's list;
				// assigning null only detaches it.
				if(FParent != null)
					FParent.FChildren.Remove(this);
				FParent = value;
				if(value != null)
					FParent.FChildren.Add(this);
			}
		}
		/// <summary>
		/// Drops the reference payload for the current type and marks the value Unknown; scalar
		/// fields keep their old values.
		/// </summary>
		public void Invalidate()
		{
			if(FValueData.ValueType == evt.MultiString)
				FValueData.MStrValue = null;
			if(FValueData.ValueType == evt.MultiWideString)
				FValueData.MWideStrValue = null;
			if(FValueData.ValueType == evt.Binary)
				FValueData.DataValue = null;
			if(FValueData.ValueType == evt.String)
				FValueData.StrValue = null;

			FValueData.ValueType = evt.Unknown;
		}
		public bool IsKey
		{
			get{ return FIsKey; }
			set{ FIsKey = value; }
		}
		public long SubCount()
		{
			return FChildren.Count;
		}
	}

	public class MCValueData
	{
		public byte ValueType = evt.Unknown;
		public bool BoolValue = false;
		public int IntValue = 0;
		public byte[] StrValue = null;
		public ArrayList MStrValue = new ArrayList();
		public ArrayList MWideStrValue = new ArrayList();
		public double DoubleValue = 0;
		public byte[] DataValue = null;
		public string WideStrValue = "";
	}
	
	public class evt
	{
		public const byte Unknown = 0;
		public const byte Boolean = 1;
		public const byte Int = 2;
		public const byte String = 3;
		public const byte MultiString = 4;
		public const byte Binary = 5;
		public const byte Double = 6;
		public const byte WideString = 7;
		public const byte MultiWideString = 8;

		private evt()
		{
		}
	}
}
