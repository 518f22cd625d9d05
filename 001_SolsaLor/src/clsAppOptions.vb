''' <summary>
''' Holds the updater's settings: one set of global options, plus one VersionOptions record per
''' supported version year in a dictionary keyed by that year. A caller first builds the dictionary,
''' either from an ini file with BuildDictionaryFromIni or from fixed values with
''' BuildDefaultDictionary. The ini path also falls back to the fixed values when the file is
''' missing. Both builders fill the shared iniGlobal and myVersionList, then for each year set that
''' year on myC3DInit and myC3DConfig before reading installation flags from myC3DInit.
''' GetVersionOptions, GlobalSettings and VersionList then read the results, UpdateVersion replaces
''' one year's record, and ParseCommandLine only supplies the ini path a caller may pass on.
''' </summary>
Public Class clsAppOptions
    'Constant strings for parsing .ini file
    Private Const INI_SECTION As String = "C3D_YYYY_OPTIONS"
    Private Const INI_SECTION_GLOBAL As String = "GLOBAL_OPTIONS"
    ''' <summary>
    ''' Keys in this section and in PROFILE_FOLDERS are bare version years such as 2022, not option
    ''' names.
    ''' </summary>
    Private Const INI_SECTION_VERSION As String = "C3D_VERSION_ID"
    Private Const INI_SECTION_REGISTRY As String = "PROFILE_FOLDERS"
    'Private lists and dictionaries
    Private myVersionList As New List(Of Integer) 'AutoCAD versions (years) for which to download and deploy the StateKit
    ''' <summary>
    ''' Overwritten by whichever builder runs last; GlobalSettings hands out copies of it.
    ''' </summary>
    Private iniGlobal As GlobalOptions
    ''' <summary>
    ''' Scratch record reused for every year in both builders. Because VersionOptions is a
    ''' Structure, each myAppDict.Add stores a copy, so later assignments to this field do not alter
    ''' entries already added.
    ''' </summary>
    Private myAppParams As VersionOptions
    ''' <summary>
    ''' Keyed by VersionYear. It stays Nothing until a builder runs, and each builder replaces it
    ''' with a new empty dictionary, which drops any record changed earlier by UpdateVersion.
    ''' </summary>
    Private myAppDict As Dictionary(Of Integer, VersionOptions)
    'Structures
    Public Structure GlobalOptions
        Public UpdateInSilentMode As Boolean
        Public StartUpdateAutomatically As Boolean
        Public StartDownloadAutomatically As Boolean
        Public AddDesktopIcon As Boolean
        Public SupportedVersions As String
        Public DownloadsFolder As String
        Public StateKitHomeFolder As String
        Public DefaultIniFile As String
        Public WhatsNewURL As String
        Public HelpURL As String
    End Structure
    ''' <summary>
    ''' All settings for one version year; the three Is...Installed/Initialized flags come from
    ''' myC3DInit, not from the ini file.
    ''' </summary>
    Public Structure VersionOptions
        Public VersionYear As Integer
        Public IsCivil3DInstalled As Boolean
        Public IsCivil3DInitialized As Boolean
        Public IsStormAndSanitaryInstalled As Boolean
        Public IsUpdatePending As Boolean
        Public Update As Boolean
        Public ClearC3DInitialization As Boolean
        Public ForceUpdate As Boolean
        Public UpdateInSilentMode As Boolean
        Public StartUpdateAutomatically As Boolean
        Public AddDesktopIcon As Boolean
        Public UpdateGroupPolicy As Boolean
        Public ScriptToRunBeforeUpdate As String
        Public ScriptToRunAfterUpdate As String
        Public ScriptToRunBeforeDownload As String
        Public ScriptToRunAfterDownload As String
        Public StateKitProfileName As String
        Public StateKit_SourceZIP As String
        Public StateKit_DateFile As String
        Public StateKit_DateFile_Deployed As String
        Public StateKit_DateFile_Download As String
        Public StateKitFolder_Download As String
        Public StateKitIni_Download As String
        Public StateKitIni_Deployed As String
        Public RegistryTextFile_Download As String
        Public Civil3DVersionID As String
        Public Civil3DRegistryFolder As String
        Public Civil3D_Shortcut As String
        Public Civil3DPath As String
        Public StormAndSanitaryPath As String
        Public NewestUpdateDate As Date
    End Structure
    ''' <summary>
    ''' Scans the process arguments for the ini switch or the help switch, both matched as
    ''' case-insensitive substrings, so "-INI=..." also matches. Returns the text after "=" for the
    ''' ini switch, Nothing after showing usage for the help switch, and "" when neither appears, so
    ''' only an Is Nothing test tells help apart from no argument.
    ''' </summary>
    Public Function ParseCommandLine() As String
        ' Element 0 of GetCommandLineArgs is the program itself, so a count above one means at
        ' least one real argument was passed.
        If Environment.GetCommandLineArgs.Count > 1 Then
            For Each arg In Environment.GetCommandLineArgs
                ' Select Case True takes the first Case that holds, so each argument is tested for
                ' the ini switch before the help switch, and the first argument that matches
                ' either one ends the scan.
                Select Case True
                    Case InStr(arg, "-ini", CompareMethod.Text) > 0
                        ' An argument without "=" gives "", so the default ini is used. A value
                        ' that contains a second "=" is cut off at it.
                        Dim strs As String() = Split(arg, "=")
                        If UBound(strs) < 1 Then Return ""
                        Return strs(1)
                    Case InStr(arg, "-?", CompareMethod.Text) > 0
                        ' The message box blocks until the user closes it, and only then does the
                        ' function return.
                        MsgBox(My.Application.Info.ProductName & " usage:" & vbCrLf _
                             & "[-ini=<full path to parameter ini file>]" _
                             & "Optional .ini file containing custom download and update settings")
                        Return Nothing
                End Select
            Next
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Builds the same structures as BuildDictionaryFromIni from fixed values, for a single year.
    ''' It clears myVersionList and myAppDict first, so any years loaded earlier are lost.
    ''' </summary>
    Public Sub BuildDefaultDictionary()
        'This dictionary is only used if an ini file is not found

        'Initialize the dictionary
        myAppDict = New Dictionary(Of Integer, VersionOptions)

        myLog.WriteLine("")
        myLog.WriteLine("-------------------------------------------------------------------------")
        myLog.WriteLine("Initializing Default Dictionary")

        'Global Settings------------------------------------------------------------------------------
        With iniGlobal
            ' An empty DefaultIniFile records that no ini file supplied these settings;
            ' BuildDictionaryFromIni stores the file name here instead.
            .DefaultIniFile = ""
            .UpdateInSilentMode = False
            myLog.WriteLine("" & vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)
            .StartUpdateAutomatically = False
            myLog.WriteLine("" & vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)
            .AddDesktopIcon = True
            myLog.WriteLine("" & vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)
            .SupportedVersions = "2022"
            myLog.WriteLine("" & vbTab & vbTab & ">>> SupportedVersions = " & .SupportedVersions)
            .DownloadsFolder = "C:\ZENLABEX\StateKit\Downloads"
            myLog.WriteLine("" & vbTab & vbTab & ">>> DownloadsFolder = " & .DownloadsFolder)
            .StateKitHomeFolder = "C:\ZENLABEX\StateKit"
            myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitHomeFolder = " & .StateKitHomeFolder)
            ' The guide is looked for in the folder the program runs from, not in
            ' StateKitHomeFolder.
            .HelpURL = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "MELVARIA StateKit Updater User's Guide.pdf")
            .WhatsNewURL = ""
        End With
        myVersionList.Clear()
        ' The string is converted to Integer by Add, so the list holds the single year 2022.
        myVersionList.Add("2022")

        'Version Dependent Settings -----------------------------------------------------------------
        For Each v As Integer In myVersionList
            myLog.WriteLine("" & vbTab & "-> Dictionary for: " & v.ToString)

            ' The year is set on myC3DInit and myC3DConfig before the installation flags are read
            ' from myC3DInit below. The defaults use the Other profile, where the ini path uses
            ' Imperial.
            myC3DInit.SetVersionDefault(v, clsCivil3D_Initalization.Civil3DProfile.Other)
            myC3DConfig.SetVersion(v)

            With myAppParams
                .VersionYear = v
                .NewestUpdateDate = DATE_MIN
                .IsCivil3DInstalled = myC3DInit.IsCivil3DInstalled
                .IsUpdatePending = False
                .IsCivil3DInitialized = myC3DInit.IsCivil3DInitialized
                .IsStormAndSanitaryInstalled = myC3DInit.IsStormAndSanitaryInstalled
                ' With no ini file, a year is marked for update exactly when it is reported
                ' installed.
                .Update = .IsCivil3DInstalled
                .AddDesktopIcon = True
                .ClearC3DInitialization = False
                .ForceUpdate = False
                .UpdateInSilentMode = False
                .StartUpdateAutomatically = False
                .UpdateGroupPolicy = False
                .ScriptToRunAfterUpdate = ""
                .ScriptToRunBeforeUpdate = ""
                .ScriptToRunAfterDownload = ""
                .ScriptToRunBeforeDownload = ""
                .StateKit_SourceZIP = "https://www.cadd-resources.example/other/webdata/external/CaddResources/StateKit/MELVARIAStateKit_2021.zip"
                .StateKit_DateFile = "https://www.cadd-resources.example/other/webdata/external/CaddResources/StateKit/update2022.txt"
                .StateKitProfileName = "MELVARIA"
                .StateKitFolder_Download = "MELVARIAStateKit_" & v.ToString
                .StateKitIni_Download = "Source\App\MDTSK2022.bundle\Content\MELVARIAStatekit.ini"
                .StateKitIni_Deployed = "C:\ProgramData\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini"
                ' For example, StateKitIni_Deployed "...\Content\MELVARIAStatekit.ini" with v =
                ' 2022 gives "MELVARIAStatekit_2022_Date.txt". That name is placed both beside the
                ' deployed ini and in App_Temp_Path.
                Dim filename As String = System.IO.Path.GetFileNameWithoutExtension(.StateKitIni_Deployed) & "_" & v.ToString & "_Date.txt"
                .StateKit_DateFile_Deployed = IO.Path.Combine(System.IO.Path.GetDirectoryName(.StateKitIni_Deployed), filename)
                .StateKit_DateFile_Download = IO.Path.Combine(App_Temp_Path, filename)
                .RegistryTextFile_Download = ""
                .Civil3DVersionID = "R24.1"
                .Civil3DRegistryFolder = "ACAD-5100:409"
                .Civil3D_Shortcut = ""
                ' Both executable paths come from fixed templates with the year substituted; see
                ' DefaultCivil3DPath.
                .Civil3DPath = DefaultCivil3DPath(v)
                .StormAndSanitaryPath = DefaultStormAndSanitaryPath(v)
                'Add the structure to the dictionary
                myAppDict.Add(v, myAppParams)

                myLog.WriteLine("")
            End With
        Next
        myLog.WriteLine("Default Dictionary Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")
    End Sub
    ''' <summary>
    ''' Reads the global options, then one record for each year listed in SupportedVersions. Each
    ''' missing key falls back to the same default BuildDefaultDictionary uses. Installed years read
    ''' every per-version key, while years not installed get only their paths, installation flags
    ''' and Update = False. There is no exception handler, so a failed conversion or a duplicate
    ''' year reaches the caller, and records added before the failure stay in myAppDict.
    ''' </summary>
    Public Sub BuildDictionaryFromIni(iniFilename As String)
        'Initialize the dictionary
        myAppDict = New Dictionary(Of Integer, VersionOptions)

        myLog.WriteLine("")
        myLog.WriteLine("Initializing Dictionary from ini file")
        myLog.WriteLine("" & vbTab & "-> " & iniFilename)

        'The .ini file must exist
        If IO.File.Exists(iniFilename) Then
            ' One reader serves every section below and is disposed when the Using block ends,
            ' also when an exception leaves it.
            Using myIniFile As New clsIniFile
                ' sect names the global section first and is reassigned to each year's section in
                ' the loop below.
                Dim sect As String = INI_SECTION_GLOBAL

                myLog.WriteLine("" & vbTab & "-> Global Settings")
                'Global Settings------------------------------------------------------------------------------
                With iniGlobal
                    .DefaultIniFile = iniFilename
                    ' CBool accepts "True" or "False" in any case, and numeric text; any other
                    ' value throws InvalidCastException, which is not caught in this method.
                    .UpdateInSilentMode = CBool(myIniFile.GetINIString(iniFilename, sect, "UpdateInSilentMode", "False"))
                    myLog.WriteLine("" & vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)
                    .StartUpdateAutomatically = CBool(myIniFile.GetINIString(iniFilename, sect, "StartUpdateAutomatically", "False"))
                    myLog.WriteLine("" & vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)
                    .AddDesktopIcon = CBool(myIniFile.GetINIString(iniFilename, sect, "AddDesktopIcon", "True"))
                    myLog.WriteLine("" & vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)
                    ' When the key is absent the default "2022" makes this path build that single
                    ' year, the same as BuildDefaultDictionary.
                    .SupportedVersions = myIniFile.GetINIString(iniFilename, sect, "SupportedVersions", "2022")
                    myLog.WriteLine("" & vbTab & vbTab & ">>> SupportedVersions = " & .SupportedVersions)
                    ' A SupportedVersions of "2022, 2023" yields 2022 and 2023; empty entries are
                    ' skipped. Any non-numeric entry fails the Integer conversion in Add.
                    Dim strs As String() = Split(.SupportedVersions, ",")
                    myVersionList.Clear()
                    ' Duplicates are kept: "2022,2022" gives two entries, and the second
                    ' myAppDict.Add for 2022 below throws ArgumentException.
                    For i = LBound(strs) To UBound(strs)
                        If Trim(strs(i)).Length > 0 Then myVersionList.Add(Trim(strs(i)))
                    Next
                    .DownloadsFolder = myIniFile.GetINIString(iniFilename, sect, "DownloadsFolder", "C:\ZENLABEX\StateKit\Downloads")
                    myLog.WriteLine("" & vbTab & vbTab & ">>> DownloadsFolder = " & .DownloadsFolder)
                    .StateKitHomeFolder = myIniFile.GetINIString(iniFilename, sect, "StateKitHomeFolder", "C:\ZENLABEX\StateKit")
                    myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitHomeFolder = " & .StateKitHomeFolder)
                    .WhatsNewURL = myIniFile.GetINIString(iniFilename, sect, "WhatsNewURL", "")
                    myLog.WriteLine("" & vbTab & vbTab & ">>> WhatsNewURL = " & .WhatsNewURL)

                    ' HelpURL is never read from the ini file; it always points at the guide
                    ' beside the program.
                    .HelpURL = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "MELVARIA StateKit Updater User's Guide.pdf")
                    myLog.WriteLine("" & vbTab & vbTab & ">>> HelpURL = " & .HelpURL)
                End With
                myLog.WriteLine("")

                'Version Dependent Settings -----------------------------------------------------------------
                For Each v As Integer In myVersionList
                    myLog.WriteLine("" & vbTab & "-> " & v.ToString)
                    ' Each year here is set up with the Imperial profile, where
                    ' BuildDefaultDictionary passes Other. Both objects get the year before the
                    ' installation flags are read below.
                    myC3DInit.SetVersionDefault(v, clsCivil3D_Initalization.Civil3DProfile.Imperial)
                    myC3DConfig.SetVersion(v)
                    'The section name depends on the version year
                    sect = Replace(INI_SECTION, "YYYY", v.ToString)

                    With myAppParams
                        .VersionYear = v
                        ' IsUpdatePending always starts False; no ini key sets it.
                        .IsUpdatePending = False

                        ' Both executable paths are read for every year, installed or not, with
                        ' the fixed template as the default when the key is absent.
                        .Civil3DPath = myIniFile.GetINIString(iniFilename, sect, "Civil3DPath", DefaultCivil3DPath(v))
                        myLog.WriteLine("" & vbTab & vbTab & ">>> Civil 3D Path = " & .Civil3DPath)
                        .StormAndSanitaryPath = myIniFile.GetINIString(iniFilename, sect, "StormAndSanitaryPath", DefaultStormAndSanitaryPath(v))
                        myLog.WriteLine("" & vbTab & vbTab & ">>> Storm and Sanitary Path = " & .StormAndSanitaryPath)
                        .IsCivil3DInstalled = myC3DInit.IsCivil3DInstalled
                        .IsCivil3DInitialized = myC3DInit.IsCivil3DInitialized
                        .IsStormAndSanitaryInstalled = myC3DInit.IsStormAndSanitaryInstalled

                        'Only continue to parse the version-specific settings if this version of Civil 3D is installed
                        'If it is not, skip it
                        If Not .IsCivil3DInstalled Then
                            ' The year still gets a dictionary record, holding only its paths, the
                            ' installation flags and Update = False.
                            .Update = False
                            myLog.WriteLine("" & vbTab & vbTab & ">>> Civil 3D " & .VersionYear.ToString & " is not installed")
                            myLog.WriteLine("" & vbTab & vbTab & "    Remaining values for this version will be ignored")
                        Else
                            ' An installed year is updated unless its section sets Update to
                            ' False; BuildDefaultDictionary reaches the same result through
                            ' IsCivil3DInstalled.
                            .Update = CBool(myIniFile.GetINIString(iniFilename, sect, "Update", "True"))
                            myLog.WriteLine("" & vbTab & vbTab & ">>> Update = " & .Update.ToString)

                            .AddDesktopIcon = CBool(myIniFile.GetINIString(iniFilename, sect, "AddDesktopIcon", "True"))
                            myLog.WriteLine("" & vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)
                            .ForceUpdate = CBool(myIniFile.GetINIString(iniFilename, sect, "ForceUpdate", "False"))
                            myLog.WriteLine("" & vbTab & vbTab & ">>> ForceUpdate = " & .ForceUpdate.ToString)
                            ' These two are not per-version keys: each record takes the global
                            ' values read above, so a per-version section cannot override them.
                            .UpdateInSilentMode = iniGlobal.UpdateInSilentMode
                            myLog.WriteLine("" & vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)
                            .StartUpdateAutomatically = iniGlobal.StartUpdateAutomatically
                            myLog.WriteLine("" & vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)

                            .UpdateGroupPolicy = CBool(myIniFile.GetINIString(iniFilename, sect, "UpdateGroupPolicy", "False"))
                            myLog.WriteLine("" & vbTab & vbTab & ">>> UpdateGroupPolicy = " & .UpdateGroupPolicy.ToString)
                            .ScriptToRunAfterDownload = myIniFile.GetINIString(iniFilename, sect, "ScriptToRunAfterDownload", "")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> ScriptToRunAfterDownload = " & .ScriptToRunAfterDownload)
                            .ScriptToRunBeforeDownload = myIniFile.GetINIString(iniFilename, sect, "ScriptToRunBeforeDownload", "")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> ScriptToRunBeforeDownload = " & .ScriptToRunBeforeDownload)
                            .ScriptToRunAfterUpdate = myIniFile.GetINIString(iniFilename, sect, "ScriptToRunAfterUpdate", "")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> ScriptToRunAfterUpdate = " & .ScriptToRunAfterUpdate)
                            .ScriptToRunBeforeUpdate = myIniFile.GetINIString(iniFilename, sect, "ScriptToRunBeforeUpdate", "")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> ScriptToRunBeforeUpdate = " & .ScriptToRunBeforeUpdate)

                            .StateKitProfileName = myIniFile.GetINIString(iniFilename, sect, "ProfileName", "MELVARIA")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitProfileName = " & .StateKitProfileName)

                            ' Of the paths read here, only StateKit_SourceZIP, StateKit_DateFile
                            ' and StateKitIni_Deployed are passed through
                            ' clsWindowsShortcuts.ExpandEnvironmentVariable; the others are stored
                            ' as read. The fallback URL repeats the one in BuildDefaultDictionary,
                            ' so the two defaults change together.
                            .StateKit_SourceZIP = myIniFile.GetINIString(iniFilename, sect, "StateKit_SourceZIP", "https://www.cadd-resources.example/other/webdata/external/CaddResources/StateKit/MELVARIAStateKit_2021.zip")
                            Using wsh As New clsWindowsShortcuts
                                .StateKit_SourceZIP = wsh.ExpandEnvironmentVariable(.StateKit_SourceZIP)
                            End Using
                            myLog.WriteLine("" & vbTab & vbTab & ">>> StateKit_SourceZIP = " & .StateKit_SourceZIP)
                            .StateKit_DateFile = myIniFile.GetINIString(iniFilename, sect, "StateKit_DateFile", "https://www.cadd-resources.example/other/webdata/external/CaddResources/StateKit/update2022.txt")
                            Using wsh As New clsWindowsShortcuts
                                .StateKit_DateFile = wsh.ExpandEnvironmentVariable(.StateKit_DateFile)
                            End Using
                            myLog.WriteLine("" & vbTab & vbTab & ">>> StateKit_DateFile = " & .StateKit_DateFile)

                            .StateKitFolder_Download = myIniFile.GetINIString(iniFilename, sect, "StateKitFolder_Download", "MELVARIAStateKit_" & v.ToString)
                            myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitFolder_Download = " & .StateKitFolder_Download)
                            .StateKitIni_Download = myIniFile.GetINIString(iniFilename, sect, "StateKitIni_Download", "Source\App\MDTSK2022.bundle\Content\MELVARIAStatekit.ini")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitIni_Download = " & .StateKitIni_Download)
                            .StateKitIni_Deployed = myIniFile.GetINIString(iniFilename, sect, "StateKitIni_Deployed", "C:\ProgramData\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini")
                            Using wsh As New clsWindowsShortcuts
                                .StateKitIni_Deployed = wsh.ExpandEnvironmentVariable(.StateKitIni_Deployed)
                            End Using
                            myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitIni_Deployed = " & .StateKitIni_Deployed)
                            ' Same derivation as in BuildDefaultDictionary, but it starts from
                            ' StateKitIni_Deployed as returned by the call above.
                            Dim filename As String = System.IO.Path.GetFileNameWithoutExtension(.StateKitIni_Deployed) & "_" & v.ToString & "_Date.txt"
                            .StateKit_DateFile_Deployed = IO.Path.Combine(System.IO.Path.GetDirectoryName(.StateKitIni_Deployed), filename)
                            .StateKit_DateFile_Download = IO.Path.Combine(App_Temp_Path, filename)
                            myLog.WriteLine("" & vbTab & vbTab & ">>> StateKit_DateFile_Download = " & .StateKit_DateFile_Download)
                            myLog.WriteLine("" & vbTab & vbTab & ">>> StateKit_DateFile_Deployed = " & .StateKit_DateFile_Deployed)

                            .RegistryTextFile_Download = myIniFile.GetINIString(iniFilename, sect, "RegistryTextFile_Download", "")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> RegistryTextFile_Download = " & .RegistryTextFile_Download)
                            ' The version ID and the registry folder come from shared sections
                            ' whose key is the year itself, for example key 2023 in
                            ' C3D_VERSION_ID, not from the per-version section.
                            .Civil3DVersionID = myIniFile.GetINIString(iniFilename, INI_SECTION_VERSION, v.ToString, "R24.1")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> Civil 3D Version ID = " & .Civil3DVersionID)
                            .Civil3DRegistryFolder = myIniFile.GetINIString(iniFilename, INI_SECTION_REGISTRY, v.ToString, "ACAD-5100:409")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> Civil 3D Registry Folder = " & .Civil3DRegistryFolder)

                            .Civil3D_Shortcut = myIniFile.GetINIString(iniFilename, sect, "Civil3D_Shortcut", "")
                            myLog.WriteLine("" & vbTab & vbTab & ">>> Civil3D_Shortcut = " & .Civil3D_Shortcut)
                        End If
                        'Add the version options to the dictionary
                        myAppDict.Add(v, myAppParams)

                        myLog.WriteLine("")
                    End With
                Next
            End Using
        Else
            ' When the file is missing, the method builds the defaults and returns early, so
            ' BuildDefaultDictionary writes the closing log lines and DefaultIniFile stays "".
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("Ini file not found")
            myLog.WriteLine("Default dictionary will be used")
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("")
            BuildDefaultDictionary()
            Return
        End If
        myLog.WriteLine("Dictionary Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")
    End Sub
    ''' <summary>
    ''' Replaces the record for UpdatedOptions.VersionYear, or adds it if absent, so a year can
    ''' enter the dictionary without being added to myVersionList. Returns "" on success, otherwise
    ''' the logged error text. If no builder has run, myAppDict is Nothing, and the resulting
    ''' exception is caught and reported the same way.
    ''' </summary>
    Public Function UpdateVersion(UpdatedOptions As VersionOptions) As String
        Dim ErrMsg As String = ""

        Try
            'First remove the version from the collection
            If myAppDict.ContainsKey(UpdatedOptions.VersionYear) Then
                myAppDict.Remove(UpdatedOptions.VersionYear)
            End If
            'Now add the updated version options
            myAppDict.Add(UpdatedOptions.VersionYear, UpdatedOptions)
            Return ""
        Catch ex As Exception
            ErrMsg = "Exception updating options for Civil 3D " & UpdatedOptions.VersionYear.ToString & vbCrLf & ex.Message
            myLog.WriteError(ErrMsg, "clsAppOptions", "UpdateVersion")
            Return ErrMsg
        End Try
    End Function
    Private Function DefaultCivil3DPath(VersionYear As Integer) As String
        ' For year 2023, YYYY in the template is replaced to give the 2023 install folder. This is
        ' the fallback when the Civil3DPath key is absent, and the only value when there is no ini
        ' file.
        Return Replace("C:\Program Files\Autodesk\AutoCAD YYYY\acad.exe", "YYYY", VersionYear.ToString)
    End Function
    Private Function DefaultStormAndSanitaryPath(VersionYear As Integer) As String
        ' Same substitution, giving the StormAndSanitaryPath default for the year.
        Return Replace("C:\Program Files (x86)\Autodesk\SSA YYYY\StormSanitary.exe", "YYYY", VersionYear.ToString)
    End Function
    ''' <summary>
    ''' Looks up the record by year. A KeyNotFoundException for a missing year, or a
    ''' NullReferenceException before any builder ran, is caught. Because VersionOptions is a
    ''' Structure, Nothing here is an all-default record, with VersionYear 0, every Boolean False
    ''' and strings Nothing, so callers can test for VersionYear = 0.
    ''' </summary>
    Public Function GetVersionOptions(VersionYear As Integer) As VersionOptions
        'Will return Nothing if no entry exists for VersionYear
        Try
            Return myAppDict(VersionYear)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a copy of the structure, so changing fields on the result does not change the stored
    ''' settings.
    ''' </summary>
    Public ReadOnly Property GlobalSettings As GlobalOptions
        Get
            Return iniGlobal
        End Get
    End Property
    ''' <summary>
    ''' Returns the list itself, not a copy, so a caller that adds or removes years changes the
    ''' stored list until the next builder call clears and refills it.
    ''' </summary>
    Public ReadOnly Property VersionList As List(Of Integer)
        Get
            Return myVersionList
        End Get
    End Property
End Class
