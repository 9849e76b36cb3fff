Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices

''' <summary>
''' Opens a HID device by its device path through the Windows file API.
''' </summary>
Public Class FileIO

    Public Const FileShareRead As Int32 = 1
    Public Const FileShareWrite As Int32 = 2
    Public Const OpenExisting As Int32 = 3
    Public Const GENERIC_READ As UInt32 = &H80000000UI
    Public Const GENERIC_WRITE As UInt32 = &H40000000UI

    ''' <summary>
    ''' Returns an invalid handle when the path names no device that can be opened.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInt32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle
    End Function

End Class
