/*
 * Declares a converter from an AL3 object into a CXSet, with collected Exceptions and a write-only
 * QMProcessing flag.
 */
using ADODB;
using ZENNEZO;
using MelnoZa;
using TalleVo;
using Recordset = ADODB.Recordset;
namespace GalbeNia {
	public interface IAL3ToXSetConverter
	{
		CExceptionCollection Exceptions { get; }
		bool Convert (AL3 clsAL3, string sBaseLOB, CXSet clsXSet, Recordset rsConfig, CCodeList clsCodeList, CAL3Config clsAL3Config);
		bool QMProcessing { set; }
	}
}
