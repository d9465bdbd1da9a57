Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The plug-in's strings, read from My/Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("DbValPlugin.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Private Function GetString(ByVal name As String) As String
            Return ResourceManager.GetString(name, resourceCulture)
        End Function

        Friend ReadOnly Property strCannotExtractTableName() As String
            Get
                Return GetString("strCannotExtractTableName")
            End Get
        End Property

        Friend ReadOnly Property strColumnNotFound() As String
            Get
                Return GetString("strColumnNotFound")
            End Get
        End Property

        Friend ReadOnly Property strDatabaseValidation() As String
            Get
                Return GetString("strDatabaseValidation")
            End Get
        End Property

        Friend ReadOnly Property strDisplayOnly() As String
            Get
                Return GetString("strDisplayOnly")
            End Get
        End Property

        Friend ReadOnly Property strIndexFieldNotFound() As String
            Get
                Return GetString("strIndexFieldNotFound")
            End Get
        End Property

        Friend ReadOnly Property strIndexFieldToAutoFill() As String
            Get
                Return GetString("strIndexFieldToAutoFill")
            End Get
        End Property

        Friend ReadOnly Property strLookupFailure() As String
            Get
                Return GetString("strLookupFailure")
            End Get
        End Property

        Friend ReadOnly Property strMissingColumn() As String
            Get
                Return GetString("strMissingColumn")
            End Get
        End Property

        Friend ReadOnly Property strMissingIndexField() As String
            Get
                Return GetString("strMissingIndexField")
            End Get
        End Property

        Friend ReadOnly Property strMultipleMatch() As String
            Get
                Return GetString("strMultipleMatch")
            End Get
        End Property

        Friend ReadOnly Property strNoMatch() As String
            Get
                Return GetString("strNoMatch")
            End Get
        End Property

        Friend ReadOnly Property strTableNotInDatabase() As String
            Get
                Return GetString("strTableNotInDatabase")
            End Get
        End Property

        Friend ReadOnly Property strUnableToConnect() As String
            Get
                Return GetString("strUnableToConnect")
            End Get
        End Property

        Friend ReadOnly Property strUserCancel() As String
            Get
                Return GetString("strUserCancel")
            End Get
        End Property

        Friend ReadOnly Property strUsername() As String
            Get
                Return GetString("strUsername")
            End Get
        End Property

    End Module

End Namespace
