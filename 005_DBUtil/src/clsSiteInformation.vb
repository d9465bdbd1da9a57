' Keeps a site's ID, name and GUID across runs in a three-line Site.tmp file under the server
' path. The constructor loads the file when it exists. Save takes the siteid, sitename and
' siteguid switches from the command line and rewrites the file only when both ID and name are
' present. CleanUp deletes the file.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Galtarix.RENLETEC.Configuration

Friend Class clsSiteInformation

    Private m_nSiteID As Integer
    Private m_strSiteName As String
    Private m_strSiteGuid As String

    Public Sub Save()

        Dim rxSiteNameMatch As Match
        ' A quoted name may hold spaces, as in /sitename:"Main Office". An unquoted name stops at
        ' the first whitespace.
        rxSiteNameMatch = Regex.Match(Command(), _
            "[-/]sitename[:=](""(?<name>.*?)""|(?<name>\S*))", RegexOptions.IgnoreCase)

        Dim rxSiteIDMatch As Match
        rxSiteIDMatch = Regex.Match(Command(), _
            "[-/]siteid[:=]""?(?<id>\d+)""?", RegexOptions.IgnoreCase)

        If rxSiteIDMatch.Success AndAlso rxSiteNameMatch.Success Then
            m_nSiteID = CInt(rxSiteIDMatch.Groups("id").Value)
            m_strSiteName = rxSiteNameMatch.Groups("name").Value

            Dim rxSiteGuidMatch As Match
            rxSiteGuidMatch = Regex.Match(Command(), _
                "[-/]siteguid[:=]""?(?<guid>[0-9a-f\-]*)""?", RegexOptions.IgnoreCase)
            ' The GUID switch is optional. When it is absent, the group value is empty, so an
            ' empty third line is written.
            m_strSiteGuid = rxSiteGuidMatch.Groups("guid").Value

            Using w As New StreamWriter(Filename)
                w.WriteLine(m_nSiteID)
                w.WriteLine(m_strSiteName)
                w.WriteLine(m_strSiteGuid)
            End Using
        End If
    End Sub

    Sub New()

        If File.Exists(Filename) Then
            Using r As New System.IO.StreamReader(Filename)
                ' The lines are read back in the order Save writes them: ID, then name, then GUID.
                m_nSiteID = CInt(r.ReadLine())
                m_strSiteName = r.ReadLine()
                m_strSiteGuid = r.ReadLine()
            End Using
        End If

    End Sub

    Public ReadOnly Property SiteID() As Integer
        Get
            Return m_nSiteID
        End Get
    End Property

    Public ReadOnly Property SiteName() As String
        Get
            Return m_strSiteName
        End Get
    End Property

    Public ReadOnly Property SiteGuid() As String
        Get
            Return m_strSiteGuid
        End Get
    End Property

    Public Sub CleanUp()

        File.Delete(Filename)

    End Sub

    Private ReadOnly Property Filename() As String
        Get
            Return AscentInfo.ServerPath + "\Site.tmp"
        End Get
    End Property

End Class
