Option Explicit On

Imports System.IO
Imports System.Xml
Imports Galtarix.IKdoLib
Imports Galtarix.RENLETEC.Configuration

''' <summary>
''' Exports the batch catalog's batch classes to BatchDB\Catalog\batchcat.xml in the server folder,
''' the file the ACI service hands to remote sites.
''' </summary>
Friend Class AcisXML

    ''' <summary>
    ''' Builds the whole document in memory first, so batchcat.xml is written only after every row
    ''' has been read, and it replaces any earlier file.
    ''' </summary>
    Public Sub SimpleExportCatalogToXml()
        Dim oDoc As New XmlDocument
        Dim oRoot As XmlElement = oDoc.AppendChild(oDoc.CreateElement("BatchCat"))
        Dim oIDs As XmlElement = oRoot.AppendChild(oDoc.CreateElement("BatchClassIDs"))

        Using oDatabase As New KdoDatabaseRtc
            oDatabase.Open()
            ' Only rows with PublishedBatchDefID 0 are exported, in BatchDefID order; with no such
            ' rows the file still holds an empty BatchClassIDs element.
            Dim oRs As KdoRecordset = oDatabase.OpenRecordset("SELECT BatchDefID, Name FROM BatchDef WHERE PublishedBatchDefID = 0 ORDER BY BatchDefID")
            Do While Not oRs.EOF
                Dim oID As XmlElement = oIDs.AppendChild(oDoc.CreateElement("BatchClassID"))
                oID.SetAttribute("BatchDefID", CStr(oRs.get_FieldValueLong("BatchDefID")))
                oID.SetAttribute("Name", oRs.get_FieldValueString("Name"))
                oRs.MoveNext()
            Loop
            oRs.Close()
        End Using

        Dim strFolder As String = Path.Combine(AscentInfo.ServerPath, Path.Combine("BatchDB", "Catalog"))
        ' CreateDirectory makes any missing BatchDB and Catalog folders and does nothing when they
        ' already exist, so Save can write on a new server folder.
        Directory.CreateDirectory(strFolder)
        oDoc.Save(Path.Combine(strFolder, "batchcat.xml"))
    End Sub

End Class
