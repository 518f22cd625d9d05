Imports System.IO

''' <summary>
''' The program's log. Every line is flushed as it is written, so the log can be read while the
''' program runs.
''' </summary>
Public Class clsLogFile

    Private myWriter As StreamWriter

    ''' <summary>
    ''' Starts a new log, replacing any earlier file of the same name.
    ''' </summary>
    Public Sub OpenFile_ForWrite(ByVal LogFilename As String)
        CloseFile_ForWrite()
        myWriter = New StreamWriter(LogFilename, False)
        myWriter.AutoFlush = True
    End Sub

    Public Sub WriteHeader()
        WriteLine("=========================================================================")
        WriteLine(My.Application.Info.Title & VersionID())
        WriteLine("Started: " & DateTime.Now.ToString)
        WriteLine("=========================================================================")
    End Sub

    Public Sub WriteLine(ByVal LineText As String)
        If Not IsNothing(myWriter) Then myWriter.WriteLine(LineText)
    End Sub

    Public Sub WriteError(ByVal ErrorMessage As String, ByVal ClassName As String, ByVal RoutineName As String)
        WriteLine("!!! ERROR in " & ClassName & "." & RoutineName & ": " & ErrorMessage)
    End Sub

    Public Sub CloseFile_ForWrite()
        If IsNothing(myWriter) Then Exit Sub
        myWriter.Close()
        myWriter = Nothing
    End Sub

End Class
