using System.Xml;
using Microsoft.VisualBasic.CompilerServices;

namespace CertConfig
{
    public class MyXmlFunctions
    {
        /// <summary>
        /// Name matching ignores case, only element children are considered, and the first match
        /// wins. A null parent returns null.
        /// </summary>
        public static XmlNode GetChildNode(XmlNode ndParent, string strName)
        {
            if (ndParent == null)
            {
                return null;
            }
            strName = (strName ?? "").ToLower();
            foreach (XmlNode nd in ndParent.ChildNodes)
            {
                if (nd.NodeType == XmlNodeType.Element && nd.Name.ToLower() == strName)
                {
                    return nd;
                }
            }
            return null;
        }

        /// <summary>
        /// The first element child of the document, skipping a declaration or comments; null when
        /// there is none or doc is null.
        /// </summary>
        public static XmlNode GetRootNode(ref XmlDocument doc)
        {
            return doc?.DocumentElement;
        }

        /// <summary>
        /// Loads strXml (text, or a path when fIsXmlFile is set) into a new document. On failure
        /// doc is set to null and false is returned.
        /// </summary>
        public static bool LoadXmlDoc(string strXml, ref XmlDocument doc, bool fIsXmlFile = false)
        {
            doc = new XmlDocument();
            try
            {
                if (fIsXmlFile)
                {
                    doc.Load(strXml);
                }
                else
                {
                    doc.LoadXml(strXml);
                }
            }
            catch (System.Exception)
            {
                doc = null;
                return false;
            }
            return true;
        }

        public static void SaveAttr(XmlNode nd, string strName, string strValue)
        {
            XmlAttribute attr = nd.OwnerDocument.CreateAttribute(strName);
            attr.Value = strValue;
            nd.Attributes.Append(attr);
        }

        /// <summary>
        /// A missing and an empty attribute both return false with strValue "".
        /// </summary>
        public static bool GetAttributeValue(XmlNode e, string strName, ref string strValue, bool fLCaseValue = false)
        {
            strValue = "";
            string strTemp = (e as XmlElement)?.GetAttribute(strName) ?? "";
            if (strTemp == "")
            {
                return false;
            }
            strValue = fLCaseValue ? strTemp.ToLower() : strTemp;
            return true;
        }

        public static bool GetBoolAttribute(XmlNode nd, string strName, ref bool fValue)
        {
            string strTemp = "";
            bool fTemp = false;
            if (GetAttributeValue(nd, strName, ref strTemp) && MyFunctions.GetBool(strTemp, ref fTemp))
            {
                fValue = fTemp;
                return true;
            }
            return false;
        }

        public static bool GetIntAttribute(XmlNode e, string strName, ref int intValue)
        {
            string strTemp = "";
            if (!GetAttributeValue(e, strName, ref strTemp))
            {
                return false;
            }
            try
            {
                intValue = Conversions.ToInteger(strTemp);
                return true;
            }
            catch (System.Exception)
            {
                return false;
            }
        }
    }

    /// <summary>
    /// Imported by 009_CCServerConfig; 009 calls none of its members (its SQL goes through MyData).
    /// </summary>
    public static class MySqlFunctions
    {
    }
}
