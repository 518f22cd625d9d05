' Starts an external program or script file as a new process, optionally with a hidden window and
' optionally waiting for it to exit. RunScript returns True once the start succeeds and False when
' the file is missing or starting fails.
Imports System.IO
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports System.Windows
Imports System.Media
Public Class clsScriptFile : Implements IDisposable
    Public Function RunScript(ByVal Filename As String, ByVal ArgList As String, ByVal AsMinimized As Boolean, Optional ByVal WaitForCompletion As Boolean = False) As Boolean
        If Not File.Exists(Filename) Then Return False

        Try
            Dim startinfo As New ProcessStartInfo
            With startinfo
                .Arguments = ArgList
                .FileName = Filename
                If AsMinimized Then .WindowStyle = ProcessWindowStyle.Hidden
            End With
            ' Process.Start can return Nothing when it starts no new process; WaitForExit then
            ' throws, and the catch shows the message box and returns False.
            Dim pProcess As Process = Process.Start(startinfo)
            If WaitForCompletion Then pProcess.WaitForExit()
            Return True
        Catch ex As Exception
            MsgBox("RunScript exception: " & ex.Message)
            Return False
        End Try

    End Function
#Region "IDisposable Support"
    Private disposedValue As Boolean
    Public Sub New()
    End Sub
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
