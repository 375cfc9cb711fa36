/*
 * Creates and opens a file with a fresh GUID-based name, exclusively for reading and writing, in
 * the given folder or in the system temp folder. A folder without a trailing slash gets a
 * backslash.
 */
using System.IO;

namespace MsgConnect
{	
	public class TTempFileStream : FileStream
	{		
		public TTempFileStream(string BaseFolder) : 
					base(GetFullName(BaseFolder),FileMode.Create,(FileAccess.ReadWrite | FileAccess.Write),FileShare.None,8,false)
		{

		}
		public static string GetFullName(string BaseFolder)
		{
			string LastTemp, NewTemp;
			if (BaseFolder == null)
				LastTemp = Utils.GetTempDir();
			else
			{
				switch (BaseFolder[BaseFolder.Length-1])
				{
					case '/': LastTemp = BaseFolder;break;
					case '\\': LastTemp = BaseFolder; break;
					default: LastTemp = BaseFolder + '\\'; break;
				}
			}
			NewTemp = Utils.GetTempFileName(LastTemp);
			return NewTemp;
		}
	}
}
