Imports System.Collections.Concurrent
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' What every test shares: a Windows-like session under the scratch folder TEST_ROOT, whose web
''' folder the run script serves on 127.0.0.1, the Civil 3D stand-in registered, one UI thread for
''' the program's window, and the message boxes the program shows, recorded and closed.
''' </summary>
Public Module TestHost
    Public Const PORT As Integer = 8766
    Public ReadOnly Root As String = Environment.GetEnvironmentVariable("TEST_ROOT")
    Public ReadOnly ExeFolder As String = Path.GetDirectoryName(GetType(frmMain).Assembly.Location)
    Public ReadOnly Stubs As String = FindStubs(ExeFolder)
    Public ReadOnly Boxes As New List(Of String)
    Private ReadOnly Jobs As New BlockingCollection(Of Action)

    Private Function FindStubs(ByVal Folder As String) As String
        Do Until Directory.Exists(Path.Combine(Folder, "stubs"))
            Folder = Path.GetDirectoryName(Folder)
        Loop
        Return Path.Combine(Folder, "stubs")
    End Function

    Public Function Scratch(ByVal RelativePath As String) As String
        Return Path.Combine(Root, RelativePath)
    End Function

    Public Function LogText() As String
        Return File.ReadAllText(Scratch("TEMP/MELVARIA/MELVARIA State Kit Updater/MELVARIA State Kit Updater.log"))
    End Function

    Public Function StandInLog() As String
        Dim sFile As String = Scratch("TEMP/stand-ins.log")
        Return If(File.Exists(sFile), File.ReadAllText(sFile), "")
    End Function

    ''' <summary>
    ''' A fresh session: empty folders, the sample kit and date file on the web host, and the
    ''' settings ini beside the exe with these extra lines in its global and 2022 sections.
    ''' </summary>
    Public Sub NewSession(Optional ByVal GlobalLines As String = "", Optional ByVal Lines2022 As String = "")
        For Each Folder As String In Directory.GetDirectories(Root).Where(Function(f) Path.GetFileName(f) <> "home")
            Directory.Delete(Folder, True)
        Next
        For Each sName As String In {"TEMP", "APPDATA", "LOCALAPPDATA", "ProgramData", "USERPROFILE"}
            Environment.SetEnvironmentVariable(sName, Scratch(sName))
            Directory.CreateDirectory(Scratch(sName))
        Next
        Dim Desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        If Directory.Exists(Desktop) Then Directory.Delete(Desktop, True)
        Directory.CreateDirectory(Desktop)
        Directory.CreateDirectory(Scratch("web"))
        File.Copy(Path.Combine(Stubs, "web/update2022.txt"), Scratch("web/update2022.txt"))
        Using myZip As New Ionic.Zip.ZipFile
            myZip.AddDirectory(Path.Combine(Stubs, "kit"))
            myZip.Save(Scratch("web/MELVARIAStateKit_2022.zip"))
        End Using
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\MELVARIA", False)
        Registry.CurrentUser.DeleteSubKeyTree("Software\MELVARIA", False)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Autodesk\AutoCAD\R24.1\ACAD-5100:409", "AcadLocation", Stubs)
        File.WriteAllText(Path.Combine(ExeFolder, "StandardDesktopConfiguration.ini"), SettingsIni(GlobalLines, Lines2022))
        Boxes.Clear()
    End Sub

    Public Function SettingsIni(ByVal GlobalLines As String, ByVal Lines2022 As String) As String
        Return String.Join(vbLf, {
            "[GLOBAL_OPTIONS]", GlobalLines, "SupportedVersions=2024, 2022", $"DownloadsFolder={Root}/Downloads",
            "[C3D_2022_OPTIONS]", Lines2022, "UpdateGroupPolicy=True",
            $"StateKit_SourceZIP=http://127.0.0.1:{PORT}/MELVARIAStateKit_2022.zip",
            $"StateKit_DateFile=http://127.0.0.1:{PORT}/update2022.txt",
            "StateKitIni_Deployed=%ProgramData%\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini",
            "RegistryTextFile_Download=Registry.txt",
            "[C3D_VERSION_ID]", "2022=R24.1", "[PROFILE_FOLDERS]", "2022=ACAD-5100:409"})
    End Function

    ''' <summary>
    ''' Puts the sample kit in the download folder, as a finished download leaves it, and lets the
    ''' Civil 3D stand-in's first start have happened.
    ''' </summary>
    Public Sub KitDownloadedAndCivil3DInitialized()
        Using myZip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Scratch("web/MELVARIAStateKit_2022.zip"))
            myZip.ExtractAll(Scratch("Downloads/MELVARIAStateKit_2022"))
        End Using
        Process.Start(Path.Combine(Stubs, "acad.exe"), "/ld ""C:\Program Files\Autodesk\AutoCAD 2022\\AecBase.dbx""").WaitForExit()
    End Sub

    ''' <summary>
    ''' Runs the job on the one thread that owns the program's windows, and waits for it.
    ''' </summary>
    Public Sub OnUi(ByVal Job As Action)
        SyncLock Jobs
            If Jobs.Count = 0 AndAlso UiThread Is Nothing Then
                UiThread = New Thread(Sub()
                                          For Each Queued As Action In Jobs.GetConsumingEnumerable
                                              Queued()
                                          Next
                                      End Sub)
                UiThread.SetApartmentState(ApartmentState.STA)
                UiThread.IsBackground = True
                UiThread.Start()
            End If
        End SyncLock
        Dim Failure As Exception = Nothing
        Using Done As New ManualResetEventSlim
            Jobs.Add(Sub()
                         Try
                             Job()
                         Catch ex As Exception
                             Failure = ex
                         Finally
                             Done.Set()
                         End Try
                     End Sub)
            Done.Wait()
        End Using
        If Failure IsNot Nothing Then Throw New Exception(Failure.Message, Failure)
    End Sub
    Private UiThread As Thread

    ''' <summary>
    ''' Shows the program's main window as the program starts it (on the UI thread), with a timer
    ''' that records and closes each message box.
    ''' </summary>
    Public Function StartProgram() As frmMain
        Dim Closer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler Closer.Tick, Sub()
                                    For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList
                                        If Box.GetType.Name.Contains("MessageBox") Then
                                            Dim TextField = Box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                            Boxes.Add(If(TextField Is Nothing, Box.Text, CStr(TextField.GetValue(Box))))
                                            Box.Close()
                                        End If
                                    Next
                                End Sub
        Closer.Start()
        My.MyProject.Forms.frmMain = Nothing
        Dim MainForm As frmMain = My.MyProject.Forms.frmMain
        MainForm.Show()
        Application.DoEvents()
        Return MainForm
    End Function

    Public Sub CloseProgram(ByVal MainForm As frmMain)
        If Not MainForm.IsDisposed Then MainForm.Close()
        Application.DoEvents()
    End Sub

    Public Function Rows(ByVal MainForm As frmMain) As List(Of ListViewItem)
        Return MainForm.lvCivil3DVersions.Items.Cast(Of ListViewItem).ToList
    End Function
End Module
