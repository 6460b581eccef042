/*
 * Converts a set to AL3 text by passing it to CPersLOBs.XSetToAL3 with sheet index 0 for the
 * listed line-of-business codes; any other code returns an empty string.
 */
using System;
namespace GalbeNia
{
	public class CMain : IXSetToAL3Converter
	{
		string IXSetToAL3Converter.Convert(TalleVo.CXSet clsXSet, string sLOB, ADODB.Recordset rsConfig, ZENNEZO.AL3 clsAL3, MelnoZa.CCodeList clsCodeList, ADODB.Recordset rsAL3Hierarchy)
		{
			string sData = "";
			CPersLOBs clsPersLOBs = new CPersLOBs();
			int iSheet = 0;
			try
			{
				// Matching is case-insensitive through ToUpper, so "home" also converts.
				switch (sLOB.ToUpper())
				{
					case "AUTOP":
					case "CYCLE":
					case "INMRP":
					case "BOAT":
					case "DFIRE":
					case "OTHRP":
					case "PUMBR":
					case "AUTOB":
					case "HOME":
					case "PPKGE":
					case "OTHRC":
					case "MHOME":
					case "CGL":
					case "PROP":
					case "WORK":
					case "BOP":
					case "CPKGE":
					case "CUMBR":
						sData = clsPersLOBs.XSetToAL3(clsXSet, sLOB, rsConfig, clsAL3, iSheet, rsAL3Hierarchy, clsCodeList);
						break;
					default:
						sData = "";
						break;
				}
				clsPersLOBs = null;
				return sData;
			}
			catch (System.Data.SqlClient.SqlException exc )
			{
				// SQL errors are rethrown as a plain Exception whose message joins the number,
				// source and text without separators.
				throw new System.Exception(exc.Number + exc.Source + exc.Message);
			}
		}
	}
}
