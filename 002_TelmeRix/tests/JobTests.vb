Imports Microsoft.Win32

''' <summary>
''' One test a job, each run from the program's start as a user runs it.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' The default settings list 2024 first and 2022 second, the order of SupportedVersions. Only
    ''' 2022 is found installed, because only it has a version id and profile folder that lead to
    ''' the registry key NewSession writes.
    ''' </summary>
    <Fact>
    Public Sub Start_ListsEachSupportedVersionWithItsStatus()
        NewSession()
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 Dim Listed = Rows(MainForm)
                 Assert.Equal({"Civil 3D Version", "Installed", "Initialized", "Status", "Deployed Date", "Deployed Version", "Latest Version"},
                              MainForm.lvCivil3DVersions.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text).ToArray)
                 ' 2024 is not installed, so its row holds its name, two False flags and the
                 ' status, with the kit columns empty. ListView_Item_Add greys such a row and
                 ' leaves it unselected.
                 Assert.Equal({"Civil 3D 2024", "False", "False", "Civil 3D Not Installed", "", "", ""}, Listed(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray)
                 ' 2022 is installed but not initialized, and no kit is deployed, so only the
                 ' latest version, read from the date file on the local web host, is filled in.
                 Assert.Equal({"Civil 3D 2022", "True", "False", "Update Pending - V3.2", "", "", "3.2"}, Listed(1).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray)
                 Assert.False(Listed(0).Selected)
                 Assert.True(Listed(1).Selected)
                 ' With no downloaded kit and no initialized profile, Repair stays hidden, while
                 ' Install is on once the date file is read.
                 Assert.True(MainForm.btnInstall.Enabled)
                 Assert.False(MainForm.btnRepair.Visible)
                 CloseProgram(MainForm)
             End Sub)
        Assert.Contains("MELVARIA State Kit Updater - Version: ", LogText())
    End Sub

    ''' <summary>
    ''' The option goes on the command line, so the exe runs as its own process instead of through
    ''' StartProgram. The copied settings list only 2022 and use another downloads folder.
    ''' </summary>
    <Fact>
    Public Sub IniOption_GivesTheSettingsOfThatFile()
        NewSession()
        Dim IniFile As String = Scratch("Other.ini")
        File.WriteAllText(IniFile, SettingsIni("", "").Replace("SupportedVersions=2024, 2022", "SupportedVersions=2022").Replace(Root & "/Downloads", "/srv/kits"))
        Dim Log As String = RunProgramProcess("-ini=" & IniFile, "Reading Complete", Nothing)
        ' The trailing line feed makes each value match whole; for example, "2022, 2024" would not
        ' pass for 2022.
        Assert.Contains(">>> SupportedVersions = 2022" & vbLf, Log)
        Assert.Contains(">>> DownloadsFolder = /srv/kits" & vbLf, Log)
        Assert.Contains(">>> StateKit_DateFile = http://127.0.0.1:" & PORT & "/update2022.txt", Log)
    End Sub

    ''' <summary>
    ''' Without the settings ini beside the exe, the program uses its built-in settings. The -?
    ''' usage box, titled TelmeRix, is closed with Enter so the start can go on.
    ''' </summary>
    <Fact>
    Public Sub UsageOption_ShowsTheUsageBoxThenGoesOnWithTheDefaultIni()
        NewSession()
        File.Delete(Path.Combine(ExeFolder, "StandardDesktopConfiguration.ini"))
        Dim Log As String = RunProgramProcess("-?", "Default Dictionary Initialized", "TelmeRix")
        Assert.Contains(">>> SupportedVersions = 2022" & vbLf, Log)
        Assert.Contains(">>> DownloadsFolder = C:\ZENLABEX\StateKit\Downloads", Log)
    End Sub

    ''' <summary>
    ''' Starts the exe as its own process with the argument, presses Enter in the window named
    ''' BoxTitle when one is given, and returns the log once it holds the awaited text.
    ''' </summary>
    Private Function RunProgramProcess(ByVal Argument As String, ByVal AwaitedText As String, ByVal BoxTitle As String) As String
        ' The whole argument is quoted so a path with spaces arrives as one argument.
        Dim Program As Process = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(ExeFolder, "TelmeRix.exe")}"" ""{Argument}""") With {.UseShellExecute = False})
        Try
            Dim Log As String = ""
            ' Sixty polls half a second apart give the program up to 30 seconds to log the awaited
            ' text.
            For i As Integer = 1 To 60
                Threading.Thread.Sleep(500)
                If BoxTitle IsNot Nothing Then
                    ' Each poll looks for a window titled exactly BoxTitle and sends it Return.
                    ' When none is found, the shell test skips the key press, so later polls do no
                    ' harm.
                    Process.Start("sh", $"-c ""w=$(xdotool search --name '^{BoxTitle}$' | head -1); [ -z $w ] || xdotool key --window $w Return""").WaitForExit()
                End If
                If File.Exists(Scratch("TEMP/MELVARIA/MELVARIA State Kit Updater/MELVARIA State Kit Updater.log")) Then
                    ' The program keeps its log writer open, so the file is opened with read and
                    ' write sharing allowed.
                    Using Reader As New StreamReader(New FileStream(Scratch("TEMP/MELVARIA/MELVARIA State Kit Updater/MELVARIA State Kit Updater.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        Log = Reader.ReadToEnd
                    End Using
                    If Log.Contains(AwaitedText) Then Return Log
                End If
            Next
            ' On time-out, the last log read goes back, or an empty string if no log appeared, so
            ' the caller's assertion shows what the program wrote.
            Return Log
        Finally
            ' The program is killed whether or not the text was found, and waited for, so no run
            ' outlives its test.
            Program.Kill()
            Program.WaitForExit()
        End Try
    End Function

    <Fact>
    Public Sub Install_DownloadsUnzipsAndInstallsTheKit()
        ' 2022 is not the version added last, so initializing it must check its own profile.
        NewSession("SupportedVersions=2022, 2024")
        ' A file planted in the target folder must be gone afterwards, showing the install clears
        ' that folder before copying.
        Directory.CreateDirectory(Scratch("ProgramData/MELVARIA"))
        File.WriteAllText(Scratch("ProgramData/MELVARIA/Obsolete.txt"), "old")
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 ' The click runs the whole install on the UI thread. A disposed form means it
                 ' finished; otherwise the failure message shows both status labels.
                 MainForm.btnInstall.PerformClick()
                 Assert.True(MainForm.IsDisposed, MainForm.lblMajor.Text & ": " & MainForm.lblMinor.Text)
             End Sub)
        ' The timer from StartProgram records every message box, so exactly one box, the success
        ' message, may appear.
        Assert.Equal({"Installation Completed Successfully"}, Boxes)
        Assert.True(File.Exists(Scratch("Downloads/MELVARIAStateKit_2022/MELVARIAStateKit_2022.zip")), "Downloads/MELVARIAStateKit_2022/MELVARIAStateKit_2022.zip")
        Assert.True(Directory.Exists(Scratch("LOCALAPPDATA/Autodesk/C3D 2022")), "LOCALAPPDATA/Autodesk/C3D 2022")
        Assert.Contains("C3D 2022\enu\Support\Profiles\C3D_Imperial\Profile.aws" & vbLf & vbTab & vbTab & "=> Initialization successful", LogText())
        Assert.False(File.Exists(Scratch("ProgramData/MELVARIA/Obsolete.txt")), "ProgramData/MELVARIA/Obsolete.txt")
        Assert.True(File.Exists(Scratch("ProgramData/MELVARIA/Stnd/Templates/MELVARIA.dwt.txt")), "ProgramData/MELVARIA/Stnd/Templates/MELVARIA.dwt.txt")
        Assert.True(File.Exists(Scratch("ProgramData/MELVARIA/Readme.txt")), "ProgramData/MELVARIA/Readme.txt")
        Assert.True(File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "MELVARIA Civil 3D 2022.lnk")), "desktop")
        Assert.Equal("VERSION=3.2", File.ReadAllLines(Scratch("ProgramData/Autodesk/ApplicationPlugins/MDTSK2022.bundle/Content/MELVARIAStatekit_2022_Date.txt"))(3))
        Assert.Equal("3.2", Registry.GetValue("HKEY_CURRENT_USER\Software\MELVARIA\StateKit", "Level", Nothing))
        ' Assert.Equal compares Objects here, so Level must come back as the string 3.2 and
        ' Revision as an Integer.
        Assert.Equal(32, Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MELVARIA\StateKit", "Revision", Nothing))
        Assert.Contains("gpupdate stand-in ran: /force", StandInLog())
    End Sub

    <Fact>
    Public Sub Refresh_InstallsAgainFromTheDownloadWithoutDownloading()
        ' The source zip points at a file the web host lacks, so any download in the first part
        ' would fail. The Repair must work only from the kit already in the downloads folder.
        NewSession(, "StateKit_SourceZIP=http://127.0.0.1:" & PORT & "/missing.zip")
        KitDownloadedAndCivil3DInitialized()
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 Assert.True(MainForm.btnRepair.Visible)
                 MainForm.btnRepair.PerformClick()
                 Assert.True(MainForm.IsDisposed, MainForm.lblMajor.Text & ": " & MainForm.lblMinor.Text)
             End Sub)
        Assert.Equal({"Installation Completed Successfully"}, Boxes)
        Assert.Contains("Repair only - Download skipped", LogText())
        Assert.DoesNotContain("--> Source: ", LogText())
        Assert.True(File.Exists(Scratch("ProgramData/MELVARIA/Stnd/Layers.txt")))
        ' After a Refresh that fails, Install downloads again.
        File.WriteAllText(Scratch("Downloads/MELVARIAStateKit_2022/RemoveList.txt"), "%ProgramData")
        ' The RemoveList entry written just before has an unclosed %, which is expected to fail
        ' the Repair and leave the window open for another button.
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 MainForm.btnRepair.PerformClick()
                 Assert.Equal("Install(Update) failed for Civil 3D 2022", MainForm.lblMajor.Text)
                 MainForm.btnInstall.PerformClick()
                 ' This session's source zip is the missing one, so the download attempt ends in
                 ' the not-available message.
                 Assert.Equal("State Kit download for Civil 3D is not available: 2022", MainForm.lblMajor.Text)
                 CloseProgram(MainForm)
             End Sub)
    End Sub

    <Fact>
    Public Sub AutomaticInstall_InstallsTheEnabledVersionsAtStart()
        ' StartUpdateAutomatically sits in the global section. With the kit already downloaded,
        ' the install begins on its own once the window shows.
        NewSession("StartUpdateAutomatically=True")
        KitDownloadedAndCivil3DInitialized()
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 Application.DoEvents()
                 Assert.True(MainForm.IsDisposed, MainForm.lblMajor.Text & ": " & MainForm.lblMinor.Text)
             End Sub)
        Assert.Equal({"Installation Completed Successfully"}, Boxes)
        Assert.True(File.Exists(Scratch("ProgramData/MELVARIA/Readme.txt")), "ProgramData/MELVARIA/Readme.txt")
    End Sub

    <Fact>
    Public Sub DetailedLog_AddsTheVerboseLines()
        NewSession()
        KitDownloadedAndCivil3DInitialized()
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 ' Checking the option before the click turns on the verbose lines for this run. A
                 ' successful Repair closes the window itself, so no CloseProgram follows.
                 MainForm.ckDetailedLogFile.Checked = True
                 MainForm.btnRepair.PerformClick()
             End Sub)
        Assert.Contains("--> Source: ", LogText())
    End Sub

    <Fact>
    Public Sub WhatsNewAndHelp_ShownOnlyWhenConfigured_HandTheirTargetToTheSystem()
        ' With no WhatsNewURL in the settings and no guide PDF beside the exe, neither button is
        ' shown.
        NewSession()
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 Assert.False(MainForm.btnWhatsNew.Visible)
                 Assert.False(MainForm.btnHelp.Visible)
                 CloseProgram(MainForm)
             End Sub)
        ' Mono here can only hand over something it can run, so both targets are stand-in scripts.
        NewSession("WhatsNewURL=" & Path.Combine(Stubs, "web/whatsnew"))
        Dim Guide As String = Path.Combine(ExeFolder, "MELVARIA StateKit Updater User's Guide.pdf")
        File.Copy(Path.Combine(Stubs, Path.GetFileName(Guide)), Guide, True)
        Try
            OnUi(Sub()
                     Dim MainForm As frmMain = StartProgram()
                     Assert.True(MainForm.btnWhatsNew.Visible)
                     Assert.True(MainForm.btnHelp.Visible)
                     MainForm.btnWhatsNew.PerformClick()
                     MainForm.btnHelp.PerformClick()
                     CloseProgram(MainForm)
                 End Sub)
            ' The targets start as separate processes, so this pause gives them time to write to
            ' StandInLog.
            Threading.Thread.Sleep(1000)
        Finally
            File.Delete(Guide)
        End Try
        Assert.Contains("What's New stand-in opened", StandInLog())
        Assert.Contains("User's Guide stand-in opened", StandInLog())
    End Sub

    <Fact>
    Public Sub Selection_DisabledRowsStayUnselected_InstallNeedsASelection_ExitCloses()
        NewSession()
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 Dim Listed = Rows(MainForm)
                 ' Row 0 (2024) is disabled, so once pending messages run its selection is undone,
                 ' as ListView_UnSelectDisabledLine does for rows whose Tag is False.
                 Listed(0).Selected = True
                 Application.DoEvents()
                 Assert.False(Listed(0).Selected)
                 ' With the only enabled row unselected, Install must stop before any work, so no
                 ' downloads folder is created.
                 Listed(1).Selected = False
                 MainForm.btnInstall.PerformClick()
                 Assert.Equal("No items selected", MainForm.lblMajor.Text)
                 Assert.False(Directory.Exists(Scratch("Downloads")))
                 MainForm.btnExit.PerformClick()
                 Assert.True(MainForm.IsDisposed)
             End Sub)
    End Sub

End Class
