/*
 * Creates a new, uniquely numbered directory under the temp folder. GetTempDirectory picks a
 * random start number with GetRandomNumber, builds each candidate path with BuildPath and creates
 * it with CreateDirectory.
 */
using System;
using System.Security.Principal;
using System.IO;

namespace MelviNor
{
	/// <summary>
	/// Description résumée de SystemFunctions.
	/// </summary>
	public class CSystemFunctions
	{
        public static string GetTempDirectory()
        {
			string sPath = System.IO.Path.GetTempPath();
			int lLowerBound = CSystemFunctions.GetRandomNumber(0,4095);
			int i = lLowerBound;
		
			// Tries up to 4095 numbers from the random start, wrapping past 4095 to 0 through the
			// modulo; a start of 4094 tries dir4094.tmp, dir4095.tmp, then dir000.tmp and onward.
			while(i != lLowerBound + 4095)
			{
				string sName = (i % 4096).ToString();
				sName = sName.PadLeft(3, '0');
				string sPathTemp = BuildPath(sPath, "dir" + sName + ".tmp");
				if(! System.IO.Directory.Exists(sPathTemp))
				{
					if(CSystemFunctions.CreateDirectory(sPathTemp))
					{
						return sPathTemp;
					}
				}
				i++;
			}

			// An empty string means no directory could be created.
			return "";
        }
				
		public static  bool CreateDirectory(string sPath)
		{
			try
			{
				System.IO.Directory.CreateDirectory(sPath);
				// Any exception gives false instead.
				return true;
			}
			catch
			{
				
			}
			return false;
		}

        public static string BuildPath(string sPath, string sName)
        {
			string strTemp;


			if(sPath.Length == 0)
				strTemp = sName;
			else if(sName.Length == 0)
				strTemp = sPath;
			else
			{
				// Drops one leading backslash from the name and adds one after the path only if it
				// is missing, so tmp plus \x and tmp\ plus x both give tmp\x.
				if(sName.Substring(0, 1).Equals("\\"))
					strTemp = sName.Substring(1);
				else
					strTemp = sName;

				if(sPath.Substring(sPath.Length-1, 1).Equals("\\"))
					strTemp = sPath + strTemp;
				else
					strTemp = sPath + "\\" + strTemp;
			}

			return strTemp;
		}

		public static int GetRandomNumber(int lLowerBound, int lUpperBound)
		{
			Random myRand = new Random();
			// Both bounds are inclusive: for 0 and 4095, 4096 times a double in [0,1) truncates to
			// 0 through 4095.
			return (int) ((lUpperBound - lLowerBound + 1) * myRand.NextDouble()) + lLowerBound;
		}

    }
}
