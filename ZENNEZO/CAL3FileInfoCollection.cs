/*
 * Groups loaded AL3 file objects in a VBA-style Collection, where positions run from 1 to Count.
 * It sums their policy and invalid-policy counts and checks that every file is in valid format.
 * Load builds one CAL3FileInfo, loads it and appends it.
 */
using System;
using System.Collections.Generic;
using VBA;
using TALROVEX;


namespace ZENNEZO
{
	public class CAL3FileInfoCollection
	{
		private Collection mCol;
		public int PolicyCount()
		{
			int i;
			int iCount;
			int iTotal = 0;
			
			iCount = Count;
			for (i = 0; i < iCount; i++)
			{
				iTotal += Item(i+1).PolicyCount;
			}
			return iTotal;
		}
		public int InvalidPolicyCount()
		{
			int i;
			int iCount;
			int iTotal = 0;
			
			iCount = Count;
			for (i = 0; i < iCount; i++)
			{
				iTotal += Item(i+1).InvalidPolicyCount;
			}
			return iTotal;
		}
		public bool AllFilesValid()
		{
			bool bAllFilesValid = true;
			int i;
			int iCount;
			
			iCount = Count;
			for (i = 0; i < iCount; i++)
			{
				// After the first file that fails, no further items are read. An empty collection
				// returns true.
				if (bAllFilesValid)
				{
					bAllFilesValid = bAllFilesValid && Item(i + 1).IsInValidFormat;
				}
			}
			return bAllFilesValid;
		}
		internal bool Load(CExceptionCollection clsExceptions, string strFilePath)
		{
			bool result;
			CAL3FileInfo mclsAL3FileInfo = new CAL3FileInfo();
			
			result = mclsAL3FileInfo.Load(clsExceptions, strFilePath);
			// The file is appended even when its Load returns false, so failed files still count
			// toward Count and the totals above.
			mCol.Add(mclsAL3FileInfo);
			mclsAL3FileInfo = null;
			return result;
		}
		public CAL3FileInfo Item(object vntIndexKey)
		{
			// The key must be a boxed int, because this cast throws for any other type, such as a
			// string key.
			vntIndexKey = (int) vntIndexKey;
			return (CAL3FileInfo) mCol.Item(vntIndexKey);
		}
		public int Count
		{
			get
			{
				return mCol.Count();
			}
		}
		public void Remove(object vntIndexKey)
		{
			mCol.Remove(vntIndexKey);
		}
		public CAL3FileInfoCollection()
		{
			Main clsMain = new Main();
			mCol = clsMain.CreateVBACollection();
		}
	}
}
