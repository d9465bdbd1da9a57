' Sets up the Windows Forms application framework for the utility: a single-instance app with
' frmMain as its main form, and a splash screen that is skipped for command-line maintenance
' switches. OnStartup runs the startup sequence. It either performs a one-shot action chosen by a
' switch and returns False so no main form appears, or logs the user on and returns True. The
' shared global g_oACBoost is created during startup and cleaned up in OnShutdown. The splash form
' field is released by CloseSplashScreen.
Option Strict On
Option Explicit On 

Imports Galtarix.ACSBST
Imports Galtarix.IKdoLib
Imports Galtarix.AscentCapture.UserInterface

Namespace My
Partial Friend Class MyApplication

    Public Sub New()
        MyBase.New(Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        ' A second launch is routed to the running instance instead of starting another process.
        Me.IsSingleInstance = True
        Me.EnableVisualStyles = True
        Me.SaveMySettingsOnExit = True
        ' The process ends when frmMain closes, even if other forms are still open.
        Me.ShutdownStyle = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = My.Forms.frmMain
    End Sub

    '******************************************************************************
    ' Member:  OnCreateSplashScreen
    '
    ' Abstract:  Show the splash screen
    ' 
    '******************************************************************************
    Protected Overrides Sub OnCreateSplashScreen()

        ' Each switch may start with - or / and is matched case-insensitively anywhere in the
        ' command line. Without word boundaries, /unpatch also covers /unpatchAll and
        ' /unpatchLatest, and /patch also covers /PatchCOD1292. None of these runs reaches the
        ' main form, so none of them shows a splash.
        If Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]nologo", Text.RegularExpressions.RegexOptions.IgnoreCase) And _
            Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]install", Text.RegularExpressions.RegexOptions.IgnoreCase) And _
            Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]sb", Text.RegularExpressions.RegexOptions.IgnoreCase) And _
            Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]patch", Text.RegularExpressions.RegexOptions.IgnoreCase) And _
            Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]unpatch", Text.RegularExpressions.RegexOptions.IgnoreCase) And _
            Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]tryexclusive", Text.RegularExpressions.RegexOptions.IgnoreCase) And _
            Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]localizationid", Text.RegularExpressions.RegexOptions.IgnoreCase) Then

            m_oSplashForm = New Galtarix.AscentCapture.UserInterface.SplashForm
            ' Auto close is off, so the splash stays until CloseSplashScreen is called; OnStartup
            ' calls it when startup fails.
            m_oSplashForm.EnableAutoClose = False
            m_oSplashForm.Show()

        End If

    End Sub

    '******************************************************************************
    ' Member:  CloseSplashScreen
    '
    ' Abstract:  Close the splash screen
    ' 
    '******************************************************************************
    Public Sub CloseSplashScreen()

        If m_oSplashForm IsNot Nothing Then
            m_oSplashForm.Close()
            ' Clearing the field makes a later call do nothing.
            m_oSplashForm = Nothing
        End If

    End Sub

    '******************************************************************************
    ' Member:  OnShutdown
    '
    ' Abstract:  This is the last thing called before this app terminates
    ' 
    '******************************************************************************
    Protected Overrides Sub OnShutdown()
        MyBase.OnShutdown()

        ' g_oACBoost is only assigned once startup gets past the install check, so it can still be
        ' Nothing here.
        If Not g_oACBoost Is Nothing Then
            g_oACBoost.Cleanup()
        End If

    End Sub

    '******************************************************************************
    ' Member:  OnStartup
    '
    ' Abstract: Logon and set up the user and privileges
    '
    ' Return Value: True for success, false for failure
    '
    ' Revisions:
    '      06/05/09   No need to do full startup if exiting because of error during startup.
    '******************************************************************************
    Protected Overrides Function OnStartup(ByVal eventArgs As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean

        ' A False result cancels the application before the main form is shown, so the splash must
        ' be closed here or it would stay on screen.
        OnStartup = MyClass.OnStartupInternal(eventArgs)

        If Not OnStartup Then
            MyClass.CloseSplashScreen()
        End If

    End Function

    Private Function OnStartupInternal(ByVal eventArgs As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean
        Dim bLoggedOn As Boolean
        Dim sAppTempDir As String

        ' An exact /unpatch switch ends startup at once. /unpatchAll and /unpatchLatest fail the
        ' \b test because a letter follows "unpatch", so they go on to their own branches below.
        If Not MyBase.OnStartup(eventArgs) Then
            Return False
        ElseIf Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]unpatch\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            Return False
        End If

        bLoggedOn = False

        ' When CommandLineInstall reports that it handled the run, a collection, a wait for
        ' finalizers and a second collection let objects released by finalizers be reclaimed
        ' before the app exits.
        If CommandLineInstall() Then
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.Collect()

            Return False
        End If

        ' Created before the switch branches so that every maintenance action and the normal logon
        ' path can use it.
        g_oACBoost = New CBstClass
        g_oACBoost.Init("<ACSBST_INIT_KEY>")

        ' Maintenance switches are honoured only when the capture directory is found. Otherwise
        ' they fall through to the normal path, which reports the product as not installed unless
        ' VerifyConnection ends startup first.
        If FindCaptureDirectory() Then

            ' Branches are tested in order and the first match wins; each one returns False so the
            ' app exits after its action. With /workstation the database patch is skipped, but the
            ' local templates are still deleted.
            If Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]patch\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                If Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]workstation\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    PatchDatabases()
                End If
                DeleteLocalPubTypeTemplates()
                OnStartupInternal = False
                Return OnStartupInternal
            ElseIf Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]unpatchAll\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                If Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]workstation", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    UnPatchDatabases(DorvolinServicePackNum.sp0)
                End If
                OnStartupInternal = False
                Return OnStartupInternal
            ElseIf Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]unpatchLatest\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                If Not Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]workstation", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    ' c_nLatestServicePack is cast to the service pack enum, while /unpatchAll
                    ' passes sp0.
                    UnPatchDatabases(CType(c_nLatestServicePack, DorvolinServicePackNum))
                End If
                OnStartupInternal = False
                Return OnStartupInternal
            ElseIf Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]unpatch\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                OnStartupInternal = False
                Return OnStartupInternal
            ElseIf Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]tryexclusive\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                TryExclusiveDatabaseConnection()
                OnStartupInternal = False
                Return OnStartupInternal
            ElseIf Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]localizationid\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                LocalizationID()
                OnStartupInternal = False
                Return OnStartupInternal
            ElseIf Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]PatchCOD1292\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                ' The action runs only if the user answers Yes, and startup ends with False either
                ' way. DefaultDesktopOnly lets the box appear although no main form exists yet.
                If DialogResult.Yes = MessageBox.Show(My.Resources.Resources.PatchCOD1292Warning, frmMain.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False) Then
                    PatchCOD1292()
                End If
                OnStartupInternal = False
                Return OnStartupInternal
            ElseIf Text.RegularExpressions.Regex.IsMatch(Microsoft.VisualBasic.Command(), "[-/]UnPatchCOD1292\b", Text.RegularExpressions.RegexOptions.IgnoreCase) Then

                If DialogResult.Yes = MessageBox.Show(My.Resources.Resources.PatchCOD1292Warning, frmMain.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly, False) Then
                    UnPatchCOD1292()
                End If
                OnStartupInternal = False
                Return OnStartupInternal
            End If

        End If

        ' A True result here ends startup without logging on.
        If frmMain.VerifyConnection() Then
            OnStartupInternal = False
            Return OnStartupInternal
        End If

        ' The login result is acted on only after the install check, so a missing capture
        ' directory is reported even when logon failed.
        bLoggedOn = UserLogin()

        If FindCaptureDirectory() Then
            ' The schema dump happens only when SupportTab is set, and before a failed login stops
            ' startup.
            If frmMain.SupportTab Then
                DumpSchema()
            End If
        Else
            ShowMsgBox(My.Resources.Resources.NotInstalled, MsgBoxStyle.Exclamation)
            OnStartupInternal = False
            Return OnStartupInternal
        End If

        If Not bLoggedOn Then
            OnStartupInternal = False
            Return OnStartupInternal
        End If

        ' True lets the framework go on to create and show frmMain.
        OnStartupInternal = True

    End Function
    Private m_oSplashForm As SplashForm

End Class
End Namespace
