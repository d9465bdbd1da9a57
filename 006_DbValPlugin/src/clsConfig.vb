Imports Galtarix.ACConfiguration
Imports Galtarix.ACXmlUtl

''' <summary>
''' Provide functionality for interacting with the XML file
'''    for a given configuration.
''' </summary>
Friend Class clsConfig

Private m_bInitialized As Boolean
Private m_strConfigXml As String

''' <summary>ConfigXml is a string that contains all of the configuration
''' information as XML.</summary>
Public ReadOnly Property ConfigXml As String
    Get
        ' The first read of this property does the configuration read; later reads return the
        ' cached string.
        Me.InitFromConfig()
        Return Me.m_strConfigXml
    End Get
End Property

' Initializes the config XML string from the current solution's default
' configuration.  Only really need to do this once per instance.
Private Sub InitFromConfig()
' After the first successful read, changes to the configuration are not seen by this
' instance.
If m_bInitialized = True Then
' We already have the default Config and have read the config XML
Return
    End If

    ' Create the config class we're going to use to get our config
    Dim cfg As New ACConfig()   

' Initialize this config object.  ACConfig.Initialize takes two
' parameters, the first is the solution name, the second is the name
' of a config file within the solution.  Passing in an empty
' string for the config file name will use the default configuration
' file.
    cfg.Initialize(String.Empty, String.Empty)

    Dim xmlDoc As New DataElement

' Get the config XML string
xmlDoc.XmlString = cfg.Read()
    ' The flag is set only after the read completes, so if the read throws, the next access
    ' tries again.
    m_strConfigXml = xmlDoc.XmlString

    ' We've now completed initializing the config, don't do it again
m_bInitialized = True
End Sub


Public Sub New()

End Sub
End Class
