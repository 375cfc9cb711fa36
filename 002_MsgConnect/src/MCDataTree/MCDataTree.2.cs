using System;
using System.Collections;

namespace MCDataTree
{
	public class evt 
	{
		//ValueType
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
	};

	public class MCValueData
	{
		public byte ValueType = 0;
		public bool BoolValue = false;
		public int IntValue = 0;
		public byte[] StrValue = null;
		public ArrayList MStrValue = new ArrayList();
		public ArrayList MWideStrValue = new ArrayList();
		public double DoubleValue = 0;
		public byte[] DataValue = null;
		public string WideStrValue = "";
	}

	public class MCTreeItem
	{
		public MCTreeItem()
		{
		}

			private ArrayList FChildren = new ArrayList();
			private bool FIsKey = false;
			private MCTreeItem FParent = null;
			private MCValueData FValueData = new MCValueData();
			private String FValueName = "";

			public MCTreeItem GetValue(string Name)
			{
				string Value = Name.ToLower().Trim();
				for (long I=1; I<=FChildren.Count; I++) 
				{
					String tmName = ((MCTreeItem)FChildren[(int)I-1]).FValueName;
					if (tmName == Value) 
					{
						return (MCTreeItem)FChildren[(int)I-1];
					}
				}
				return null;
			}

			public bool DubFrom(MCTreeItem Peer, bool CopySubKeys, bool CopyValue)
			{
				bool RetVal = true;
				if (Peer == null) return false;
				FIsKey = Peer.FIsKey;
				if (CopyValue) 
				{
					FValueData.ValueType = Peer.FValueData.ValueType;
					switch (FValueData.ValueType) 
					{
						case evt.Boolean:
							FValueData.BoolValue = Peer.FValueData.BoolValue;
							break;
						case evt.Int:
							FValueData.IntValue = Peer.FValueData.IntValue;
							break;
						case evt.Double:
							FValueData.DoubleValue = Peer.FValueData.DoubleValue;
							break;
						case evt.String:
							if (Peer.FValueData.StrValue != null) 
							{
								FValueData.StrValue = new byte[Peer.FValueData.StrValue.Length];
								Array.Copy(Peer.FValueData.StrValue, Peer.FValueData.StrValue.GetLowerBound(0), 
									FValueData.StrValue, FValueData.StrValue.GetLowerBound(0), Peer.FValueData.StrValue.Length);
							} 
							else FValueData.StrValue = null;
							break;
						case evt.WideString:
							FValueData.WideStrValue = Peer.FValueData.WideStrValue;
							break;
						case evt.MultiString:
							FValueData.MStrValue = new ArrayList(Peer.FValueData.MStrValue);
							break;
						case evt.MultiWideString:
							FValueData.MWideStrValue = new ArrayList(Peer.FValueData.MWideStrValue);
							break;
						case evt.Binary:
							if (Peer.FValueData.DataValue != null) 
							{
								FValueData.DataValue = new byte[Peer.FValueData.DataValue.Length];
								Array.Copy(Peer.FValueData.DataValue, Peer.FValueData.DataValue.GetLowerBound(0), 
									FValueData.DataValue, FValueData.DataValue.GetLowerBound(0), Peer.FValueData.DataValue.Length);
							}
							else FValueData.DataValue = null;
							break;
					}
				}
				for (int I=1; I<=Peer.FChildren.Count; I++)
				{
					MCTreeItem tmC = (MCTreeItem)Peer.FChildren[I-1];
					if (CopySubKeys || !tmC.FIsKey)
					{
						MCTreeItem tmI = new MCTreeItem();
						tmI.Parent = this;
						tmI.FValueName = tmC.FValueName;
						RetVal = RetVal && tmI.DubFrom(tmC, CopySubKeys, true);
						if (!RetVal) break;
					}
				}
					
				return RetVal;
			}

			public string ValueName 
			{
				get 
				{
					return FValueName;
				}
				set 
				{
					FValueName = value;
				}
			}

			public MCValueData ValueData 
			{
				get 
				{
					return FValueData;
				}
			}

			public ArrayList Children 
			{
				get 
				{
					return FChildren;
				}
			}
		
			public MCTreeItem Parent 
			{
				get 
				{
					return FParent;
				}
				set 
				{
					if (FParent != null) FParent.FChildren.Remove(this);
					FParent = value;
					if (FParent != null) FParent.FChildren.Add(this);
				}
			}

			public void Invalidate()
			{
				if (FValueData.ValueType == evt.MultiString) FValueData.MStrValue = null;
				if (FValueData.ValueType == evt.MultiWideString) FValueData.MWideStrValue = null;
				if (FValueData.ValueType == evt.Binary) FValueData.DataValue = null;
				if (FValueData.ValueType == evt.String) FValueData.StrValue = null;
				FValueData.ValueType = 0;
			}

		public bool IsKey 
		{
			get 
			{
				return FIsKey;
			}
			set 
			{
				FIsKey = value;
			}
		}

		public long SubCount()
		{
			return FChildren.Count;
		}


	}
}
