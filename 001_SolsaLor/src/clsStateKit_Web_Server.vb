' Keeps the file names of one version's kit and fetches its date file and zip, either from a web
' or FTP address or by copying from a LAN or local path. It then reads the kit's date and version
' from the downloaded date file. SetVersionYear must run first, because every other method reads
' the paths it stores in myClassData and the scripts it keeps in myOptions. DownloadStateKit wraps
' the fetch with optional scripts run through clsScriptFile. The date readers fall back to
' GetAlternateDate, which dates the copies already on disk, and progress and errors go to the
' shared myLog.
Imports System.IO

Public Class clsStateKit_Web_Server : Implements IDisposable

    Public Structure WebSettings
        Public VersionYear As Integer
        Public zipFilename As String
        Public dateFilename As String
        Public downloadPath As String
        Public downloadIni As String
        Public localDateFilename As String
        Public localZipFilename As String
        Public webZipFilename As String
        Public webDateFilename As String
    End Structure

    ''' <summary>
    ''' Holds the paths derived by SetVersionYear. WebServerSettings can also read or replace it as
    ''' a whole.
    ''' </summary>
    Private myClassData As WebSettings
    Private myOptions As clsAppOptions.VersionOptions

    Public Sub SetVersionYear(ByVal versionOptions As clsAppOptions.VersionOptions)
        myOptions = versionOptions
        With myClassData
            .VersionYear = versionOptions.VersionYear
            .downloadPath = Path.Combine(myGlobalOptions.DownloadsFolder, versionOptions.StateKitFolder_Download)
            .downloadIni = versionOptions.StateKitIni_Download
            .webZipFilename = versionOptions.StateKit_SourceZIP
            .webDateFilename = versionOptions.StateKit_DateFile
            ' Keeps only the last segment of each source name as the local file name, turning
            ' backslashes into slashes first so either separator works. For example,
            ' kits\2020\Kit.zip gives zipFilename Kit.zip and a localZipFilename of Kit.zip inside
            ' downloadPath. The local date file name is taken from the options as it is.
            Dim filepartsZ() As String = Split(Replace(.webZipFilename, "\", "/"), "/")
            Dim filepartsD() As String = Split(Replace(.webDateFilename, "\", "/"), "/")

            .zipFilename = filepartsZ(UBound(filepartsZ))
            .dateFilename = filepartsD(UBound(filepartsD))
            .localDateFilename = versionOptions.StateKit_DateFile_Download
            .localZipFilename = Path.Combine(.downloadPath, .zipFilename)

        End With

    End Sub

    ''' <summary>
    ''' Fetches the version's date file to its local name, replacing an older copy. Returns "" or
    ''' the error message.
    ''' </summary>
    Public Function DownloadDateFile() As String
        ' The delete is needed for LAN sources, because File.Copy in CopyStateKitFromServer does
        ' not overwrite. It also means a failed fetch leaves no old date file, so the readers then
        ' use the alternate date.
        If File.Exists(myClassData.localDateFilename) Then File.Delete(myClassData.localDateFilename)
        Return FetchFile(myClassData.webDateFilename, myClassData.localDateFilename)
    End Function

    ''' <summary>
    ''' Fetches the kit zip into the download folder, with the version's before and after download
    ''' scripts run around it. Returns "" or the error message.
    ''' </summary>
    Public Function DownloadStateKit() As String
        ' The pre script runs whenever its file exists, and RunScript waits for it to exit, so it
        ' finishes before the fetch starts. The post script runs only after a fetch that returned
        ' "".
        RunDownloadScript(myOptions.ScriptToRunBeforeDownload, "Running Pre Download Script")
        Dim errString As String = FetchFile(myClassData.webZipFilename, myClassData.localZipFilename)
        If errString.Length = 0 Then RunDownloadScript(myOptions.ScriptToRunAfterDownload, "Running Post Download Script")
        Return errString
    End Function

    Private Sub RunDownloadScript(ByVal ScriptFilename As String, ByVal Title As String)
        ' A missing or empty script name is skipped silently. RunScript's result is not checked,
        ' so a script failure does not stop the download.
        If Not File.Exists(ScriptFilename) Then Exit Sub
        With myLog
            .WriteLine("")
            .WriteLine(Title)
            .WriteLine(ScriptFilename)
        End With
        Using myScript As New clsScriptFile
            myScript.RunScript(ScriptFilename, "", False, True)
        End Using
    End Sub

    ''' <summary>
    ''' An http(s) or ftp source is fetched over the web; a LAN or local path is copied.
    ''' </summary>
    Private Function FetchFile(ByVal WebPath As String, ByVal LocalPath As String) As String
        Dim myType As clsFilesAndFolders.PathType
        Using myFiles As New clsFilesAndFolders
            myType = myFiles.GetPathType(WebPath)
        End Using
        ' Every path type other than HTTP and FTP, including any that clsFilesAndFolders cannot
        ' classify, is treated as a file path and copied.
        If myType <> clsFilesAndFolders.PathType.HTTP And myType <> clsFilesAndFolders.PathType.FTP Then
            Return CopyStateKitFromServer(WebPath, LocalPath)
        End If
        With myLog
            .WriteLine("")
            .WriteLine(Chr(9) & "Downloading file:")
            .WriteLine(Chr(9) & Chr(9) & "From  -> " & WebPath)
            .WriteLine(Chr(9) & Chr(9) & "To    -> " & LocalPath)
        End With
        Try
            ' CreateDirectory makes every missing folder in the local path and does nothing for
            ' folders that exist. DownloadFile then overwrites any file already at LocalPath.
            Directory.CreateDirectory(Path.GetDirectoryName(LocalPath))
            Using myClient As New Net.WebClient
                myClient.DownloadFile(WebPath, LocalPath)
            End Using
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsStateKit-Web-Server", "FetchFile")
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' zipVersion and statusVersion both take the date file's VERSION: the first is compared with
    ''' the deployed kit, the second is shown in the list.
    ''' </summary>
    Public Sub GetDateAndVersion(ByRef zipDate As Date, ByRef zipVersion As String, ByRef statusVersion As String)

        With myLog
            .WriteLine("")
            .WriteLine("------------------------------------------------------")
            .WriteLine("Reading date file:")
        End With

        ' The outputs are preset so that a missing file or a failed read still returns the
        ' alternate date and empty versions.
        zipDate = GetAlternateDate()
        zipVersion = ""
        statusVersion = ""

        If Not File.Exists(myClassData.localDateFilename) Then
            myLog.WriteLine(Chr(9) & "-> Local Date file not found - using alternate date")
        Else
            Try

                Using myini As New clsIniFile
                    ' Reads the DATE and VERSION keys of the DATE_VERSION section, falling back to
                    ' DATE_MIN and "----" when a key is absent.
                    Dim DateString As String = myini.GetINIString(myClassData.localDateFilename, _
                                                                  "DATE_VERSION", "DATE", DATE_MIN)
                    zipVersion = myini.GetINIString(myClassData.localDateFilename, "DATE_VERSION", _
                                                    "VERSION", "----")
                    statusVersion = zipVersion

                    With myLog
                        .WriteLine(Chr(9) & "From  -> " & myClassData.localDateFilename)
                        .WriteLine(Chr(9) & "Date Value -> " & DateString)
                        .WriteLine(Chr(9) & "Version Value -> " & zipVersion)
                    End With

                    ' Parsed last, so if CDate fails, zipDate keeps the alternate date while both
                    ' versions keep the text already read.
                    zipDate = CDate(DateString)

                End Using

            Catch ex As Exception
                myLog.WriteError(ex.Message, "", "GetDateAndVersion")
            End Try

        End If
        With myLog
            .WriteLine("Reading Complete")
            .WriteLine("------------------------------------------------------")
        End With

    End Sub

    Public Function GetDate() As Date

        With myLog
            .WriteLine("")
            .WriteLine("------------------------------------------------------")
            .WriteLine("Reading date file:")
        End With

        Dim myDate As Date
        myDate = GetAlternateDate()

        If Not File.Exists(myClassData.localDateFilename) Then
            myLog.WriteLine(Chr(9) & "-> Local Date file not found - using alternate date")
        Else

            Try
                ' Unlike GetDateAndVersion, this takes only the first line of the date file as the
                ' date and parses it with CDate under the current culture's rules.
                Dim sr As New IO.StreamReader(myClassData.localDateFilename)
                Dim myString As String = sr.ReadLine()
                sr.Close()
                With myLog
                    .WriteLine(Chr(9) & "From  -> " & myClassData.localDateFilename)
                    .WriteLine(Chr(9) & "Value -> " & myString)
                End With
                myDate = CDate(myString)
            Catch ex As Exception
                myLog.WriteError(ex.Message, "", "GetDate")
            End Try

        End If
        With myLog
            .WriteLine("Reading Complete")
            .WriteLine("------------------------------------------------------")
        End With
        Return myDate


    End Function

    ''' <summary>
    ''' Checks, in order, the last write time of the download ini, then that of the local zip, then
    ''' the creation time of a Stnd folder in downloadPath. Select Case True takes the first one
    ''' that exists, and .Date drops the time. If none exists, or reading one throws, DATE_MIN is
    ''' kept.
    ''' </summary>
    Private Function GetAlternateDate() As Date
        Dim alternateDate As Date = CDate(DATE_MIN)
        myLog.WriteLine(Chr(9) & "-> Checking alternate date")

        Try
            Select Case True
                Case File.Exists(myClassData.downloadIni)
                    alternateDate = FileDateTime(myClassData.downloadIni).Date
                Case File.Exists(myClassData.localZipFilename)
                    alternateDate = FileDateTime(myClassData.localZipFilename).Date
                Case Directory.Exists(Path.Combine(myClassData.downloadPath, "Stnd"))
                    alternateDate = Directory.GetCreationTime(Path.Combine(myClassData.downloadPath, "Stnd")).Date
            End Select
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsWeb-Server", "GetAlternateDate")
        End Try
        myLog.WriteLine(Chr(9) & "-> Alternate Date: " & alternateDate.ToShortDateString)

        Return alternateDate

    End Function

    Public Function CopyStateKitFromServer(ByVal WebPath As String, ByVal LocalPath As String) As String

        Dim errString As String = ""

        With myLog
            .WriteLine("")
            .WriteLine(Chr(9) & "Copying file:")
            .WriteLine(Chr(9) & Chr(9) & "From  -> " & WebPath)
            .WriteLine(Chr(9) & Chr(9) & "To    -> " & LocalPath)
            .WriteLine(Chr(9) & Chr(9) & "Start -> " & DateTime.Now.ToLongTimeString)
        End With

        Try
            ' A missing source returns from inside the Try without writing an error log entry.
            If Not File.Exists(WebPath) Then
                Return "StateKit Zip file not found on LAN"
            End If
            Dim myFolder As String = Directory.GetParent(LocalPath).ToString
            If Not Directory.Exists(myFolder) Then
                Directory.CreateDirectory(myFolder)
            End If
            ' Without overwrite, File.Copy throws if LocalPath exists, and that message is
            ' returned.
            File.Copy(WebPath, LocalPath)
            errString = ""
        Catch ex As Exception
            errString = ex.Message
            myLog.WriteError(errString, "clsStateKit-Web-Server", "CopyStateKitFromServer")
        End Try

        Return errString

    End Function

    ''' <summary>
    ''' WebSettings is a structure, so Get returns a copy. Changing a field of that copy has no
    ''' effect until the whole value is assigned back.
    ''' </summary>
    Public Property WebServerSettings As WebSettings
        Get
            Return myClassData
        End Get
        Set(value As WebSettings)
            myClassData = value
        End Set
    End Property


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
