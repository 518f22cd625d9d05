' Tests whether the current Windows identity is in the built-in Administrators role, returning
' False on any exception. It also starts a file through the shell's runas verb so Windows asks to
' run it elevated, optionally waiting for it to exit.
Imports System.Security.Principal

Public Class clsWindowsSecurity

    Public Function MakeUserAdmin() As Boolean
        Try
            Dim CurUser As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim myPrincipal As New WindowsPrincipal(CurUser)
            Return myPrincipal.IsInRole(WindowsBuiltInRole.Administrator)

        Catch ue As UnauthorizedAccessException
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Sub RunAsAdmin(ByVal strFileName As String, ByVal WaitForCompletion As Boolean)
        Dim proc As New Process()

        proc.StartInfo.FileName = strFileName
        proc.StartInfo.UseShellExecute = True
        proc.StartInfo.Verb = "runas"

        ' If the user declines the elevation prompt, Start throws and the exception reaches the
        ' caller.
        proc.Start()

        If WaitForCompletion Then proc.WaitForExit()
        proc = Nothing
    End Sub


End Class
