using System;
using System.Collections;
using System.IO;

namespace MsgConnect
{
	/// <summary>
	/// Summary description for StringList.
	/// </summary>
	public class StringList : ArrayList
	{
		//class variables
		protected ArrayList fObjects;
		protected bool fCaseSensitive;
		protected bool fUnicode;

		public StringList()
		{
			fObjects=new ArrayList();
		}

		/// <summary>
		/// Add a string to the list. If duplicates are allowed, the string
		/// is inserted in Sorted order (when the list IsSorted)
		/// </summary>
		/// <param name="value"> String to add to the list</param>
		/// <returns> Index at which string was inserted</returns>
		virtual public int Add(string value)
		{
			int i;
			i=base.Add(value);
			fObjects.Insert(i,null);
			return i;
		}

		/// <summary>
		/// Add a name-value pair to the list. Adds a string of the form
		/// "Name=Value" to the list and associates the passed object with it
		/// </summary>
		/// <param name="name"> Name associated with the string</param>
		/// <param name="value">Second part of of the string</param>
		/// <returns>Index at which name-value pair was inserted</returns>
		virtual public int Add(string name, string value)
		{
			int i;
			string S;
			S=name+"="+value;
			i=base.Add(S);
			fObjects.Insert(i,null);
			return i;
		}

		/// <summary>
		/// Add a string to the list. If duplicates are allowed, the string
		/// is inserted in Sorted order (when the list IsSorted). Passed object
		/// is also added so that it is associated with the string
		/// </summary>
		/// <param name="value"> String to add to the list</param>
		/// <param name="obj"> Object to associate with the string</param>
		/// <returns> Index at which string was inserted</returns>		
		virtual public int AddObject(string value, object obj)
		{
			int i;
			i=base.Add(value);
			fObjects.Insert(i,obj);
			return i;
		}


		/// <summary>
		/// Insert a string at the specified index. If duplicates are allowed,
		/// the string is inserted in Sorted order (when the list IsSorted)
		/// </summary>
		/// <param name="index"> Position at which string is to be inserted</param>
		/// <param name="value"> String to add to the list</param>
		virtual public void Insert(int index, string value)
		{
			base.Insert(index,value);
			fObjects.Insert(index,null);
		}

		/// <summary>
		/// Insert a string at the specified index. If duplicates are allowed,
		/// the string is inserted in Sorted order (when the list IsSorted)
		/// Object is also inserted at the specified index
		/// </summary>
		/// <param name="index"> Position at which string is to be inserted</param>
		/// <param name="value"> String to add to the list</param>
		/// <param name="obj"> Object to put into the list</param>		
		virtual public void InsertObject(int index, string value, object obj)
		{
			base.Insert(index,value);
			fObjects.Insert(index,obj);
		}

		/// <summary>
		/// Add the strings in the collection to the end of the list.
		/// </summary>
		/// <param name="c"> Collection of strings to be added</param>
		public override void AddRange(ICollection c)
		{
			int i;
			base.InsertRange(Count,c);
			for(i=0;i<c.Count;i++)
			{
				fObjects.Add(null);
			}
		}

		/// <summary>
		/// Clear out the list of strings.
		/// </summary>
		public override void Clear()
		{
			base.Clear();
			fObjects.Clear();
		}

		/// <summary>
		/// Clone the list. Makes a list with the same set of strings
		/// </summary>
		/// <returns></returns>
		public override Object Clone()
		{
			StringList sl;
			sl=new StringList();
			sl.AddRange(this);
			sl.fObjects=(ArrayList) fObjects.Clone();
			sl.fCaseSensitive=fCaseSensitive;
			sl.fUnicode=fUnicode;
			return (Object) sl;
		}

		/// <summary>
		/// Check if the specified object is in the internal list of objects.
		/// Note: can only do this after first inserting the string in the list.
		/// Deleting a string also deletes its associated object
		/// </summary>
		virtual public bool ContainsObject(object item)
		{
			return fObjects.Contains(item);
		}

		/// <summary>
		/// Search for the specified name in the list. Returns -1 if not
		/// found
		/// </summary>
		/// <param name="name">Name to search for</param>
		/// <returns>Index of its position in the list</returns>
		virtual public int IndexOfName(string name)
		{
			int i;
			string S;
			int j;
			string SearchKey;

			SearchKey=name.ToLower();

			for(i=0;i<Count;i++)
			{
				S=(string) this[i];
				j=S.IndexOf("=",0,S.Length);
				if(j!=-1)
				{
					if(!CaseSensitive)
					{
						if(S.Substring(0,j).ToLower().Equals(SearchKey))
						{
							return i;
						}
					}
					else
					{
						if(S.Substring(0,j).Equals(name))
						{
							return i;
						}
					}
				}
			}
			return -1;
		}

		/// <summary>
		/// Returns the name part of a name-value pair (using the 
		/// name=value convention). Otherwise returns a null string.
		/// </summary>
		/// <param name="index">Index of the string in the list</param>
		/// <returns>The name...or empty string</returns>
		virtual public string Name(int index)
		{
			string R;
			int i;

			R=(string) this[index];
			i=R.IndexOf("=",0,R.Length);

			if(i==-1)
			{
				return("");
			}
			else
			{
				return R.Substring(0,i);
			}
		}

		/// <summary>
		/// Returns the value part of a name-value pair (using the
		/// name=value convention)
		/// </summary>
		/// <param name="index">Index of the string in the list</param>
		/// <returns></returns>
		virtual public string Value(int index)
		{
			string R;
			int i;

			R=(string) this[index];
			i=R.IndexOf("=",0,R.Length);

			if(i==-1)
			{
				return("");
			}
			else
			{
				return R.Substring(i+1,R.Length-i-1);
			}
		}

		/// <summary>
		/// Returns the value associated with the specified name, If the name is not found
		/// then returns a null string
		/// </summary>
		/// <param name="name">Name of the value you are looking for</param>
		/// <returns></returns>
		virtual public string Value(string name)
		{
			int i;
			string R;
			int j;

			i=IndexOfName(name);

			if(i==-1)
			{
				return "";
			}
			else
			{
				R=(string) this[i];
				j=R.IndexOf("=",0,R.Length);
				if(j==-1)
				{
					return "";
				}
				else
				{
					return R.Substring(j+1,R.Length-j-1); //return value after =
				}

			}
		}

		/// <summary>
		/// Returns a range of object elements.
		/// </summary>
		/// <param name="index">Index in list to start from</param>
		/// <param name="count">Number of objects to return</param>
		/// <returns></returns>
		virtual public ArrayList GetObjectsRange(int index, int count)
		{
			return fObjects.GetRange(index,count);
		}

		/// <summary>
		/// Swaps the strings and objects (together) stored at index1 and index2
		/// </summary>
		/// <param name="index1">Index 1</param>
		/// <param name="index2">Index 2</param>
		virtual public void Exchange(int index1, int index2)
		{
			object tempS;
			object tempO;
			tempS=this[index1];
			this[index1]=this[index2];
			this[index2]=tempS;

			tempO=fObjects[index1];
			fObjects[index1]=fObjects[index2];
			fObjects[index2]=tempO;
		}

		/// <summary>
		/// Searches for the first occurence of the string in the StringList
		/// </summary>
		/// <param name="value">String to search for</param>
		/// <returns>Position in StringList</returns>
		virtual public int IndexOf(string value)
		{
			int i;
			string temp;

			if(fCaseSensitive)
			{
				return base.IndexOf(value);
			}
			temp=value.ToLower();
			for(i=0;i<Count;i++)
			{
				if(((string) this[i]).ToLower().Equals(temp))
				{
					return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// Searches for the first occurence of the string in the StringList
		/// </summary>
		/// <param name="value">String to search for</param>
		/// <param name="startIndex">Index in list to start search at</param>
		/// <returns>Position in StringList</returns>
		virtual public int IndexOf(string value, int startIndex)
		{
			int i;
			string temp;

			if(fCaseSensitive)
			{
				return base.IndexOf(value,startIndex);
			}
			temp=value.ToLower();
			for(i=startIndex;i<Count;i++)
			{
				if(((string) this[i]).ToLower().Equals(temp))
				{
					return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// Searches for the first occurence of the string in the StringList
		/// </summary>
		/// <param name="value">String to search for</param>
		/// <param name="startIndex">Index in list to start search at</param>
		/// <param name="count">Number of elements to search</param>
		/// <returns>Position in StringList</returns>
		virtual public int IndexOf(string value, int startIndex, int count)
		{
			int i;
			string temp;

			if(fCaseSensitive)
			{
				return base.IndexOf(value,startIndex,count);
			}
			temp=value.ToLower();
			for(i=startIndex;i<startIndex+count;i++)
			{
				if(((string) this[i]).ToLower().Equals(temp))
				{
					return i;
				}
			}
			return -1;
		}

		/// <summary>
		/// Search for the object in the list of objects, if  you were searching
		/// for an object then use this instead of IndexOf.
		/// </summary>
		/// <param name="obj">Object to look for in the list objects (not the list itself)</param>
		/// <returns>Position in the list of objects</returns>
		virtual public int IndexOfObject(object obj)
		{
			return fObjects.IndexOf(obj);
		}

		/// <summary>
		/// Search for the object in the list of objects, if  you were searching
		/// for an object then use this instead of IndexOf.
		/// </summary>
		/// <param name="obj">Object to look for in the list objects (not the list itself)</param>
		/// <param name="startIndex">Index in the list of objects to start search</param>
		/// <returns>Position in the list of objects</returns>
		virtual public int IndexOfObject(object obj, int startIndex)
		{
			return fObjects.IndexOf(obj,startIndex,Count-startIndex); //Entire range from startIndex--> to end
		}

		/// <summary>
		/// Search for the object in the list of objects, if  you were searching
		/// for an object then use this instead of IndexOf.
		/// </summary>
		/// <param name="obj">Object to look for in the list objects (not the list itself)</param>
		/// <param name="startIndex">Index in the list of objects to start search</param>
		/// <param name="count">Number of elements to search</param>
		/// <returns>Position in the list of objects</returns>
		virtual public int IndexOfObject(object obj, int startIndex, int count)
		{
			return fObjects.IndexOf(obj,startIndex,count);
		}

		public override void InsertRange(int index, ICollection c)
		{
			int i;
			base.InsertRange(index,c);
			for(i=0;i<c.Count;i++)
			{
				fObjects.Insert(index+i,null);
			}
		}

		virtual public int LastIndexOf(string value)
		{
			int i;
			string temp;

			if(fCaseSensitive)
			{
				return base.LastIndexOf(value);
			}
			temp=value.ToLower();
			for(i=Count-1;i>=0;i--)
			{
				if(((string) this[i]).ToLower().Equals(temp))
				{
					return i;
				}
			}
			return -1;
		}

		virtual public int LastIndexOf(string value, int startIndex)
		{
			int i;
			string temp;

			if(fCaseSensitive)
			{
				return base.LastIndexOf(value,startIndex);
			}
			temp=value.ToLower();
			for(i=startIndex;i>=0;i--)
			{
				if(((string) this[i]).ToLower().Equals(temp))
				{
					return i;
				}
			}
			return -1;
		}


		virtual public int LastIndexOf(string value, int startIndex, int count)
		{
			int i;
			string temp;

			if(fCaseSensitive)
			{
				return base.LastIndexOf(value,startIndex,count);
			}

			temp=value.ToLower();
			i=startIndex;
			while(i>(startIndex-count>-1 ? startIndex-count : -1))
			{
				if(((string) this[i]).ToLower().Equals(temp))
				{
					return i;
				}
				i--;
			}
			return -1;
		}

		virtual public int LastIndexOfObject(object obj)
		{
			return fObjects.LastIndexOf(obj);
		}

		virtual public int LastIndexOfObject(object obj, int startIndex)
		{
			return fObjects.LastIndexOf(obj,startIndex);
		}

		virtual public int LastIndexOfObject(object obj, int startIndex, int count)
		{
			return fObjects.LastIndexOf(obj,startIndex,count);
		}

		virtual public void Remove(string s)
		{
			int i;
			i=IndexOf(s);
			if(i>-1)
			{
				RemoveAt(i);
			}
		}

		/// <summary>
		/// Remove the element at the specified index. Also deletes the
		/// corresponding object from the internal list of objects
		/// </summary>
		/// <param name="index">Index of the element you wish to remove</param>
		public override void RemoveAt(int index)
		{
			base.RemoveAt(index);
			fObjects.RemoveAt(index); //Remove object from the list as well
		}

		/// <summary>
		/// Remove the strings and objects in the range specified.
		/// </summary>
		/// <param name="index"> Beginning of range</param>
		/// <param name="count"> Range count</param>
		public override void RemoveRange(int index, int count)
		{
			base.RemoveRange(index, count);
			fObjects.RemoveRange(index,count);
		}

		/// <summary>
		/// Reverse the order of the strings and objects;
		/// </summary>
		public override void Reverse()
		{
			base.Reverse(0,Count);
			fObjects.Reverse();
		}

		/// <summary>
		/// Reverse the order of the strings and objects within the specified range;
		/// </summary>
		/// <param name="index">Beginning of range</param>
		/// <param name="count">Range count</param>
		public override void Reverse(int index, int count)
		{
			base.Reverse(index,count);
			fObjects.Reverse(index,count);
		}

		/// <summary>
		/// Save the StringList to the  passed stream
		/// </summary>
		/// <param name="stream"></param>
		public void SaveToStream(System.IO.Stream stream)
		{
			int i;
			byte[] bytes;
			char[] newline={'\r','\n'};
			System.Text.Encoding coding;
			byte[] buffer;
			


			if(fUnicode)
			{
				coding=System.Text.Encoding.Unicode;
			}
			else
			{
				coding=System.Text.Encoding.ASCII;
			}
			buffer=coding.GetBytes(newline);


			for(i=0;i<Count;i++)
			{
				if(i>0) //Place carriage return before each line (except the first line)
				{
					stream.Write(buffer,0,buffer.Length); //Write the carriage return
				}
				bytes=coding.GetBytes((string) this[i]);
				stream.Write(bytes,0,bytes.Length);
			}
		}

		/// <summary>
		/// Loads the StringList from the passed stream
		/// </summary>
		/// <param name="stream">Stream to load from</param>
		public void LoadFromStream(System.IO.Stream stream)
		{
			byte[] B=new byte[checked((uint)(stream.Length-stream.Position))];
			System.Text.Encoding coding;
			int n=0, r;

			if(fUnicode)
			{
				coding=System.Text.Encoding.Unicode;
			}
			else
			{
				coding=System.Text.Encoding.ASCII;
			}

			while(n<B.Length && (r=stream.Read(B,n,B.Length-n))>0)
			{
				n+=r;
			}
			Text=coding.GetString(B,0,n);
		}


		/// <summary>
		/// Sort this StringListEx using CaseSensitive setting StringComparer
		/// </summary>
		public override void Sort()
		{
			Sort(0,Count,null);
		}

		/// <summary>
		/// Sort this StringListEx using the specified Comparer
		/// </summary>
		/// <param name="comparer">Comparer used to sort</param>
		public override void Sort(IComparer comparer)
		{
			Sort(0,Count,comparer);
		}

		private int DoCompare(object obj1, object obj2, IComparer comparer)
		{
			if(comparer!=null)
			{
				return comparer.Compare(obj1,obj2);
			}
			else
			{
				return String.Compare((string)obj1,(string)obj2,!fCaseSensitive);
			}
		}


		/// <summary>
		/// Simple QuickSort algorithm
		/// </summary>
		private void QuickSort(int L, int R, IComparer comparer) //Quick sort
		{
			int I;
			int J;
			object P;
			do
			{ //Recursion elimination
				// I -> L, J -> R |- P
				I=L;
				J=R;
				P=this[(L+R)/2];
				do
				{
					while(DoCompare(this[I],P,comparer)<0)
					{
						//this[I] < P
						I=I+1;
					}
					while(DoCompare(this[J],P,comparer)>0)
					{
						//this[J] > P
						J=J-1;
					}
					if(I<=J)
					{
						if(I!=J)
						{
							object TS;
							object TO;
							//Swap objects and strings
							TS=base[I];
							base[I]=base[J];
							base[J]=TS;

							TO=fObjects[I];
							fObjects[I]=fObjects[J];
							fObjects[J]=TO;
						}
						I=I+1;
						J=J-1;
					}
				}
				while(I<=J);
				if(L<J)
				{
					QuickSort(L, J,comparer);
				}
				L=I;
			} while(I<R);
		}
		


		/// <summary>
		/// Simple Sort function for portion of list
		/// </summary>
		public override void Sort(int index, int count, IComparer comparer)
		{
			if(count>1)
			{
				QuickSort(index,(index+count-1)<(Count-1) ? (index+count-1) : Count-1, comparer);
			}
		}

		/* Properties */

		/// <summary>
		/// Returns the entire StringList as a variable-delimited string
		/// </summary>
		public string Text
		{
			get
			{
				int i;
				string B="";
				for(i=0;i<Count;i++)
				{
					if(i==0)
					{
						B=(string) this[i];
					}
					else
					{
						B=B+"\n"+(string) this[i];
					}
				}
				return B;
			}
			set  //Cr/LF delimited list of strings
			{
				int i=0;
				int j;
				string temp;
				char[] T={'\r','\n'};
				string NL;

				Clear();
				do
				{
					j=value.IndexOfAny(T,i,value.Length-i); //Find cr

					if(j!=-1)
					{
						temp=value.Substring(i,j-i);
						NL=value.Substring(j,j+1<value.Length ? 2 : 1);
						if(NL=="\r\n")
						{
							i=j+2; //character after NewLine (Windows)
						}
						else
						{
							i=j+1; //character after NewLine  (Unix)
						}
						AddObject(temp,null);
					}
					else
					{
						AddObject(value.Substring(i,(value.Length-i)),null);
					}
				} while(j!=-1);
			}
		} //End of Text get-set

		/// <summary>
		/// If true, this StringList is Case-Sensitive.
		/// </summary>
		public bool CaseSensitive //This is used for case-insensitive compares in IndexOf
		{
			get
			{
				return fCaseSensitive;
			}
			set
			{
				fCaseSensitive=value;
			}
		}

		/// <summary>
		/// If true all I/O is performed using Unicode (no ANSI is used)
		/// </summary>
		public bool Unicode
		{
			get
			{
				return fUnicode;
			}
			set
			{
				fUnicode=value;
			}
		}		
	} //End of class
} //End of namespace
