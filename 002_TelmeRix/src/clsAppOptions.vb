''' <summary>
''' Holds the updater's settings: one global options record plus one options record per supported
''' version year, kept in a dictionary keyed by that year. ParseCommandLine yields an ini path from
''' the arguments, and either BuildDefaultDictionary or BuildDictionaryFromIni fills the global
''' record, the year list and the dictionary; the ini builder falls back to the default builder when
''' its file is missing. Each builder first registers the year with myC3DInit and myC3DConfig and
''' only then records what was found. Callers read entries through GetVersionOptions and write them
''' back through UpdateVersion, both of which need a builder to have run first.
''' </summary>
Public Class clsAppOptions

    ''' <summary>
    ''' The literal "YYYY" is a placeholder, replaced by the year when each version section is read,
    ''' so 2022 reads section "C3D_2022_OPTIONS".
    ''' </summary>
    Private Const INI_SECTION As String = "C3D_YYYY_OPTIONS"
    Private Const INI_SECTION_GLOBAL As String = "GLOBAL_OPTIONS"
    ''' <summary>
    ''' In this section and the profile-folder section the keys are year numbers, so one section
    ''' serves every version instead of each year's own section.
    ''' </summary>
    Private Const INI_SECTION_VERSION As String = "C3D_VERSION_ID"
    Private Const INI_SECTION_REGISTRY As String = "PROFILE_FOLDERS"

    ''' <summary>
    ''' Filled only by the two builders, in the order the years are listed; the dictionary gets one
    ''' entry per year in this list.
    ''' </summary>
    Private myVersionList As New List(Of Integer)

    ''' <summary>
    ''' Filled completely by whichever builder ran last; GlobalSettings hands out a copy, because
    ''' this is a structure.
    ''' </summary>
    Private iniGlobal As GlobalOptions

    ''' <summary>
    ''' Scratch record used while building each year's entry; because VersionOptions is a structure,
    ''' myAppDict.Add stores a copy, so reusing this variable does not alter entries already added.
    ''' </summary>
    Private myAppParams As VersionOptions
    ''' <summary>
    ''' Rebuilt from scratch by each builder, so entries from an earlier build are discarded.
    ''' </summary>
    Private myAppDict As Dictionary(Of Integer, VersionOptions)

    ''' <summary>
    ''' Settings that apply to all version years; BuildDictionaryFromIni copies UpdateInSilentMode
    ''' and StartUpdateAutomatically from here into each installed year's record.
    ''' </summary>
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
        Public StateKit_HasApps As Boolean
        Public isMELVARIAComputer As Boolean

    End Structure

    ''' <summary>
    ''' Per-year settings; for a year whose IsCivil3DInstalled is False the ini builder leaves every
    ''' field after the detection results at its structure default.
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
        Public Release As String
        Public NewestUpdateDate As Date

    End Structure

    ''' <summary>
    ''' Returns the text after "=" in the first argument containing "-ini", "" to use the default
    ''' ini, or Nothing after showing the usage box for "-?".
    ''' </summary>
    Public Function ParseCommandLine() As String
        'Read and verify command line arguments
        Dim Argument As String

        ' With no arguments beyond the program's own name the loop is skipped and "" is returned.
        If Environment.GetCommandLineArgs.Count > 1 Then
            For Each Argument In Environment.GetCommandLineArgs
                ' Select Case True runs the first Case whose condition is True, and the loop
                ' returns on the first matching argument, so whichever of "-ini" or "-?" comes
                ' first decides the result.
                Select Case True
                    ' InStr with CompareMethod.Text matches anywhere in the argument and ignores
                    ' case, so "-INI=x" is accepted too.
                    Case InStr(Argument, "-ini", CompareMethod.Text) > 0
                        ' Without "=" there is no path, and "" selects the default ini.
                        Dim ArgumentParts As String() = Split(Argument, "=")
                        ' For "-ini=C:\cfg\a.ini" Split gives two parts, UBound is 1, and part 1,
                        ' the path, is returned; with a second "=" in the argument only the text
                        ' up to it is returned.
                        If UBound(ArgumentParts) < 1 Then Return ""
                        Return ArgumentParts(1)
                    Case InStr(Argument, "-?", CompareMethod.Text) > 0
                        MsgBox("" & My.Application.Info.ProductName & " usage:" & vbNewLine & "[-ini=<full path to parameter ini file>]Optional .ini file containing custom download and update settings")
                        ' Nothing rather than "" lets the caller tell a help request apart from a
                        ' request for the default ini.
                        Return Nothing
                End Select
            Next
        End If

        ' Reached when no argument matched either switch, which selects the default ini just as a
        ' bare "-ini" does.
        Return ""
    End Function

    ''' <summary>
    ''' Fills the global record and a single year's entry with built-in values, with no ini
    ''' involved; also called by BuildDictionaryFromIni when its file does not exist.
    ''' </summary>
    Public Sub BuildDefaultDictionary()

        myAppDict = New Dictionary(Of Integer, VersionOptions)
        myLog.WriteLine("")
        myLog.WriteLine("-------------------------------------------------------------------------")
        myLog.WriteLine("Initializing Default Dictionary")

        With iniGlobal
            .isMELVARIAComputer = True
            ' An empty DefaultIniFile records that no ini file supplied these values.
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

            .HelpURL = IO.Path.Combine(My.Application.Info.DirectoryPath, "MELVARIA StateKit Updater User's Guide.pdf")
            .WhatsNewURL = ""

            .StateKit_HasApps = False

        End With

        ' The list is reset to the one built-in year, so years from an earlier ini build do not
        ' remain.
        myVersionList.Clear()
        myVersionList.Add("2022")

        Dim i As Integer
        Dim myC3DInfo As clsCivil3D_Initalization.Civil3DParameters

        For Each i In myVersionList
            myLog.WriteLine("" & vbTab & "-> " & "Dictionary for: " & i.ToString)

            ' The year is registered with an empty ini name before its detection results are
            ' fetched; the ini builder passes the file name at the same step.
            myC3DInit.AddVersion(i, "")
            myC3DInfo = myC3DInit.GetC3DVersion(i)
            myC3DConfig.SetVersion(i)

            With myAppParams
                .VersionYear = i
                .NewestUpdateDate = CDate(DATE_MIN)

                .IsCivil3DInstalled = myC3DInfo.isInstalled
                .IsUpdatePending = False
                .IsCivil3DInitialized = myC3DInit.IsCivil3DInitialized()
                .IsStormAndSanitaryInstalled = myC3DInit.IsStormAndSanitaryInstalled(i)

                ' Update follows detection, so a year found not installed is not marked for
                ' update, matching the ini builder's rule.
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

                .StateKit_SourceZIP = "https://cadd-resources.example/StateKit/MELVARIAStateKit_2021.zip"
                .StateKit_DateFile = "https://cadd-resources.example/StateKit/update2022.txt"
                .StateKitProfileName = "MELVARIA"

                .StateKitFolder_Download = "MELVARIAStateKit_" & i.ToString
                .StateKitIni_Download = "Source\App\MDTSK2022.bundle\Content\MELVARIAStatekit.ini"

                .StateKitIni_Deployed = "C:\ProgramData\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini"

                ' For the default deployed ini this gives "MELVARIAStatekit_2022_Date.txt". The
                ' deployed copy sits beside the deployed ini, and the downloaded copy goes under
                ' App_Temp_Path.
                Dim FileOnlyName As String = IO.Path.GetFileNameWithoutExtension(.StateKitIni_Deployed) & "_" & i.ToString & "_Date.txt"
                ' The deployed date file takes the deployed ini's folder, so moving
                ' StateKitIni_Deployed moves it too.
                .StateKit_DateFile_Deployed = IO.Path.Combine(IO.Path.GetDirectoryName(.StateKitIni_Deployed), FileOnlyName)
                .StateKit_DateFile_Download = IO.Path.Combine(App_Temp_Path, FileOnlyName)

                .RegistryTextFile_Download = ""

                .Civil3DVersionID = "R24.1"
                .Civil3DRegistryFolder = "ACAD-5100:409"
                .Civil3D_Shortcut = ""

                .Civil3DPath = DefaultCivil3DPath(i)
                .StormAndSanitaryPath = DefaultStormAndSanitaryPath(i)

                .Release = ""

            End With
            ' myAppParams is not reset between years, so each year starts from the previous year's
            ' values, though every field is assigned again here.
            myAppDict.Add(i, myAppParams)
            myLog.WriteLine("")
        Next

        myLog.WriteLine("Default Dictionary Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")

    End Sub

    ''' <summary>
    ''' Reads the global section, splits its version list, then reads one section per listed year
    ''' plus the shared version-ID and profile-folder sections, adding one dictionary entry per
    ''' year.
    ''' </summary>
    Public Sub BuildDictionaryFromIni(ByVal iniFilename As String)

        myAppDict = New Dictionary(Of Integer, VersionOptions)

        myLog.WriteLine("")
        myLog.WriteLine("Initializing Dictionary from ini file")
        myLog.WriteLine("" & vbTab & "-> " & iniFilename)

        ' A missing file hands everything to the default builder, which leaves DefaultIniFile
        ' empty so callers can see that no ini was used.
        If IO.File.Exists(iniFilename) = False Then
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("Ini file not found")
            myLog.WriteLine("Default dictionary will be used")
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("")
            Call BuildDefaultDictionary()
            Exit Sub
        End If

        ' The Using block disposes the ini reader after the last year has been read, even if a
        ' conversion throws.
        Using INI As New clsIniFile

            Dim myVersionYear As Integer
            ' SectionName starts on the global section and is reassigned per year inside the
            ' version loop.
            Dim SectionName As String = INI_SECTION_GLOBAL

            myLog.WriteLine("" & vbTab & "-> " & "Global Settings")

            With iniGlobal

                .isMELVARIAComputer = True
                ' DefaultIniFile keeps the path actually read, unlike the default builder's empty
                ' value.
                .DefaultIniFile = iniFilename

                ' The fourth argument is the fallback passed to GetINIString; CBool throws
                ' InvalidCastException if the value read is not a Boolean or numeric string.
                .UpdateInSilentMode = CBool(INI.GetINIString(iniFilename, SectionName, "UpdateInSilentMode", "False"))
                myLog.WriteLine("" & vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)

                .StartUpdateAutomatically = CBool(INI.GetINIString(iniFilename, SectionName, "StartUpdateAutomatically", "False"))
                myLog.WriteLine("" & vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)

                .AddDesktopIcon = CBool(INI.GetINIString(iniFilename, SectionName, "AddDesktopIcon", "True"))
                myLog.WriteLine("" & vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)

                ' Defaults to "2022" when the key is absent, so an ini without this key gives the
                ' same single year as the default dictionary.
                .SupportedVersions = INI.GetINIString(iniFilename, SectionName, "SupportedVersions", "2022")
                myLog.WriteLine("" & vbTab & vbTab & ">>> SupportedVersions = " & .SupportedVersions)
                ' SupportedVersions is a comma list, so "2021, 2022" becomes 2021 and 2022, with
                ' Trim removing the spaces. Empty entries are skipped; a non-numeric entry makes
                ' CInt throw. A year listed twice makes myAppDict.Add throw ArgumentException
                ' further down.
                Dim VersionAsString As String() = Split(.SupportedVersions, ",")
                myVersionList.Clear()
                For i = LBound(VersionAsString) To UBound(VersionAsString)
                    If Trim(VersionAsString(i)).Length > 0 Then myVersionList.Add(CInt(Trim(VersionAsString(i))))
                Next

                .DownloadsFolder = INI.GetINIString(iniFilename, SectionName, "DownloadsFolder", "C:\ZENLABEX\StateKit\Downloads")
                myLog.WriteLine("" & vbTab & vbTab & ">>> DownloadsFolder = " & .DownloadsFolder)

                .StateKitHomeFolder = INI.GetINIString(iniFilename, SectionName, "StateKitHomeFolder", "C:\ZENLABEX\StateKit")
                myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitHomeFolder = " & .StateKitHomeFolder)

                .WhatsNewURL = INI.GetINIString(iniFilename, SectionName, "WhatsNewURL", "")
                myLog.WriteLine("" & vbTab & vbTab & ">>> WhatsNewURL = " & .WhatsNewURL)

                ' HelpURL is not read from the ini; it always points to a file beside the running
                ' executable.
                .HelpURL = IO.Path.Combine(My.Application.Info.DirectoryPath, "MELVARIA StateKit Updater User's Guide.pdf")
                myLog.WriteLine("" & vbTab & vbTab & ">>> HelpURL = " & .HelpURL)

                .StateKit_HasApps = CBool(INI.GetINIString(iniFilename, SectionName, "StateKit_HasApps", "False"))
                myLog.WriteLine("" & vbTab & vbTab & ">>> StateKit_HasApps = " & .StateKit_HasApps.ToString)

            End With

            myLog.WriteLine("")

            Dim C3DInfo As clsCivil3D_Initalization.Civil3DParameters
            Dim SSAInfo As clsCivil3D_Initalization.SSAParameters

            ' Years are processed in the order listed in SupportedVersions.
            For Each myVersionYear In myVersionList
                myLog.WriteLine("" & vbTab & "-> " & myVersionYear.ToString)

                ' The ini file name goes to AddVersion here, so the results fetched next can
                ' reflect that file.
                myC3DInit.AddVersion(myVersionYear, iniFilename)
                C3DInfo = myC3DInit.GetC3DVersion(myVersionYear)
                SSAInfo = myC3DInit.GetSSAVersion(myVersionYear)

                myC3DConfig.SetVersion(myVersionYear)

                SectionName = Replace(INI_SECTION, "YYYY", myVersionYear.ToString)

                ' Each year starts from empty options, so a year whose Civil 3D is not installed
                ' keeps none of the previous year's values.
                myAppParams = New VersionOptions
                With myAppParams
                    .VersionYear = myVersionYear
                    .IsUpdatePending = False
                    .Civil3DPath = C3DInfo.Path
                    .StormAndSanitaryPath = SSAInfo.StormSanitaryPath
                    .IsCivil3DInstalled = C3DInfo.isInstalled
                    .IsCivil3DInitialized = C3DInfo.isIntialized
                    .IsStormAndSanitaryInstalled = SSAInfo.isInstalled

                    ' An uninstalled year is still added to the dictionary, but only with its
                    ' detection results and Update set to False.
                    If .IsCivil3DInstalled = False Then
                        .Update = False
                        myLog.WriteLine("" & vbTab & vbTab & ">>> Civil 3D " & .VersionYear.ToString & " is not installed")
                        myLog.WriteLine("" & vbTab & vbTab & "    Remaining values for this version will be ignored")

                    Else

                        ' Update defaults to True, so every installed year is updated unless its
                        ' section says otherwise.
                        .Update = CBool(INI.GetINIString(iniFilename, SectionName, "Update", "True"))
                        myLog.WriteLine("" & vbTab & vbTab & ">>> Update = " & .Update.ToString)

                        .AddDesktopIcon = CBool(INI.GetINIString(iniFilename, SectionName, "AddDesktopIcon", "True"))
                        myLog.WriteLine("" & vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)

                        .ForceUpdate = CBool(INI.GetINIString(iniFilename, SectionName, "ForceUpdate", "False"))
                        myLog.WriteLine("" & vbTab & vbTab & ">>> ForceUpdate = " & .ForceUpdate.ToString)

                        ' These two values come from the global section, not the year's own
                        ' section.
                        .UpdateInSilentMode = iniGlobal.UpdateInSilentMode
                        myLog.WriteLine("" & vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)

                        .StartUpdateAutomatically = iniGlobal.StartUpdateAutomatically
                        myLog.WriteLine("" & vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)

                        .UpdateGroupPolicy = CBool(INI.GetINIString(iniFilename, SectionName, "UpdateGroupPolicy", "False"))
                        myLog.WriteLine("" & vbTab & vbTab & ">>> UpdateGroupPolicy = " & .UpdateGroupPolicy.ToString)

                        .ScriptToRunAfterDownload = INI.GetINIString(iniFilename, SectionName, "ScriptToRunAfterDownload", "")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> ScriptToRunAfterDownload = " & .ScriptToRunAfterDownload)

                        .ScriptToRunBeforeDownload = INI.GetINIString(iniFilename, SectionName, "ScriptToRunBeforeDownload", "")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> ScriptToRunBeforeDownload = " & .ScriptToRunBeforeDownload)

                        .ScriptToRunAfterUpdate = INI.GetINIString(iniFilename, SectionName, "ScriptToRunAfterUpdate", "")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> ScriptToRunAfterUpdate = " & .ScriptToRunAfterUpdate)

                        .ScriptToRunBeforeUpdate = INI.GetINIString(iniFilename, SectionName, "ScriptToRunBeforeUpdate", "")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> ScriptToRunBeforeUpdate = " & .ScriptToRunBeforeUpdate)

                        .StateKitProfileName = INI.GetINIString(iniFilename, SectionName, "ProfileName", "MELVARIA")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitProfileName = " & .StateKitProfileName)

                        .StateKit_SourceZIP = INI.GetINIString(iniFilename, SectionName, "StateKit_SourceZIP", "https://cadd-resources.example/StateKit/MELVARIAStateKit_2021.zip")
                        ' ExpandEnvironmentVariable is applied only to StateKit_SourceZIP,
                        ' StateKit_DateFile and StateKitIni_Deployed; the other values are kept
                        ' exactly as read.
                        Using myPath As New clsWindowsShortcuts
                            .StateKit_SourceZIP = myPath.ExpandEnvironmentVariable(.StateKit_SourceZIP)
                        End Using
                        myLog.WriteLine("" & vbTab & vbTab & ">>> StateKit_SourceZIP = " & .StateKit_SourceZIP)

                        .StateKit_DateFile = INI.GetINIString(iniFilename, SectionName, "StateKit_DateFile", "https://cadd-resources.example/StateKit/update2022.txt")
                        Using myPath As New clsWindowsShortcuts
                            .StateKit_DateFile = myPath.ExpandEnvironmentVariable(.StateKit_DateFile)
                        End Using
                        myLog.WriteLine("" & vbTab & vbTab & ">>> StateKit_DateFile = " & .StateKit_DateFile)

                        .StateKitFolder_Download = INI.GetINIString(iniFilename, SectionName, "StateKitFolder_Download", "MELVARIAStateKit_" & myVersionYear.ToString)
                        myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitFolder_Download = " & .StateKitFolder_Download)

                        .StateKitIni_Download = INI.GetINIString(iniFilename, SectionName, "StateKitIni_Download", "Source\App\MDTSK2022.bundle\Content\MELVARIAStatekit.ini")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitIni_Download = " & .StateKitIni_Download)

                        .StateKitIni_Deployed = INI.GetINIString(iniFilename, SectionName, "StateKitIni_Deployed", "C:\ProgramData\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini")
                        Using myPath As New clsWindowsShortcuts
                            .StateKitIni_Deployed = myPath.ExpandEnvironmentVariable(.StateKitIni_Deployed)
                        End Using
                        myLog.WriteLine("" & vbTab & vbTab & ">>> StateKitIni_Deployed = " & .StateKitIni_Deployed)

                        ' Derived after expansion, so a deployed ini of "D:\Plugins\Kit.ini" for
                        ' 2023 gives "D:\Plugins\Kit_2023_Date.txt" as the deployed date file, and
                        ' "Kit_2023_Date.txt" under App_Temp_Path as the downloaded one.
                        Dim FileOnlyName As String = IO.Path.GetFileNameWithoutExtension(.StateKitIni_Deployed) & "_" & myVersionYear.ToString & "_Date.txt"
                        .StateKit_DateFile_Deployed = IO.Path.Combine(IO.Path.GetDirectoryName(.StateKitIni_Deployed), FileOnlyName)
                        .StateKit_DateFile_Download = IO.Path.Combine(App_Temp_Path, FileOnlyName)
                        myLog.WriteLine("" & vbTab & vbTab & ">>> StateKit_DateFile_Download = " & .StateKit_DateFile_Download)
                        myLog.WriteLine("" & vbTab & vbTab & ">>> StateKit_DateFile_Deployed = " & .StateKit_DateFile_Deployed)

                        .RegistryTextFile_Download = INI.GetINIString(iniFilename, SectionName, "RegistryTextFile_Download", "")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> RegistryTextFile_Download = " & .RegistryTextFile_Download)

                        ' Read from the shared version-ID section by year number; the profile
                        ' folder below follows the same pattern in its own section.
                        .Civil3DVersionID = INI.GetINIString(iniFilename, INI_SECTION_VERSION, myVersionYear.ToString, "R24.1")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> Civil 3D Version ID = " & .Civil3DVersionID)

                        .Civil3DRegistryFolder = INI.GetINIString(iniFilename, INI_SECTION_REGISTRY, myVersionYear.ToString, "ACAD-5100:409")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> Civil 3D Registry Folder = " & .Civil3DRegistryFolder)

                        .Civil3D_Shortcut = INI.GetINIString(iniFilename, SectionName, "Civil3D_Shortcut", "")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> Civil3D_Shortcut = " & .Civil3D_Shortcut)

                        .Release = INI.GetINIString(iniFilename, SectionName, "Release", "")
                        myLog.WriteLine("" & vbTab & vbTab & ">>> Release = " & .Release)

                    End If

                End With

                myAppDict.Add(myVersionYear, myAppParams)

                myLog.WriteLine("")

            Next

        End Using

        myLog.WriteLine("Dictionary Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")

    End Sub

    ''' <summary>
    ''' Replaces the stored entry for the record's year or adds one if absent; returns "" on success
    ''' or the logged error text.
    ''' </summary>
    Public Function UpdateVersion(ByVal UpdatedOptions As VersionOptions) As String

        Dim errMsg As String = ""

        Try

            ' Remove then Add gives the same result as assigning through the indexer, and works
            ' whether or not the year was built.
            If myAppDict.ContainsKey(UpdatedOptions.VersionYear) Then
                myAppDict.Remove(UpdatedOptions.VersionYear)
            End If
            myAppDict.Add(UpdatedOptions.VersionYear, UpdatedOptions)

            Return ""

        Catch ex As Exception
            ' An exception here, for example myAppDict still Nothing because no builder ran, is
            ' logged and returned rather than thrown.
            errMsg = "Exception updating options for Civil 3D " & UpdatedOptions.VersionYear.ToString & vbNewLine & ex.Message
            myLog.WriteError(errMsg, "clsAppOptions", "UpdateVersion")
            Return errMsg
        End Try

    End Function

    Private Function DefaultCivil3DPath(ByVal VersionYear As Integer) As String

        ' Substitutes the year into a fixed install path, so 2023 gives "...\AutoCAD
        ' 2023\acad.exe".
        Return Replace("C:\Program Files\Autodesk\AutoCAD YYYY\acad.exe", "YYYY", VersionYear.ToString)

    End Function

    Private Function DefaultStormAndSanitaryPath(ByVal VersionYear As Integer) As String

        ' Same substitution as DefaultCivil3DPath, giving "...\SSA 2023\StormSanitary.exe" for
        ' 2023.
        Return Replace("C:\Program Files (x86)\Autodesk\SSA YYYY\StormSanitary.exe", "YYYY", VersionYear.ToString)

    End Function

    ''' <summary>
    ''' Returns a copy of the year's record; callers must pass a changed record to UpdateVersion for
    ''' it to be stored.
    ''' </summary>
    Public Function GetVersionOptions(ByVal VersionYear As Integer) As VersionOptions
        Try
            ' An unknown year raises KeyNotFoundException, and no builder yet raises
            ' NullReferenceException; both yield an empty record with VersionYear 0, Update False
            ' and Nothing strings.
            Return myAppDict.Item(VersionYear)
        Catch ex As Exception
            Return New VersionOptions
        End Try
    End Function

#Region "Properties"

    Public ReadOnly Property GlobalSettings As GlobalOptions
        Get
            Return iniGlobal
        End Get
    End Property

    Public ReadOnly Property VersionList As List(Of Integer)
        Get
            ' Returns the live list, not a copy, so a later build clearing it changes what
            ' existing holders see.
            Return myVersionList
        End Get
    End Property

#End Region

End Class
