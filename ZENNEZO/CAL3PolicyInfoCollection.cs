/*
 * Holds CAL3PolicyInfo objects in a VBA-style Collection with 1-based positions. Add creates a
 * policy that carries only its contract number and returns it for the caller to fill.
 * ImportFromCollection appends another collection's items in order.
 */
using System;
using System.Collections.Generic;
using VBA;
using TALROVEX;

namespace ZENNEZO
{
	public class CAL3PolicyInfoCollection
	{
		private Collection mCol;
	
		public CAL3PolicyInfoCollection()
		{
			Main clsMain = new Main();
			mCol = clsMain.CreateVBACollection();
		}
		internal CAL3PolicyInfo Add(string strContractNo)
		{
			CAL3PolicyInfo result;
			CAL3PolicyInfo mclsPolicy = new CAL3PolicyInfo();
			mclsPolicy.ContractNo = strContractNo;
			mCol.Add(mclsPolicy);
			result = mclsPolicy;
			mclsPolicy = null;
			return result;
		}
		public CAL3PolicyInfo Item(object vntIndexKey)
		{
			// The key must be a boxed int, because the cast throws for any other type.
			vntIndexKey = (int)vntIndexKey;
			return (CAL3PolicyInfo)mCol.Item(vntIndexKey);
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
		public bool ImportFromCollection(CAL3PolicyInfoCollection clsSourceCollection)
		{
			try
			{
				int i;
				int iCount;
				bool result = true;

				iCount = clsSourceCollection.Count;
				for (i = 0; i < iCount; i++)
				{
					// If reading or adding an item throws, the items appended before it stay in
					// this collection and false is returned.
					mCol.Add(clsSourceCollection.Item(i + 1));
				}
				return result;
			}
			catch
			{
				return false;
			}
		}
	}
}
