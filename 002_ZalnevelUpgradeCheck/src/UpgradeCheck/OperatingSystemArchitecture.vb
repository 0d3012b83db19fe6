' Works out whether Windows is 64-bit. An 8-byte pointer means a 64-bit process, which needs a
' 64-bit OS. Otherwise, a 32-bit process running under WOW64 also means a 64-bit OS.
Imports System.Runtime.InteropServices

Namespace UpgradeCheck
''' <summary>
''' Provides information about the operating system
''' </summary>
Public Class OperatingSystemArchitecture
    Private ReadOnly _is64BitProcess As Boolean
    Public ReadOnly Is64BitOperatingSystem As Boolean

    Private Declare Function IsWow64Process Lib "kernel32.dll" (<[In]> hProcess As IntPtr, ByRef wow64Process As Boolean) As Boolean

    Public Sub New()
        _is64BitProcess = (IntPtr.Size = 8)
        Is64BitOperatingSystem = (_is64BitProcess OrElse InternalCheckIsWow64())
    End Sub

    Private Function InternalCheckIsWow64() As Boolean
        Try
            Using p As Process = Process.GetCurrentProcess()
                Dim retVal As Boolean
                ' A failed call or any exception reports False, so the OS is then treated as
                ' 32-bit.
                If Not IsWow64Process(p.Handle, retVal) Then Return False
                Return retVal
            End Using
        Catch
            Return False
        End Try
    End Function
End Class
End Namespace
