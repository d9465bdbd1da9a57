' Owns one block of zero-filled memory from the Win32 local heap, allocated in the constructor and
' freed by Dispose. Callers hand its raw address to native code through ToIntPtr or ToInt32, and
' the address is no longer valid once the object is disposed.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices

Public Class Memory
    Implements IDisposable
    Const LMEM_FIXED As Integer = &H0
    Const LMEM_ZEROINIT As Integer = &H40
    ''' <summary>
    ''' Fixed memory cannot move, so the returned handle is the pointer itself; 0x0 Or 0x40 gives
    ''' 0x40.
    ''' </summary>
    Const LPTR As Integer = (LMEM_FIXED Or LMEM_ZEROINIT)

    Private hLocal As IntPtr

    Public Sub New(ByVal cb As Integer)
        ' If the allocation fails, hLocal stays IntPtr.Zero.
        hLocal = Memory.LocalAlloc(LPTR, cb)
    End Sub

    <DllImport("kernel32", SetLastError:=True)> _
    Private Overloads Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
    End Function

    <DllImport("kernel32", SetLastError:=True)> _
    Private Overloads Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
    End Function

    Public Function ToIntPtr() As IntPtr
        Return hLocal
    End Function

    Public Function ToInt32() As Integer
        ' In a 64-bit process this throws OverflowException when the address is outside the Int32
        ' range.
        Return hLocal.ToInt32()
    End Function

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If hLocal <> IntPtr.Zero Then
            Memory.LocalFree(hLocal)
            ' Zeroing the handle makes a second Dispose call do nothing.
            hLocal = IntPtr.Zero
        End If
    End Sub

    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
