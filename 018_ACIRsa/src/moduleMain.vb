' Declares the constants and user32 imports needed to walk the window list, read window titles,
' show windows and detect minimised windows, along with a public Boolean flag.
Imports System.Runtime.InteropServices

Module moduleMain
    'needed for RSO Window detection
    Public g_bFromCommandLine As Boolean
    ''' <summary>
    ''' GetWindow relationship codes: first or last sibling, next or previous in Z order, owner, and
    ''' first child.
    ''' </summary>
    Const GW_HWNDFIRST As Short = 0
    Const GW_HWNDLAST As Short = 1
    Const GW_HWNDNEXT As Short = 2
    Const GW_HWNDPREV As Short = 3
    Const GW_OWNER As Short = 4
    Const GW_CHILD As Short = 5
    Const GW_MAX As Short = 5
    ''' <summary>
    ''' ShowWindow commands. Some codes share a value, for example SW_SHOWMAXIMIZED and SW_MAXIMIZE
    ''' are both 3.
    ''' </summary>
    Const SW_HIDE As Short = 0
    Const SW_SHOWNORMAL As Short = 1
    Const SW_SHOWMINIMIZED As Short = 2
    Const SW_SHOWMAXIMIZED As Short = 3
    Const SW_MAXIMIZE As Short = 3
    Const SW_SHOWNOACTIVATE As Short = 4
    Const SW_SHOW As Short = 5
    Const SW_MINIMIZE As Short = 6
    Const SW_SHOWMINNOACTIVE As Short = 7
    Const SW_SHOWNA As Short = 8
    Const SW_RESTORE As Short = 9
    Const SW_SHOWDEFAULT As Short = 10
    Const SW_MAX As Short = 10
    ''' <summary>
    ''' These imports pass window handles as Integer.
    ''' </summary>
    Private Declare Function GetWindow Lib "User32" (ByVal hwnd As Integer, ByVal wCmd As Integer) As Integer
    Private Declare Function ShowWindow Lib "User32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    ''' <summary>
    ''' The ANSI alias writes into the passed String, so it must already hold at least cch
    ''' characters.
    ''' </summary>
    Private Declare Function GetWindowText Lib "User32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    ''' <summary>
    ''' Unlike the Declare imports above, this takes an IntPtr handle.
    ''' </summary>
    <DllImport("user32", EntryPoint:="IsIconic")> _
    Private Function IsIconic(ByVal hwnd As IntPtr) As Boolean
    End Function
End Module
