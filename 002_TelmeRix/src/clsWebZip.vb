Imports Ionic.Zip

''' <summary>
''' Unpacks a downloaded State Kit zip.
''' </summary>
Public Class clsWebZip : Implements IDisposable

    ''' <summary>
    ''' Extracts every entry into the folder, overwriting files already there. Returns "" or the
    ''' error message.
    ''' </summary>
    Public Function UnZipFile(ByVal ZipFilename As String, ByVal TargetFolder As String) As String
        With myLog
            .WriteLine("")
            .WriteLine("Extracting: " & ZipFilename)
            .WriteLine(vbTab & "To -> " & TargetFolder)
        End With
        Try
            Using myZip As ZipFile = ZipFile.Read(ZipFilename)
                myZip.ExtractAll(TargetFolder, ExtractExistingFileAction.OverwriteSilently)
            End Using
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsWebZip", "UnZipFile")
            Return ex.Message
        End Try
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
