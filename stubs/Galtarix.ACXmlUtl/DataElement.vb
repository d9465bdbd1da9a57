' Stand-in for Galtarix.ACXmlUtl.DataElement, the outside XML helper library: one element of an XML
' document, with the parameterised attribute properties that the Visual Basic callers use. A child
' looked for and not found comes back as an element whose IsNull is set; it reads as empty.

Public Class DataElement

    Private m_oElement As XmlElement

    Public Sub New()
    End Sub

    Private Sub New(ByVal oElement As XmlElement)
        m_oElement = oElement
    End Sub

    ''' <summary>Starts a new document whose root element has the given name.</summary>
    Public Sub InitElement(ByVal strName As String)
        Dim oDoc As New XmlDocument()
        m_oElement = oDoc.AppendChild(oDoc.CreateElement(strName))
    End Sub

    Public ReadOnly Property IsNull() As Boolean
        Get
            Return m_oElement Is Nothing
        End Get
    End Property

    ''' <summary>The element as XML text; setting it loads a new document and takes its root.</summary>
    Public Property XmlString() As String
        Get
            If m_oElement Is Nothing Then Return String.Empty
            Return m_oElement.OuterXml
        End Get
        Set(ByVal Value As String)
            Dim oDoc As New XmlDocument()
            oDoc.LoadXml(Value)
            m_oElement = oDoc.DocumentElement
        End Set
    End Property

    Public Property Text() As String
        Get
            If m_oElement Is Nothing Then Return String.Empty
            Return m_oElement.InnerText
        End Get
        Set(ByVal Value As String)
            Element.InnerText = Value
        End Set
    End Property

    Public Property StringAttribute(ByVal strName As String) As String
        Get
            Return GetStringAttribute(strName, String.Empty)
        End Get
        Set(ByVal Value As String)
            Element.SetAttribute(strName, If(Value, String.Empty))
        End Set
    End Property

    ''' <summary>Written as "1" or "0"; "1" and "true" read as True.</summary>
    Public Property BoolAttribute(ByVal strName As String) As Boolean
        Get
            Return GetBoolAttribute(strName, False)
        End Get
        Set(ByVal Value As Boolean)
            Element.SetAttribute(strName, If(Value, "1", "0"))
        End Set
    End Property

    ''' <summary>A missing or non-numeric attribute reads as 0.</summary>
    Public Property LongAttribute(ByVal strName As String) As Integer
        Get
            Dim nValue As Integer
            Integer.TryParse(GetStringAttribute(strName, String.Empty), nValue)
            Return nValue
        End Get
        Set(ByVal Value As Integer)
            Element.SetAttribute(strName, Value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property

    Public Function GetStringAttribute(ByVal strName As String, ByVal strDefault As String) As String
        If m_oElement Is Nothing OrElse Not m_oElement.HasAttribute(strName) Then Return strDefault
        Return m_oElement.GetAttribute(strName)
    End Function

    Public Function GetBoolAttribute(ByVal strName As String, ByVal bDefault As Boolean) As Boolean
        If m_oElement Is Nothing OrElse Not m_oElement.HasAttribute(strName) Then Return bDefault
        Dim strValue As String = m_oElement.GetAttribute(strName).Trim()
        Return strValue = "1" OrElse String.Equals(strValue, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The first element along a path of child names such as "Row/Columns".</summary>
    Public Function FindChildElementByName(ByVal strPath As String) As DataElement
        Dim oList As List(Of DataElement) = FindChildElementsByName(strPath)
        If oList.Count = 0 Then Return New DataElement()
        Return oList(0)
    End Function

    ''' <summary>Every element along a path of child names such as "Rows/Row", in document order.</summary>
    Public Function FindChildElementsByName(ByVal strPath As String) As List(Of DataElement)
        Dim oLevel As New List(Of XmlElement)
        If m_oElement IsNot Nothing Then oLevel.Add(m_oElement)
        For Each strName As String In strPath.Split("/"c)
            Dim oNext As New List(Of XmlElement)
            For Each oParent As XmlElement In oLevel
                For Each oNode As XmlNode In oParent.ChildNodes
                    If oNode.NodeType = XmlNodeType.Element AndAlso oNode.Name = strName Then oNext.Add(CType(oNode, XmlElement))
                Next
            Next
            oLevel = oNext
        Next
        Dim oResult As New List(Of DataElement)
        For Each oChild As XmlElement In oLevel
            oResult.Add(New DataElement(oChild))
        Next
        Return oResult
    End Function

    Public Function CreateChildElement(ByVal strName As String) As DataElement
        Return New DataElement(CType(Element.AppendChild(Element.OwnerDocument.CreateElement(strName)), XmlElement))
    End Function

    Private ReadOnly Property Element() As XmlElement
        Get
            If m_oElement Is Nothing Then Throw New InvalidOperationException("The element is null.")
            Return m_oElement
        End Get
    End Property

End Class
