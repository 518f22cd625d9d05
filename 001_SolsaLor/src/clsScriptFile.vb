Public Class clsScriptFile : Implements IDisposable

    ''' <summary>
    ''' Returns True once the process starts, not when it succeeds; the exit code is never read. A
    ''' missing file returns False without a message.
    ''' </summary>
    Public Function RunScript(ByVal Filename As String, ByVal ArgList As String, _
                              ByVal AsMinimized As Boolean, _
                              Optional WaitForCompletion As Boolean = False) As Boolean

        If Not IO.File.Exists(Filename) Then Return False
        Try
            Dim StartInfo As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo
            With StartInfo
                .Arguments = ArgList
                .FileName = Filename
                ' AsMinimized selects a hidden window, not a minimized one.
                If AsMinimized Then .WindowStyle = ProcessWindowStyle.Hidden

            End With
            Dim MyProcess As Process = Process.Start(StartInfo)
            If WaitForCompletion Then MyProcess.WaitForExit()
            Return True
        Catch ex As Exception
            ' The modal box blocks the caller until it is dismissed.
            MsgBox("RunScript exception: " & ex.Message)
            Return False
        End Try

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region
End Class
