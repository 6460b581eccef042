// Stand-in for the SISXMLXSETConv library (XML to XSet converter) and its IXMLConversion
// interface. 008 only constructs the converter; AcordXMLImporter converts a policy of an ACORD XML
// file with it. The stand-in reads the XML in the XSet's own names, which are ACORD's aggregates
// and elements as the XSet keeps them: an element named as a node of the XSet (a top node under
// the element converted, a child node or a holder node such as NameInfo under its parent node's
// element) is a new row of that node; its elements of text alone named as the node's fields give
// the row's values.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using TalleVo;

namespace IXMLConversion
{
    public interface IXMLConversion
    {
        /// <summary>Adds the rows of the element's nodes to the XSet.</summary>
        void XmlToXSet(XmlElement elSource, CXSet clsXSet);
    }
}

namespace SISXMLXSETConv
{
    public class CXml2Xset : IXMLConversion.IXMLConversion
    {
        public void XmlToXSet(XmlElement elSource, CXSet clsXSet)
        {
            AddRows(elSource, clsXSet, "", clsXSet.TopSet());
        }

        private static void AddRows(XmlElement elParent, CXSet clsXSet, string sParentID, object[] aNodeNames)
        {
            foreach (XmlNode clsNode in elParent.ChildNodes)
            {
                XmlElement elNode = clsNode as XmlElement;
                if (elNode == null || Array.IndexOf(aNodeNames, elNode.LocalName) < 0)
                {
                    continue;
                }
                ADODB.Fields clsRow = clsXSet.AddNew(sParentID.Length == 0 ? elNode.LocalName : sParentID + "." + elNode.LocalName);
                string sID = clsRow["XSETID"].Value.ToString();
                foreach (XmlNode clsField in elNode.ChildNodes)
                {
                    XmlElement elField = clsField as XmlElement;
                    string sField = elField == null || elField.SelectSingleNode("*") != null ? null : FieldName(clsRow, elField.LocalName);
                    if (sField != null)
                    {
                        clsXSet.Field(sID, sField).Value = elField.InnerText;
                    }
                }
                AddRows(elNode, clsXSet, sID, clsXSet.ChildName(sID).Concat(Holders(clsXSet)).ToArray());
            }
        }

        /// <summary>The holder nodes of the XSet (NameInfo of NameInfos, ...), which a row of any node may hold.</summary>
        private static IEnumerable<object> Holders(CXSet clsXSet)
        {
            foreach (object oTop in clsXSet.TopSet())
            {
                string sTop = oTop as string ?? "";
                string sHolder = sTop.EndsWith("s") ? sTop.Substring(0, sTop.Length - 1) : "";
                if (sHolder.Length > 0 && MMain.NODE_HOLDER_LIST.Contains("," + sHolder.ToLower() + ","))
                {
                    yield return sHolder;
                }
            }
        }

        /// <summary>The row's field of the name (in any case), or null.</summary>
        private static string FieldName(ADODB.Fields clsRow, string sName)
        {
            foreach (ADODB.Field clsField in clsRow)
            {
                if (string.Equals(clsField.Name, sName, StringComparison.OrdinalIgnoreCase))
                {
                    return clsField.Name;
                }
            }
            return null;
        }
    }
}
