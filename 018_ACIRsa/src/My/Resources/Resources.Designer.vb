Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ACIRsa.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Remote Synchronization Agent.
        '''</summary>
        Friend ReadOnly Property ApplicationName() As String
            Get
                Return ResourceManager.GetString("ApplicationName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to at.
        '''</summary>
        Friend ReadOnly Property At() As String
            Get
                Return ResourceManager.GetString("At", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to RSA: Batch processing....
        '''</summary>
        Friend ReadOnly Property BatchProcessing() As String
            Get
                Return ResourceManager.GetString("BatchProcessing", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to RSA will not close whie batches are being processed.  Would you like to continue?.
        '''</summary>
        Friend ReadOnly Property CannotClose() As String
            Get
                Return ResourceManager.GetString("CannotClose", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to RSA: Checking status....
        '''</summary>
        Friend ReadOnly Property CheckingStatus() As String
            Get
                Return ResourceManager.GetString("CheckingStatus", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Check online sites on close.
        '''</summary>
        Friend ReadOnly Property CheckOnClose() As String
            Get
                Return ResourceManager.GetString("CheckOnClose", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property DCTray2() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("DCTray2", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Done.
        '''</summary>
        Friend ReadOnly Property Done() As String
            Get
                Return ResourceManager.GetString("Done", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Downloading Batches....
        '''</summary>
        Friend ReadOnly Property DownloadingBatches() As String
            Get
                Return ResourceManager.GetString("DownloadingBatches", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property fmt11_1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("fmt11_1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to RSA: Getting classes....
        '''</summary>
        Friend ReadOnly Property GettingClasses() As String
            Get
                Return ResourceManager.GetString("GettingClasses", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to In Process.
        '''</summary>
        Friend ReadOnly Property InProcess() As String
            Get
                Return ResourceManager.GetString("InProcess", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to in.
        '''</summary>
        Friend ReadOnly Property InString() As String
            Get
                Return ResourceManager.GetString("InString", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Mins.
        '''</summary>
        Friend ReadOnly Property Mins() As String
            Get
                Return ResourceManager.GetString("Mins", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Must be administrator to install the Service.
        '''</summary>
        Friend ReadOnly Property MustBeAdministrator() As String
            Get
                Return ResourceManager.GetString("MustBeAdministrator", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Next poll:.
        '''</summary>
        Friend ReadOnly Property NextPoll() As String
            Get
                Return ResourceManager.GetString("NextPoll", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;None&gt;.
        '''</summary>
        Friend ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to No Poll.
        '''</summary>
        Friend ReadOnly Property NoPoll() As String
            Get
                Return ResourceManager.GetString("NoPoll", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;&lt; RSA &gt;&gt;.
        '''</summary>
        Friend ReadOnly Property Rsa() As String
            Get
                Return ResourceManager.GetString("Rsa", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ACIS Remote Synchronization Agent.
        '''</summary>
        Friend ReadOnly Property RsaNoUI() As String
            Get
                Return ResourceManager.GetString("RsaNoUI", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Sending Batches....
        '''</summary>
        Friend ReadOnly Property SendingBatches() As String
            Get
                Return ResourceManager.GetString("SendingBatches", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Status check in {0} seconds.
        '''</summary>
        Friend ReadOnly Property StatCheckInSeconds() As String
            Get
                Return ResourceManager.GetString("StatCheckInSeconds", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to An unexpected error occurred in .
        '''</summary>
        Friend ReadOnly Property UnexpectedErrorIn() As String
            Get
                Return ResourceManager.GetString("UnexpectedErrorIn", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Version.
        '''</summary>
        Friend ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
