// Stand-in for the SISPDFPrint print engine's CPrint. It renders no PDF: each form row of the
// print configuration becomes one plain text output file, numbered after the output name
// (".../tmpAB12.tmp" gives ".../tmpAB12.1", ".2", ...), holding the form, the controlling state,
// the policy header values, the configured form templates and the vehicle list. Each file is
// listed in "<output>.manifest" as "FORM|<path>|<size>|<form name>", after a "LOB|<code>" line
// whenever the line of business changes.
using System;
using System.Globalization;
using System.IO;
using System.Text;

namespace SISPDFPrint
{
    public class CPrint
    {
        private string msProperty1 = "";

        /// <summary>The message of the last failed print, "" when none failed.</summary>
        public string ErrorDescription { get; private set; } = "";

        /// <summary>The vehicle ID list printed on ID cards.</summary>
        public void let_Property1(string sValue)
        {
            msProperty1 = sValue ?? "";
        }

        public VBA.Collection CreateVBACollection()
        {
            return new VBA.Collection();
        }

        /// <summary>
        /// Tells whether a homeowners policy also needs the boat forms (it has watercraft) and the
        /// personal inland marine forms (it has scheduled property). False when the set holds no
        /// nodes.
        /// </summary>
        public bool EvaluateHOME(SISXSet.CXSet clsXSet, ref bool fPOV, ref bool fOwners)
        {
            fPOV = false;
            fOwners = false;
            if (clsXSet == null || clsXSet.Nodes == null) return false;
            fPOV = HasRows(clsXSet.Nodes, "Watercraft");
            fOwners = HasRows(clsXSet.Nodes, "PropertySchedule");
            return true;
        }

        private static bool HasRows(VBA.Collection colNodes, string sNode)
        {
            try
            {
                var rs = colNodes.Item(sNode) as ADODB.Recordset;
                return rs != null && rs.RecordCount > 0;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Prints the forms from the configuration's current row to its end and returns the path
        /// of the last file written ("" when no row was left).
        /// </summary>
        public string PrintTFileXSET(SISXSet.CXSet clsXSet, ADODB.Recordset rsPrintConfig, VBA.Collection colTemplates,
            ADODB.Recordset rsCodes, ADODB.Recordset rsPolicyHeader, bool bPrintCompanyUnique, string sPDFTemplateName,
            string sSignatureFile, string sFilenameToMerge, string sTempFileName, string sOutputPDFFilename)
        {
            try
            {
                ErrorDescription = "";
                string sBase = Path.Combine(Path.GetDirectoryName(sOutputPDFFilename) ?? "", Path.GetFileNameWithoutExtension(sOutputPDFFilename));
                string sManifest = sOutputPDFFilename + ".manifest";
                string sLastLOB = LastManifestLOB(sManifest);
                string sLastFile = "";
                var manifest = new StringBuilder();
                while (!rsPrintConfig.EOF)
                {
                    string sForm = Value(rsPrintConfig, "FormName");
                    if (sForm.Length == 0) sForm = sPDFTemplateName ?? "";
                    string sLOB = Value(rsPrintConfig, "LOBCd");
                    if (sLOB.Length == 0 && clsXSet != null) sLOB = clsXSet.LOB ?? "";

                    int iNumber = 1;
                    while (File.Exists(sBase + "." + iNumber.ToString(CultureInfo.InvariantCulture))) iNumber++;
                    sLastFile = sBase + "." + iNumber.ToString(CultureInfo.InvariantCulture);
                    byte[] data = Encoding.UTF8.GetBytes(RenderForm(sForm, sLOB, clsXSet, colTemplates, rsPolicyHeader, sSignatureFile));
                    File.WriteAllBytes(sLastFile, data);

                    if (sLOB != sLastLOB) manifest.Append("LOB|").Append(sLOB).Append("\r\n");
                    sLastLOB = sLOB;
                    manifest.Append("FORM|").Append(sLastFile).Append('|').Append(data.Length.ToString(CultureInfo.InvariantCulture)).Append('|').Append(sForm).Append("\r\n");
                    rsPrintConfig.MoveNext();
                }
                File.AppendAllText(sManifest, manifest.ToString());
                return sLastFile;
            }
            catch (Exception ex)
            {
                ErrorDescription = ex.Message;
                throw;
            }
        }

        private string RenderForm(string sForm, string sLOB, SISXSet.CXSet clsXSet, VBA.Collection colTemplates,
            ADODB.Recordset rsPolicyHeader, string sSignatureFile)
        {
            var sb = new StringBuilder();
            sb.Append("Form: ").Append(sForm).Append("\r\n");
            sb.Append("LOB: ").Append(sLOB).Append("\r\n");
            if (clsXSet != null) sb.Append("State: ").Append(clsXSet.ControllingState).Append("\r\n");
            if (rsPolicyHeader != null && !rsPolicyHeader.EOF && !rsPolicyHeader.BOF)
            {
                foreach (ADODB.Field fld in rsPolicyHeader.Fields)
                    sb.Append(fld.Name).Append(": ").Append(Convert.ToString(fld.Value, CultureInfo.InvariantCulture)).Append("\r\n");
            }
            sb.Append("Templates: ").Append(colTemplates == null ? 0 : colTemplates.Count()).Append("\r\n");
            if (msProperty1.Length > 0) sb.Append("Vehicles: ").Append(msProperty1).Append("\r\n");
            if (!string.IsNullOrEmpty(sSignatureFile)) sb.Append("Signature: ").Append(Path.GetFileName(sSignatureFile)).Append("\r\n");
            return sb.ToString();
        }

        private static string Value(ADODB.Recordset rs, string sField)
        {
            foreach (ADODB.Field fld in rs.Fields)
                if (string.Equals(fld.Name, sField, StringComparison.OrdinalIgnoreCase))
                    return fld.Value == null || fld.Value is DBNull ? "" : Convert.ToString(fld.Value, CultureInfo.InvariantCulture).Trim();
            return "";
        }

        private static string LastManifestLOB(string sManifest)
        {
            if (!File.Exists(sManifest)) return null;
            string sLOB = null;
            foreach (string sLine in File.ReadAllLines(sManifest))
                if (sLine.StartsWith("LOB|")) sLOB = sLine.Substring(4);
            return sLOB;
        }
    }

    public class CPrintClass : CPrint
    {
    }
}
