using System;
using ADODB;
using ZENNEZO;
using MelnoZa;
using TalleVo;
using Recordset = ADODB.Recordset;
namespace GalbeNia
{
	/// <summary>
	/// Converts an AL3 message into xSET data (the reverse of CMain).
	/// </summary>
	public class CPhxAL3ToXSet : IAL3ToXSetConverter
	{
		private CExceptionCollection mclsExceptions = new CExceptionCollection();
		private bool mbQMProcessing;

		public CExceptionCollection Exceptions { get { return mclsExceptions; } }
		public bool QMProcessing { set { mbQMProcessing = value; } }

		public bool Convert(AL3 clsAL3, string sBaseLOB, CXSet clsXSet, Recordset rsConfig, CCodeList clsCodeList, CAL3Config clsAL3Config)
		{
			return false;
		}
	}
}
