/*
 * Declares the reverse converter, which produces a string from a CXSet, sLOB and configuration
 * recordsets.
 */
using ADODB;
using ZENNEZO;
using MelnoZa;
using TalleVo;
using Recordset = ADODB.Recordset;
namespace GalbeNia {
	public interface IXSetToAL3Converter
	{
		string Convert (CXSet clsXSet, string sLOB, Recordset rsConfig, AL3 clsAL3, CCodeList clsCodeList, Recordset rsAL3Hierarchy);
	}
}
