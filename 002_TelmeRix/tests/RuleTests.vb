Imports Microsoft.Win32

''' <summary>
''' The rules and error paths that the jobs rest on.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Traces GetINIString. "[ Main ]" matches MAIN because the name is trimmed and compared
    ''' without case, the ; line is skipped, and the key line yields quoted value once trimmed and
    ''' unquoted.
    ''' </summary>
    <Fact>
    Public Sub IniFile_ReadsAsWindowsDoes()
        Dim IniFile As String = Path.Combine(Path.GetTempPath(), "rules.ini")
        File.WriteAllText(IniFile, String.Join(vbLf, {"[Other]", "Key=other", "[ Main ]", "; Key=comment", "  key =  ""quoted value""  ",
                                                       "Empty=", "[main]", "Second=later section"}))
        Using Ini As New clsIniFile
            Assert.Equal("quoted value", Ini.GetINIString(IniFile, "MAIN", "KEY", "default"))
            ' An empty value comes back as the empty string, not the default.
            Assert.Equal("", Ini.GetINIString(IniFile, "Main", "Empty", "default"))
            ' Second sits in a later [main] section, but the scan stops at the first header after
            ' the matching section, so the default comes back.
            Assert.Equal("default", Ini.GetINIString(IniFile, "Main", "Second", "default"))
            Assert.Equal("default", Ini.GetINIString(IniFile, "Missing", "Key", "default"))
            Assert.Equal("default", Ini.GetINIString(IniFile & ".none", "Main", "Key", "default"))
        End Using
    End Sub

    <Fact>
    Public Sub Settings_FromTheIniAndFromTheDefaults()
        ' GlobalLines are written before SettingsIni's own SupportedVersions line, and the first
        ' match wins, so "2024, 2022," is read. The trailing comma adds no version.
        NewSession("StartUpdateAutomatically=True" & vbLf & "SupportedVersions=2024, 2022,", "ForceUpdate=True" & vbLf & "ProfileName=Field")
        ' No window is started, so the shared objects are created here by hand before the settings
        ' are built.
        myLog = New clsLogFile
        myC3DInit = New clsCivil3D_Initalization
        myC3DConfig = New clsCivil3D_Configuration
        myAppOptions = New clsAppOptions
        myAppOptions.BuildDictionaryFromIni(Path.Combine(ExeFolder, "StandardDesktopConfiguration.ini"))
        Assert.Equal({2024, 2022}, myAppOptions.VersionList)
        Assert.Equal(Root & "/Downloads", myAppOptions.GlobalSettings.DownloadsFolder)
        With myAppOptions.GetVersionOptions(2022)
            ' 2022 takes StartUpdateAutomatically from the global section and ForceUpdate and
            ' UpdateGroupPolicy from its own.
            Assert.True(.Update And .ForceUpdate And .StartUpdateAutomatically And .UpdateGroupPolicy)
            Assert.Equal("Field", .StateKitProfileName)
            Assert.Equal("ACAD-5100:409", .Civil3DRegistryFolder)
            ' Only %ProgramData% is replaced, by Root & "/ProgramData"; the rest of the path keeps
            ' its backslashes.
            Assert.Equal(Root & "/ProgramData\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini", .StateKitIni_Deployed)
        End With
        With myAppOptions.GetVersionOptions(2024)
            ' 2024 has no section of its own, so it is not updated and has no profile name.
            Assert.False(.Update)
            Assert.Null(.StateKitProfileName)
        End With
        ' Building the defaults replaces the ini values with one version and the built-in
        ' downloads folder and date file.
        myAppOptions.BuildDefaultDictionary()
        Assert.Equal({2022}, myAppOptions.VersionList)
        Assert.Equal("C:\ZENLABEX\StateKit\Downloads", myAppOptions.GlobalSettings.DownloadsFolder)
        Assert.Equal("https://cadd-resources.example/StateKit/update2022.txt", myAppOptions.GetVersionOptions(2022).StateKit_DateFile)
    End Sub

    <Fact>
    Public Sub Checks_UpToDateInstalledAndRepairable()
        ' The override line comes first and wins, so 2022 is row 0 here.
        NewSession("SupportedVersions=2022, 2024")
        Dim Deployed As String = Scratch("ProgramData/Autodesk/ApplicationPlugins/MDTSK2022.bundle/Content/")
        Directory.CreateDirectory(Deployed)
        ' A deployed kit ini and a date file saying 3.1 make 2022 look deployed but behind the 3.2
        ' on the web host.
        File.Copy(Path.Combine(Stubs, "kit/Source/App/MDTSK2022.bundle/Content/MELVARIAStatekit.ini"), Deployed & "MELVARIAStatekit.ini")
        File.WriteAllText(Deployed & "MELVARIAStatekit_2022_Date.txt", "[DATE_VERSION]" & vbLf & "DATE=11/02/2026" & vbLf & "VERSION=3.1")
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 ' Columns 3 to 5 are status, deployed date and deployed version.
                 Assert.Equal({"Update Pending - V3.2", "11/02/2026", "3.1"}, {3, 4, 5}.Select(Function(i) Rows(MainForm)(0).SubItems(i).Text).ToArray)
                 ' The version not installed, listed after one that is, shows no kit values.
                 Assert.Equal({"Civil 3D Not Installed", "", "", ""}, {3, 4, 5, 6}.Select(Function(i) Rows(MainForm)(1).SubItems(i).Text).ToArray)
                 myC3DConfig.SetVersion(2022)
                 Assert.True(myC3DConfig.IsInstalled)
                 Assert.True(myC3DConfig.IsVersionUptoDate("3.1"))
                 ' Nothing is downloaded or initialized yet, so Repair stays hidden until
                 ' KitDownloadedAndCivil3DInitialized below.
                 Assert.False(myC3DConfig.IsRepairable)
                 Assert.False(MainForm.btnRepair.Visible)
                 CloseProgram(MainForm)
             End Sub)
        KitDownloadedAndCivil3DInitialized()
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 Assert.True(MainForm.btnRepair.Visible)
                 CloseProgram(MainForm)
             End Sub)
    End Sub

    ''' <summary>
    ''' Installs again (Refresh) from the downloaded sample kit whose named file is replaced by the
    ''' given lines, and returns the program's last two messages.
    ''' </summary>
    Private Function RefreshWithKitFile(ByVal KitFile As String, ByVal Lines As String()) As String
        Dim Message As String = ""
        KitDownloadedAndCivil3DInitialized()
        ' Overwrites one file of the downloaded kit with the lines joined by line feeds.
        File.WriteAllText(Path.Combine(Scratch("Downloads/MELVARIAStateKit_2022"), KitFile), String.Join(vbLf, Lines))
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 MainForm.btnRepair.PerformClick()
                 ' A disposed window means the Repair succeeded, giving the empty string every
                 ' caller expects.
                 Message = If(MainForm.IsDisposed, "", MainForm.lblMajor.Text & ": " & MainForm.lblMinor.Text)
                 CloseProgram(MainForm)
             End Sub)
        Return Message
    End Function

    <Fact>
    Public Sub SectionCopy_FollowsClearFirstOverwriteAndCreateFolder()
        NewSession()
        Dim Target As String = Scratch("ProgramData/Target/")
        Directory.CreateDirectory(Target & "Cleared")
        Directory.CreateDirectory(Target & "Merged")
        For Each sName As String In {"Kept.txt", "Replaced.txt", "Cleared/Stale.txt", "Merged/Layers.txt"}
            File.WriteAllText(Target & sName, "old")
        Next
        ' Builds one section whose Target is the same name under %ProgramData%\Target, with the
        ' three flags written as True or False.
        Dim Section = Function(sName As String, Source As String, Clear As Boolean, Overwrite As Boolean, Create As Boolean) _
            $"[{sName}]{vbLf}Source={Source}{vbLf}Target=%ProgramData%\Target\{sName}{vbLf}ClearFirst={Clear}{vbLf}Overwrite={Overwrite}{vbLf}CreateFolder={Create}"
        ' SECTIONS=6 is followed by six numbered keys naming the sections, each defined after
        ' them.
        Assert.Equal("", RefreshWithKitFile("Source/App/MDTSK2022.bundle/Content/MELVARIAStatekit.ini", {
            "[CONFIGURATION]", "SECTIONS=6", "1=Kept.txt", "2=Replaced.txt", "3=Cleared", "4=Merged", "5=Created", "6=StateKitIni",
            "[StateKitIni]", "Source=Source\App\MDTSK2022.bundle\Content\MELVARIAStatekit.ini",
            "Target=%ProgramData%\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini",
            Section("Kept.txt", "Source\Readme.txt", False, False, True), Section("Replaced.txt", "Source\Readme.txt", True, False, True),
            Section("Cleared", "Source\Stnd", True, True, True), Section("Merged", "Source\Stnd", False, False, False),
            Section("Created", "Source\Stnd", False, True, False)}))
        ' Kept.txt: with ClearFirst and Overwrite both False, the old file stays. Replaced.txt:
        ' ClearFirst True replaces it even with Overwrite False.
        Assert.Equal("old", File.ReadAllText(Target & "Kept.txt"))
        Assert.Equal(File.ReadAllText(Path.Combine(Stubs, "kit/Source/Readme.txt")), File.ReadAllText(Target & "Replaced.txt"))
        ' Cleared: ClearFirst True removes the stale file before the kit's files arrive.
        Assert.False(File.Exists(Target & "Cleared/Stale.txt"))
        Assert.True(File.Exists(Target & "Cleared/Templates/MELVARIA.dwt.txt"))
        ' Merged: with no clearing and no overwrite, the old Layers.txt is kept while new files
        ' still join the existing folder.
        Assert.Equal("old", File.ReadAllText(Target & "Merged/Layers.txt"))
        Assert.True(File.Exists(Target & "Merged/Templates/MELVARIA.dwt.txt"))
        ' Created did not exist beforehand, and its files are expected there with Overwrite True
        ' and CreateFolder False.
        Assert.True(File.Exists(Target & "Created/Layers.txt"))
    End Sub

    <Fact>
    Public Sub RemoveList_DeletesFilesWildcardsFoldersAndUserKeys()
        NewSession()
        Dim Old As String = Scratch("ProgramData/Old/")
        Directory.CreateDirectory(Old & "Folder/Sub")
        For Each sName As String In {"One.txt", "a.bak", "b.bak", "Keep.txt", "Folder/Sub/x.txt"}
            File.WriteAllText(Old & sName, "old")
        Next
        Registry.SetValue("HKEY_CURRENT_USER\Software\MELVARIA\Old\Deeper", "Value", "old")
        ' Five entries: a file, a wildcard, a folder with a subfolder, a registry key with a
        ' subkey, and a file that does not exist, which must not fail the Repair.
        Assert.Equal("", RefreshWithKitFile("RemoveList.txt", {"%ProgramData%\Old\One.txt", "%ProgramData%\Old\*.bak", "%ProgramData%\Old\Folder",
                                                             "HKEY_CURRENT_USER\Software\MELVARIA\Old", "%ProgramData%\Old\Missing.txt"}))
        ' Only Keep.txt remains, so the folder went with its subfolder and the wildcard took both
        ' .bak files.
        Assert.Equal({"Keep.txt"}, Directory.GetFileSystemEntries(Old).Select(Function(f) Path.GetFileName(f)).ToArray)
        ' The key is removed together with its Deeper subkey.
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\MELVARIA\Old"))
    End Sub

    <Fact>
    Public Sub RegistryFile_CreatesKeysAndTypedValuesInBothHives()
        NewSession()
        ' A line holding only a key path creates the key, and key,name,type,value sets a typed
        ' value. HKCU and HKLM stand for the full hive names, and quotes around the path are
        ' dropped.
        Assert.Equal("", RefreshWithKitFile("Registry.txt", {"HKCU\Software\MELVARIA\Created", "HKLM\SOFTWARE\MELVARIA\Created",
                                                           "HKEY_CURRENT_USER\Software\MELVARIA\Typed,Count,REG_DWORD,7",
                                                           """HKEY_LOCAL_MACHINE\SOFTWARE\MELVARIA\Typed"",Name,REG_SZ,Kit", "NOHIVE\Software\X,Name,REG_SZ,x"}))
        Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\MELVARIA\Created"))
        Assert.NotNull(Registry.LocalMachine.OpenSubKey("SOFTWARE\MELVARIA\Created"))
        ' The REG_DWORD 7 comes back as an Integer.
        Assert.Equal(7, Registry.GetValue("HKEY_CURRENT_USER\Software\MELVARIA\Typed", "Count", Nothing))
        Assert.Equal("Kit", Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MELVARIA\Typed", "Name", Nothing))
        ' The line with an unknown hive creates nothing and does not fail the Repair.
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\X"))
        Assert.Null(Registry.CurrentUser.OpenSubKey("NOHIVE"))
    End Sub

    <Fact>
    Public Sub DateFile_FromALocalPath_OrNotFetched()
        ' A date file given as a local path is read like a URL. Row 1 is 2022 in the default
        ' order.
        NewSession(, "StateKit_DateFile=" & Scratch("web/update2022.txt"))
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 Assert.Equal("Update Pending - V3.2", Rows(MainForm)(1).SubItems(3).Text)
                 CloseProgram(MainForm)
             End Sub)
        NewSession(, "StateKit_DateFile=http://127.0.0.1:" & PORT & "/missing.txt")
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 ' A date file the web host lacks puts the 404 in the minor label and leaves
                 ' Install disabled.
                 Assert.Contains("404", MainForm.lblMinor.Text)
                 Assert.False(MainForm.btnInstall.Enabled)
                 CloseProgram(MainForm)
             End Sub)
    End Sub

    <Fact>
    Public Sub Kit_ThatCannotBeDownloaded_IsReportedAndTheWindowReEnabled()
        ' Only the zip is missing. The 404 shows in the minor label, and the buttons and list are
        ' enabled again for another try.
        NewSession(, "StateKit_SourceZIP=http://127.0.0.1:" & PORT & "/missing.zip")
        OnUi(Sub()
                 Dim MainForm As frmMain = StartProgram()
                 MainForm.btnInstall.PerformClick()
                 Assert.Equal("State Kit download for Civil 3D is not available: 2022", MainForm.lblMajor.Text)
                 Assert.Contains("404", MainForm.lblMinor.Text)
                 Assert.True(MainForm.btnInstall.Enabled And MainForm.btnExit.Enabled And MainForm.lvCivil3DVersions.Enabled)
                 CloseProgram(MainForm)
             End Sub)
    End Sub

End Class
