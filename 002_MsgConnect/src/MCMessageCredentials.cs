/*
 * Keeps a user name and password as 16-byte ASCII buffers. The constructor cuts each one to 16
 * characters and copies it into a zero-filled array, so "bob" becomes 3 bytes followed by 13 zero
 * bytes. Clone copies both arrays.
 */
using System;
using System.Text;

namespace MsgConnect
{
	public class MCMessageCredentials:ICloneable
	{
		public MCMessageCredentials(string UserName, string Password)
		{
			if (UserName.Length>16) UserName = UserName.Substring(0, 16);
			if (Password.Length>16) Password = Password.Substring(0, 16);

			byte[] b = System.Text.Encoding.ASCII.GetBytes (UserName);
			b.CopyTo (this.UserName, 0);
			b = System.Text.Encoding.ASCII.GetBytes (Password);
			b.CopyTo (this.Password, 0);
		}

		public MCMessageCredentials()
		{
		}

		public object Clone()
		{
			MCMessageCredentials LClone = new MCMessageCredentials();
	
			LClone.UserName = UserName != null ? (byte[])UserName.Clone() : null;
			LClone.Password = Password != null ? (byte[])Password.Clone() : null;

			return LClone;
		}

		public byte[] UserName = new byte[16];
		public byte[] Password = new byte[16];
	}
}
