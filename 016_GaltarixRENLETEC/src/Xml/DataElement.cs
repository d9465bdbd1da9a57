using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;

namespace Galtarix.RENLETEC.Xml
{
   /// <summary>
   /// Wrapper of one XML element: load from a file or a string, find child elements by name
   /// or path, typed attributes with defaults, element text. A new DataElement is null
   /// (IsNull) until something is loaded into it.
   /// </summary>
   [CLSCompliant(true)]
   public class DataElement
   {
      /// <summary>Format of date attributes (UTC, sortable)</summary>
      private const string cm_strDateFormat = "yyyy-MM-ddTHH:mm:ss";

      private XmlElement m_oElement;

      public DataElement()
      {
      }

      private DataElement(XmlElement oElement)
      {
         m_oElement = oElement;
      }

      public static string GetDateFormat()
      {
         return cm_strDateFormat;
      }

      public bool IsNull()
      {
         return m_oElement == null;
      }

      #region Load and save

      /// <summary>Loads a file; this element becomes its document element.</summary>
      public void LoadFromFile(string strFileName, ValidationType eValidationType)
      {
         XmlReaderSettings oSettings = new XmlReaderSettings();
         oSettings.ValidationType = eValidationType;
         if (eValidationType == ValidationType.DTD)
         {
            oSettings.DtdProcessing = DtdProcessing.Parse;
            oSettings.XmlResolver = new XmlUrlResolver();
         }
         else
         {
            oSettings.DtdProcessing = DtdProcessing.Ignore;
            oSettings.XmlResolver = null;
         }
         XmlDocument oDocument = new XmlDocument();
         using (XmlReader oReader = XmlReader.Create(strFileName, oSettings))
         {
            oDocument.Load(oReader);
         }
         m_oElement = oDocument.DocumentElement;
      }

      /// <summary>Loads an XML text; this element becomes its document element.</summary>
      public void SetXmlString(string strXml)
      {
         XmlDocument oDocument = new XmlDocument();
         oDocument.XmlResolver = null;
         oDocument.LoadXml(strXml);
         m_oElement = oDocument.DocumentElement;
      }

      /// <summary>The element as XML text.</summary>
      public string GetXmlString()
      {
         return GetXmlString(false);
      }

      /// <summary>The element as XML text, indented or not.</summary>
      public string GetXmlString(bool bIndent)
      {
         if (m_oElement == null)
         {
            return "";
         }
         if (!bIndent)
         {
            return m_oElement.OuterXml;
         }
         StringWriter oText = new StringWriter(CultureInfo.InvariantCulture);
         XmlWriterSettings oSettings = new XmlWriterSettings();
         oSettings.Indent = true;
         oSettings.OmitXmlDeclaration = true;
         using (XmlWriter oWriter = XmlWriter.Create(oText, oSettings))
         {
            m_oElement.WriteTo(oWriter);
         }
         return oText.ToString();
      }

      #endregion

      #region Elements

      public string GetElementName()
      {
         return m_oElement == null ? "" : m_oElement.Name;
      }

      /// <summary>The text of the element</summary>
      public string ElementText
      {
         get { return m_oElement == null ? "" : m_oElement.InnerText; }
      }

      /// <summary>First child element of that name (a path "A/B" goes down), or null.</summary>
      public DataElement FindChildElementByName(string strName)
      {
         return FindChildElementByName(strName, false);
      }

      /// <summary>
      /// First child element of that name (a path "A/B" goes down), or null. With bDeep the
      /// element is also looked for further down, nearest level first.
      /// </summary>
      public DataElement FindChildElementByName(string strName, bool bDeep)
      {
         List<XmlElement> oFound = FindElements(strName);
         if (oFound.Count > 0)
         {
            return new DataElement(oFound[0]);
         }
         if (bDeep && m_oElement != null)
         {
            Queue<XmlElement> oLevel = new Queue<XmlElement>(ChildElements(m_oElement));
            while (oLevel.Count > 0)
            {
               XmlElement oElement = oLevel.Dequeue();
               oFound = new DataElement(oElement).FindElements(strName);
               if (oFound.Count > 0)
               {
                  return new DataElement(oFound[0]);
               }
               foreach (XmlElement oChild in ChildElements(oElement))
               {
                  oLevel.Enqueue(oChild);
               }
            }
         }
         return null;
      }

      /// <summary>The child elements of that name (a path "A/B" goes down), as DataElements.</summary>
      public IEnumerator FindChildElementsByName(string strName)
      {
         return Wrap(FindElements(strName));
      }

      /// <summary>The elements an XPath query relative to this element selects.</summary>
      public IEnumerator FindChildElementsByQuery(string strXPath)
      {
         List<XmlElement> oFound = new List<XmlElement>();
         if (m_oElement != null)
         {
            foreach (XmlNode oNode in m_oElement.SelectNodes(strXPath))
            {
               if (oNode is XmlElement)
               {
                  oFound.Add((XmlElement)oNode);
               }
            }
         }
         return Wrap(oFound);
      }

      /// <summary>All child elements, as DataElements.</summary>
      public IEnumerator GetChildElements()
      {
         return Wrap(m_oElement == null ? new List<XmlElement>() : ChildElements(m_oElement));
      }

      /// <summary>Removes this element from its parent.</summary>
      public void Delete()
      {
         if (m_oElement != null && m_oElement.ParentNode != null)
         {
            m_oElement.ParentNode.RemoveChild(m_oElement);
         }
      }

      /// <summary>A deep copy of this element in a document of its own.</summary>
      public DataElement CopyElement()
      {
         if (m_oElement == null)
         {
            return new DataElement();
         }
         XmlDocument oDocument = new XmlDocument();
         oDocument.XmlResolver = null;
         XmlElement oCopy = (XmlElement)oDocument.ImportNode(m_oElement, true);
         oDocument.AppendChild(oCopy);
         return new DataElement(oCopy);
      }

      #endregion

      #region Attributes

      private bool HasAttribute(string strName)
      {
         return m_oElement != null && m_oElement.HasAttribute(strName);
      }

      public string GetStringAttribute(string strName)
      {
         return GetStringAttribute(strName, "");
      }

      public string GetStringAttribute(string strName, string strDefault)
      {
         return HasAttribute(strName) ? m_oElement.GetAttribute(strName) : strDefault;
      }

      public int GetIntAttribute(string strName)
      {
         return GetIntAttribute(strName, 0);
      }

      public int GetIntAttribute(string strName, int nDefault)
      {
         int nValue;
         string strValue = GetStringAttribute(strName, null);
         if (strValue != null && int.TryParse(strValue.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out nValue))
         {
            return nValue;
         }
         return nDefault;
      }

      public bool GetBooleanAttribute(string strName)
      {
         return GetBooleanAttribute(strName, false);
      }

      /// <summary>"1"/"0" and "true"/"false" (any case) are read; anything else gives the default.</summary>
      public bool GetBooleanAttribute(string strName, bool bDefault)
      {
         string strValue = GetStringAttribute(strName, null);
         if (strValue == null)
         {
            return bDefault;
         }
         strValue = strValue.Trim();
         int nValue;
         if (int.TryParse(strValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out nValue))
         {
            return nValue != 0;
         }
         bool bValue;
         return bool.TryParse(strValue, out bValue) ? bValue : bDefault;
      }

      /// <summary>A date written in GetDateFormat() (UTC); the result is a UTC DateTime, MinValue when there is none.</summary>
      public DateTime GetDateAttribute(string strName)
      {
         DateTime dtmValue;
         string strValue = GetStringAttribute(strName, null);
         if (strValue != null && DateTime.TryParseExact(strValue.Trim(), cm_strDateFormat, CultureInfo.InvariantCulture,
            DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal, out dtmValue))
         {
            return dtmValue;
         }
         return DateTime.MinValue;
      }

      public void SetStringAttribute(string strName, string strValue)
      {
         m_oElement.SetAttribute(strName, strValue);
      }

      public void SetIntAttribute(string strName, int nValue)
      {
         m_oElement.SetAttribute(strName, nValue.ToString(CultureInfo.InvariantCulture));
      }

      /// <summary>Writes "1"/"0", or "true"/"false" where the attribute is already written so.</summary>
      public void SetBooleanAttribute(string strName, bool bValue)
      {
         bool bOld;
         if (bool.TryParse(GetStringAttribute(strName, "").Trim(), out bOld))
         {
            m_oElement.SetAttribute(strName, bValue.ToString().ToLowerInvariant());
         }
         else
         {
            m_oElement.SetAttribute(strName, bValue ? "1" : "0");
         }
      }

      #endregion

      #region Helpers

      /// <summary>Elements of a name or a path of names ("A/B") under this element.</summary>
      private List<XmlElement> FindElements(string strPath)
      {
         List<XmlElement> oLevel = new List<XmlElement>();
         if (m_oElement == null)
         {
            return oLevel;
         }
         oLevel.Add(m_oElement);
         foreach (string strName in strPath.Split(new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
         {
            List<XmlElement> oNext = new List<XmlElement>();
            foreach (XmlElement oParent in oLevel)
            {
               foreach (XmlElement oChild in ChildElements(oParent))
               {
                  if (oChild.Name == strName)
                  {
                     oNext.Add(oChild);
                  }
               }
            }
            oLevel = oNext;
         }
         return oLevel;
      }

      private static List<XmlElement> ChildElements(XmlElement oParent)
      {
         List<XmlElement> oChildren = new List<XmlElement>();
         foreach (XmlNode oNode in oParent.ChildNodes)
         {
            if (oNode is XmlElement)
            {
               oChildren.Add((XmlElement)oNode);
            }
         }
         return oChildren;
      }

      /// <summary>A snapshot: callers may delete elements while they walk it.</summary>
      private static IEnumerator Wrap(List<XmlElement> oElements)
      {
         List<DataElement> oList = new List<DataElement>(oElements.Count);
         foreach (XmlElement oElement in oElements)
         {
            oList.Add(new DataElement(oElement));
         }
         return oList.GetEnumerator();
      }

      #endregion
   }
}
