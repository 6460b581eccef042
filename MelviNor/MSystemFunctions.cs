/*
 * Returns the system temp path, passing it through SYS_NTrim, which cuts text at its first NUL and
 * trims surrounding whitespace.
 */
using System;
using System.Security.Principal;
using System.Runtime.InteropServices;


namespace MelviNor
{
	/// <summary>
	/// Description résumée de SystemFunctions.
	/// </summary>
	public class MSystemFunctions
	{

		private const int MAX_PATH = 260;

		[DllImport("kernel32", EntryPoint="GetTempPathA", CharSet=CharSet.Ansi, SetLastError=true, ExactSpelling=true)]
		public static extern int  apiGetTempPath(int nBufferLength,
			string lpBuffer);
        
		public string SYS_GetTempPath()
		{

			string sBuffer = new string(' ', MAX_PATH);

			// Pass the buffer size.
			sBuffer = System.IO.Path.GetTempPath();
			return SYS_NTrim(sBuffer);
		}

		public string SYS_NTrim(string sText)
		{
			int lnumber;
			string strErrorSource;
			string strerror;


			try
			{
				int lRetour;
				
				// Cuts at the first NUL, if there is one, then trims whitespace, so "abc \0xyz"
				// gives "abc".
				lRetour = sText.IndexOf(Convert.ToChar(0), 0);
				if(lRetour == -1)
				{
					lRetour = sText.Length;
				}
				return sText.Substring(0, lRetour).Trim();
			}
			catch (System.Data.SqlClient.SqlException ex)
			{
				// Only SqlException is rewrapped here; other exceptions, such as one from a null
				// sText, propagate unchanged.
				strErrorSource = "MSystemFunctions.SYS_NTrim";
				lnumber = ex.Number;
				strerror = ex.Message;
				throw new Exception(strErrorSource + strerror + ":" + lnumber.ToString());
			}
		}
	}
}
