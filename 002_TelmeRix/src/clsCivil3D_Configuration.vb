Imports Ionic.Zip
Imports System.Threading
Imports TelmeRix.clsCivil3D_Initalization

''' <summary>
''' Manages the state kit for one Civil 3D version year. SetVersion derives the paths for that year
''' and reads the downloaded and the deployed ini files into paired parameter and section fields.
''' The public update, remove and download methods each call SetVersion again before they act, so
''' they work on freshly loaded state for the year passed in. The string-returning operations report
''' failure as a non-empty message and success as an empty string.
''' </summary>
Public Class clsCivil3D_Configuration
    Implements IDisposable
    ''' <summary>
    ''' SetVersion replaces the "YYYY" token with the version year. For 2024 this gives
    ''' "%APPDATA%\Autodesk\C3D 2024\enu\Support\Profiles\". The environment variable stays
    ''' unexpanded in CurrentVersionProfile and is expanded only when ProfileUserPath is built from
    ''' it.
    ''' </summary>
    Private Const PROFILE_PATH As String = "%APPDATA%\Autodesk\C3D YYYY\enu\Support\Profiles\"
    ''' <summary>
    ''' SetVersion replaces "RRRR" with Civil3DVersionID and "AAAA" with Civil3DRegistryFolder, then
    ''' appends the profile name. The key is relative: RemoveRegistryProfile removes it under HKCU.
    ''' </summary>
    Private Const PROFILE_REGISTRY_PATH As String = "SOFTWARE\Autodesk\AutoCAD\RRRR\AAAA\Profiles\"
    ''' <summary>
    ''' UpdatePostProcess replaces "YYYY" with each version year in its list and runs the resulting
    ''' batch file only when it exists on disk.
    ''' </summary>
    Private Const ENDING_SCRIPT As String = "C:\ProgramData\Autodesk\ApplicationPlugins\MDTSKYYYY.bundle\Content\Tools\ScriptRun.bat"
    ''' <summary>
    ''' Holds the paths for the year last passed to SetVersion. SetVersion writes an empty string
    ''' wherever the version options leave a value undefined, so later Length and File.Exists checks
    ''' never see Nothing in these fields.
    ''' </summary>
    Structure Civil3DConfiguration
        Public VersionYear As Integer
        Public DownloadPath As String
        Public IniPathDownload As String
        Public IniPathDeployed As String
        Public DateFileDownload As String
        Public DateFileDeployed As String
        ''' <summary>
        ''' Both profile fields are emptied when no profile name is configured, and
        ''' RemoveRegistryProfile then skips the folder and the registry steps.
        ''' </summary>
        Public ProfileRegistryPath As String
        Public ProfileUserPath As String
        ''' <summary>
        ''' Set to whether the download ini was found and read. IsRepairable returns this value.
        ''' </summary>
        Public isRepairable As Boolean
    End Structure
    ''' <summary>
    ''' Keeps the profile folder with %APPDATA% still unexpanded. IsProfileInstalled reads it, so
    ''' that method depends on SetVersion having run first.
    ''' </summary>
    Private CurrentVersionProfile As String = ""
    ''' <summary>
    ''' Holds the values read from one ini file and its companion date/version file.
    ''' ClearIniParameters supplies the defaults. ConfigurationExists becomes True only when the ini
    ''' file exists and every read in LoadIniParameters finished without an exception.
    ''' </summary>
    Structure IniParameters
        Public LastUpdateInstalled As Date
        Public StateKitVersion As String
        Public RegistrySettings As String
        Public UpdatePath As String
        Public FileRemoveList As String
        Public IniFilenameDownload As String
        Public IniFilenameDepolyed As String
        Public DateFilename As String
        Public ConfigurationExists As Boolean
        ''' <summary>
        ''' Stays "-1" when the CIVIL3D section has no Patch_Version key or when nothing was read.
        ''' </summary>
        Public TargetC3DPatch As String
    End Structure

    ''' <summary>
    ''' Describes one named ini section, that is, one copy or removal unit. SourcePath is relative
    ''' to the update folder, and TargetPath is absolute after environment expansion.
    ''' </summary>
    Structure ConfigUpdatePath
        Public SectionName As String
        Public SourcePath As String
        Public TargetPath As String
        Public CreateFolder As Boolean
        Public Overwrite As Boolean
        Public ClearFirst As Boolean
        ''' <summary>
        ''' UpdatePath combined with SourcePath. UpdatesCopy copies from this path, and
        ''' RemoveStateKitFiles uses only its file name, for desktop shortcuts.
        ''' </summary>
        Public SourceFullPath As String
    End Structure
    ''' <summary>
    ''' SectionNames keeps the order from the CONFIGURATION list, and SectionDict maps the same
    ''' names to their settings. After a successful load, Count equals the number of stored
    ''' sections. A missing file or a failed load leaves Count at 0 and both collections Nothing.
    ''' </summary>
    Structure ConfigurationSectionData
        Public Count As Integer
        Public SectionNames As List(Of String)
        Public SectionDict As Dictionary(Of String, ConfigUpdatePath)
    End Structure

    ''' <summary>
    ''' Both parameter sets start with the ClearIniParameters defaults, so the date checks see the
    ''' DATE_MIN sentinel before any ini has been read.
    ''' </summary>
    Private myIniParamsDeployed As IniParameters = ClearIniParameters()
    Private myIniParamsDownload As IniParameters = ClearIniParameters()
    ''' <summary>
    ''' These structure fields start with Count 0 and Nothing collections until SetVersion loads
    ''' them. Every reader checks Count first, because a Count above zero can only come from a load
    ''' that created both collections.
    ''' </summary>
    Private myConfigSectionsDeployed As ConfigurationSectionData
    Private myConfigSectionsDownload As ConfigurationSectionData
    Private myC3DConfig As Civil3DConfiguration


    Private Const MY_CLASS_NAME As String = "clsCivil3D_Configuration"
    Private MY_SUBNAME As String
    Private strError As String


    ''' <summary>
    ''' Does no set-up. The query methods give meaningful answers only after SetVersion, or one of
    ''' the operations that calls it, has run.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Rebuilds all per-year state. It resolves the paths into myC3DConfig, loads both ini
    ''' parameter sets from those paths, then loads the section lists of whichever ini files were
    ''' read. The order matters: LoadDeployedIni and LoadDownloadIni read myC3DConfig, and
    ''' LoadIniSections needs the UpdatePath that the parameter load produced.
    ''' </summary>
    Public Sub SetVersion(VersionYear As Integer)
        ' Replaces the shared myVersionOptions. LoadIniParameters reads it to build UpdatePath, so
        ' it must be assigned before the loads below.
        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)

        CurrentVersionProfile = Replace(PROFILE_PATH, "YYYY", VersionYear.ToString)

        With myC3DConfig
            .VersionYear = VersionYear

            'Settings and Parameters
            If IsNothing(myVersionOptions.StateKitIni_Download) Then
                ' With no download ini name configured, both download paths stay empty. IniOrTxt
                ' then returns the empty string unchanged, and IsDownloaded reports False.
                .IniPathDownload = ""
                .DownloadPath = ""
            Else
                ' The download folder is the global downloads folder plus the per-year kit folder,
                ' and the download ini sits directly inside it.
                .DownloadPath = IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
                .IniPathDownload = IO.Path.Combine(.DownloadPath, myVersionOptions.StateKitIni_Download)
            End If

            If IsNothing(myVersionOptions.StateKitIni_Deployed) Then
                .IniPathDeployed = ""
            Else
                ' The deployed ini name is used exactly as configured; it is not combined with any
                ' folder.
                .IniPathDeployed = myVersionOptions.StateKitIni_Deployed
            End If

            ' If only the twin file with the other extension exists (.ini versus .txt), the stored
            ' path switches to that twin.
            .IniPathDownload = IniOrTxt(.IniPathDownload)
            .IniPathDeployed = IniOrTxt(.IniPathDeployed)

            If IsNothing(myVersionOptions.StateKit_DateFile_Download) Then
                .DateFileDownload = ""
            Else
                .DateFileDownload = myVersionOptions.StateKit_DateFile_Download
            End If

            If IsNothing(myVersionOptions.StateKit_DateFile_Deployed) Then
                .DateFileDeployed = ""
            Else
                .DateFileDeployed = myVersionOptions.StateKit_DateFile_Deployed
            End If

            'Registry and User Path for profile
            .ProfileRegistryPath = Replace(PROFILE_REGISTRY_PATH, "RRRR", myVersionOptions.Civil3DVersionID)
            ' With Civil3DVersionID "X" and Civil3DRegistryFolder "Y", the result is
            ' "SOFTWARE\Autodesk\AutoCAD\X\Y\Profiles\".
            .ProfileRegistryPath = Replace(.ProfileRegistryPath, "AAAA", myVersionOptions.Civil3DRegistryFolder)

            .ProfileUserPath = CurrentVersionProfile
            Using myShortCuts As New clsWindowsShortcuts
                ' The user path keeps the expanded form, and RemoveRegistryProfile deletes the
                ' folder at that expanded path.
                .ProfileUserPath = myShortCuts.ExpandEnvironmentVariable(.ProfileUserPath)
            End Using


            If Not IsNothing(myVersionOptions.StateKitProfileName) Then
                ' For 2022 the registry key wraps the profile name in "<<" and ">>"; the folder
                ' name never does. With the name "Kit", the key ends in "Profiles\<<Kit>>" for
                ' 2022 and in "Profiles\Kit" for other years.
                If VersionYear = 2022 Then
                    .ProfileRegistryPath &= "<<" & myVersionOptions.StateKitProfileName & ">>"
                    .ProfileUserPath = IO.Path.Combine(.ProfileUserPath, myVersionOptions.StateKitProfileName)
                Else
                    .ProfileRegistryPath &= myVersionOptions.StateKitProfileName
                    .ProfileUserPath = IO.Path.Combine(.ProfileUserPath, myVersionOptions.StateKitProfileName)
                End If
            Else
                ' With no profile name, both paths are blanked so that profile removal has nothing
                ' to act on.
                .ProfileRegistryPath = ""
                .ProfileUserPath = ""
            End If


            'Load Ini File Parameters
            LoadDeployedIni()
            ' Each load replaces its whole parameter set, so the dates and versions of a
            ' previously selected year do not carry over.
            LoadDownloadIni()

            'Read the download and deployed ini files and set parameters
            If myIniParamsDownload.ConfigurationExists Then
                ' Runs only when the download ini was read. Otherwise myConfigSectionsDownload
                ' keeps whatever it held before this call. UpdatePath here is the same folder as
                ' DownloadPath.
                myIniParamsDownload.IniFilenameDownload = IO.Path.Combine(myIniParamsDownload.UpdatePath, myVersionOptions.StateKitIni_Download)
                myIniParamsDownload.IniFilenameDepolyed = myVersionOptions.StateKitIni_Deployed
                myIniParamsDownload.IniFilenameDownload = IniOrTxt(myIniParamsDownload.IniFilenameDownload)
                myIniParamsDownload.IniFilenameDepolyed = IniOrTxt(myIniParamsDownload.IniFilenameDepolyed)
                ' Section source paths are resolved against the download folder held in
                ' UpdatePath.
                myConfigSectionsDownload = LoadIniSections(myIniParamsDownload.IniFilenameDownload, myIniParamsDownload.UpdatePath)
            End If

            If myIniParamsDeployed.ConfigurationExists Then
                myIniParamsDeployed.IniFilenameDownload = IO.Path.Combine(myIniParamsDeployed.UpdatePath, myVersionOptions.StateKitIni_Download)
                myIniParamsDeployed.IniFilenameDepolyed = myVersionOptions.StateKitIni_Deployed
                myIniParamsDeployed.IniFilenameDownload = IniOrTxt(myIniParamsDeployed.IniFilenameDownload)
                myIniParamsDeployed.IniFilenameDepolyed = IniOrTxt(myIniParamsDeployed.IniFilenameDepolyed)
                ' Sections come from the deployed ini, but their SourceFullPath is built from the
                ' download parameters' UpdatePath. That is an empty string when the download ini
                ' was not read.
                myConfigSectionsDeployed = LoadIniSections(myIniParamsDeployed.IniFilenameDepolyed, myIniParamsDownload.UpdatePath)
            End If

            ' The kit counts as repairable only when a readable download ini is present.
            .isRepairable = myIniParamsDownload.ConfigurationExists

        End With


    End Sub
    ''' <summary>
    ''' Resolves a file name to an existing .ini or .txt twin. An empty or existing name is returned
    ''' unchanged. Otherwise the sibling with the other extension is returned if it exists, and
    ''' failing that the original name. Example: "C:\Kit\a.ini" is missing and "C:\Kit\a.txt"
    ''' exists, so the result is "C:\Kit\a.txt".
    ''' </summary>
    Private Function IniOrTxt(Filename As String) As String
        Dim rString As String = Filename
        If rString.Length = 0 Then
            Return rString
        End If
        If IO.File.Exists(rString) Then
            Return rString
        End If
        ' LCase makes ".INI" and ".Txt" match the cases below.
        Dim myExt As String = LCase(IO.Path.GetExtension(Filename))
        rString = IO.Path.GetFileNameWithoutExtension(Filename)
        Select Case True
            Case myExt = ".ini"
                rString = IO.Path.Combine(IO.Path.GetDirectoryName(Filename), rString & ".txt")
            Case myExt = ".txt"
                rString = IO.Path.Combine(IO.Path.GetDirectoryName(Filename), rString & ".ini")
            Case Else
                ' Any other extension has no twin, so the name is kept.
                rString = Filename
        End Select
        ' The twin is used only if it really exists; otherwise callers still get the name they
        ' passed.
        If Not IO.File.Exists(rString) Then
            rString = Filename
        End If
        Return rString
    End Function
    Public Function IsRepairable() As Boolean
        Return myC3DConfig.isRepairable
    End Function
    Public Function IsDownloaded() As Boolean
        ' File.Exists is False for an empty path, so a year with no download ini configured reads
        ' as not downloaded.
        Return IO.File.Exists(myC3DConfig.IniPathDownload)
    End Function
    Public Function IsInstalled() As Boolean
        Return IO.File.Exists(myC3DConfig.IniPathDeployed)
    End Function
    ''' <summary>
    ''' Checks a fixed bundle path in which every "2022" is replaced by the current version year.
    ''' For 2024 the check looks in the MDTSK2024.bundle folder.
    ''' </summary>
    Public Function IsDefaultInstalled() As Boolean
        Using myShortCut As New clsWindowsShortcuts
            Return (IO.File.Exists(Replace(
                myShortCut.ExpandEnvironmentVariable("C:\ProgramData\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini"),
            "2022", myC3DConfig.VersionYear.ToString)))

        End Using
    End Function
    ''' <summary>
    ''' Returns True only when the download and deployed dates are equal and are not the DATE_MIN
    ''' sentinel, so two unread ini files do not count as up to date.
    ''' </summary>
    Public Function IsUpToDate() As Boolean
        Using myDateFunctions As New clsDateFunctions
            If myDateFunctions.AreDatesEqual(myIniParamsDownload.LastUpdateInstalled, myIniParamsDeployed.LastUpdateInstalled) Then
                If myDateFunctions.AreDatesEqual(myIniParamsDownload.LastUpdateInstalled, CDate(DATE_MIN)) Then
                    Return False
                Else
                    Return True
                End If
            End If
            Return False
        End Using
    End Function
    ''' <summary>
    ''' Compares only the supplied date with the deployed date. Unlike the overload above, a
    ''' deployed DATE_MIN is not excluded.
    ''' </summary>
    Public Function IsUpToDate(WebDate As Date) As Boolean
        Using myDateFunctions As New clsDateFunctions
            If myDateFunctions.AreDatesEqual(WebDate, myIniParamsDeployed.LastUpdateInstalled) Then
                Return True
            Else
                Return False
            End If

        End Using
    End Function
    ''' <summary>
    ''' An exact, case-sensitive match is required. The deployed version is "" when nothing was read
    ''' and "----" when the date file lacks a Version key, so neither matches a real version string.
    ''' </summary>
    Public Function IsVersionUptoDate(WebVersion As String) As Boolean
        Return (StrComp(WebVersion, myIniParamsDeployed.StateKitVersion, CompareMethod.Binary) = 0)
    End Function
    ''' <summary>
    ''' Checks for Profile.aws inside the named profile folder under CurrentVersionProfile, which
    ''' SetVersion sets.
    ''' </summary>
    Public Function IsProfileInstalled(ProfileName As String) As Boolean
        Dim myProfilePath As String = IO.Path.Combine(CurrentVersionProfile, ProfileName)
        Return IO.File.Exists(IO.Path.Combine(myProfilePath, "Profile.aws"))


    End Function

    ''' <summary>
    ''' Returns an empty string while the deployed date is still the DATE_MIN sentinel; otherwise
    ''' returns the date in the current culture's short format.
    ''' </summary>
    Public ReadOnly Property DeployedDate As String
        Get
            Using myDateFunctions As New clsDateFunctions
                If myDateFunctions.AreDatesEqual(myIniParamsDeployed.LastUpdateInstalled, CDate(DATE_MIN)) Then
                    Return ""
                Else
                    Return myIniParamsDeployed.LastUpdateInstalled.ToShortDateString
                End If
            End Using
        End Get
    End Property
    ''' <summary>
    ''' Empty when the deployed ini was not read, and "----" when its date file has no Version
    ''' entry.
    ''' </summary>
    Public ReadOnly Property DeployedVersion As String
        Get
            Return myIniParamsDeployed.StateKitVersion
        End Get
    End Property
    ''' <summary>
    ''' Replaces myIniParamsDownload using the myC3DConfig paths, so SetVersion must have filled
    ''' those paths first.
    ''' </summary>
    Public Function LoadDownloadIni() As IniParameters
        myIniParamsDownload = LoadIniParameters(myC3DConfig.IniPathDownload, myC3DConfig.DateFileDownload)
        Return myIniParamsDownload
    End Function
    Public Function LoadDeployedIni() As IniParameters
        myIniParamsDeployed = LoadIniParameters(myC3DConfig.IniPathDeployed, myC3DConfig.DateFileDeployed)
        Return myIniParamsDeployed
    End Function

    ''' <summary>
    ''' A value set here lasts only until the next SetVersion, which reloads both parameter sets
    ''' from disk.
    ''' </summary>
    Public Property IniParameters_Download As IniParameters
        Get
            Return myIniParamsDownload
        End Get
        Set(value As IniParameters)
            myIniParamsDownload = value
        End Set
    End Property
    Public Property IniParameters_Deployed As IniParameters
        Get
            Return myIniParamsDeployed
        End Get
        Set(value As IniParameters)
            myIniParamsDeployed = value
        End Set
    End Property

    ''' <summary>
    ''' Starts from the defaults and returns them unchanged, with ConfigurationExists False, when
    ''' the resolved ini does not exist. The date and version come from the date file; the remove
    ''' list, registry file and patch come from the ini. If an exception occurs, the fields already
    ''' read stay set, but ConfigurationExists is False.
    ''' </summary>
    Private Function LoadIniParameters(iniFileName As String, dateFileName As String) As IniParameters
        Dim rParameters As IniParameters = ClearIniParameters()
        Dim sDate As String

        'Get ini file settings
        iniFileName = IniOrTxt(iniFileName)

        ' The existence test runs on the resolved name, so a .txt twin of a requested .ini is
        ' accepted.
        If Not IO.File.Exists(iniFileName) Then
            Return rParameters
        End If
        Try
            'Get the Date from the SK_DateVersion.ini file
            Using myIniFile As New clsIniFile
                ' The date file is read independently of the ini. A missing Date entry gives "",
                ' which later falls back to the alternate date.
                sDate = myIniFile.GetINIString(dateFileName, "DATE_VERSION", "Date", "")
                rParameters.StateKitVersion = myIniFile.GetINIString(dateFileName, "DATE_VERSION", "Version", "----")
                ' UpdatePath comes from the global options, not from the ini, so the download and
                ' deployed parameter sets receive the same folder.
                rParameters.UpdatePath = IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
                rParameters.FileRemoveList = myIniFile.GetINIString(iniFileName, "FILE_REMOVE_LIST", "File", "")
                rParameters.RegistrySettings = myIniFile.GetINIString(iniFileName, "REGISTRY_SETTINGS", "File", "")
                ' The "-1" fallback matches the ClearIniParameters default, so a missing key and
                ' an unread file look the same.
                rParameters.TargetC3DPatch = myIniFile.GetINIString(iniFileName, "CIVIL3D", "Patch_Version", "-1")

                'Check for a "dated" Ini file name or a date listed in the date/version file
                Using myDateFunctions As New clsDateFunctions
                    ' Three cases use the alternate date derived from the ini file name: an empty
                    ' date, a date starting with "00", and a date that CDate cannot parse. Only a
                    ' non-empty date that does not start with "00" and parses successfully is used
                    ' as written.
                    Select Case True
                        Case Len(Trim$(sDate)) = 0
                            rParameters.LastUpdateInstalled = myDateFunctions.GetAlternateDate(iniFileName)
                        Case Left(Trim$(sDate), 2) = "00"
                            rParameters.LastUpdateInstalled = myDateFunctions.GetAlternateDate(iniFileName)
                        Case Else
                            Try
                                ' CDate parses using the current culture. A failure is caught
                                ' right here, so a bad date never clears ConfigurationExists.
                                rParameters.LastUpdateInstalled = CDate(sDate)
                            Catch
                                rParameters.LastUpdateInstalled = myDateFunctions.GetAlternateDate(iniFileName)
                            End Try
                    End Select

                End Using

            End Using
            ' Reached only when every read above succeeded.
            rParameters.ConfigurationExists = True

        Catch ex As Exception
            ' Any fields filled before the exception keep their values; only the flag is reset.
            rParameters.ConfigurationExists = False
        End Try

        Return rParameters
    End Function
    ''' <summary>
    ''' Fills the implicit function-name return value through the With block.
    ''' </summary>
    Private Function ClearIniParameters() As IniParameters
        With ClearIniParameters
            ' DATE_MIN is the "no date" sentinel that IsUpToDate and DeployedDate test for.
            .LastUpdateInstalled = CDate(DATE_MIN)
            .StateKitVersion = ""
            .UpdatePath = ""
            .FileRemoveList = ""
            .RegistrySettings = ""
            .IniFilenameDepolyed = ""
            .IniFilenameDownload = ""
            .ConfigurationExists = False
            .DateFilename = ""
            .TargetC3DPatch = "-1"
        End With
    End Function
    ''' <summary>
    ''' Reads the SECTIONS count from [CONFIGURATION], then the keys "1" to "N", each naming a
    ''' section whose flags and paths form one ConfigUpdatePath. A missing file returns Count 0 with
    ''' Nothing collections. Any exception, such as a non-numeric count, a flag that is not Boolean,
    ''' or a duplicate section name, is logged and returns Nothing, which is the default structure
    ''' with Count 0.
    ''' </summary>
    Public Function LoadIniSections(iniFilename As String, UpdatePath As String) As ConfigurationSectionData
        Dim myConfigData As ConfigurationSectionData
        Dim rPath As ConfigUpdatePath
        Dim sTemp As String

        If Not IO.File.Exists(iniFilename) Then
            myConfigData.Count = 0
            myConfigData.SectionDict = Nothing
            myConfigData.SectionNames = Nothing
            Return myConfigData
        End If
        Try
            Using myIniFile As New clsIniFile
                ' A missing SECTIONS key gives "0", so the loop is skipped and the result has
                ' empty but non-Nothing collections. Non-numeric text throws and is caught below.
                myConfigData.Count = CInt(myIniFile.GetINIString(iniFilename, "CONFIGURATION", "SECTIONS", "0"))
                myConfigData.SectionNames = New List(Of String)
                myConfigData.SectionDict = New Dictionary(Of String, ConfigUpdatePath)
                ' Example: SECTIONS=3 with key "2" blank. Sections 1 and 3 are stored, and Count
                ' is corrected to 2 after the loop.
                For i = 1 To myConfigData.Count
                    sTemp = myIniFile.GetINIString(iniFilename, "CONFIGURATION", i.ToString, "")
                    If sTemp.Length > 0 Then
                        ' rPath is reused for every section, but all seven of its fields are
                        ' reassigned on each pass, so nothing carries over from the previous
                        ' section.
                        rPath.SectionName = sTemp
                        ' A missing flag defaults to true. CBool accepts "true", "false" or
                        ' numbers; any other text throws and aborts the whole load.
                        rPath.ClearFirst = CBool(myIniFile.GetINIString(iniFilename, sTemp, "ClearFirst", "true"))
                        rPath.CreateFolder = CBool(myIniFile.GetINIString(iniFilename, sTemp, "CreateFolder", "true"))
                        rPath.Overwrite = CBool(myIniFile.GetINIString(iniFilename, sTemp, "Overwrite", "true"))
                        ' Forward slashes become backslashes, and a leading backslash is dropped.
                        ' Otherwise Path.Combine would treat the source as rooted and discard
                        ' UpdatePath. "/Support/a.dwt" becomes "Support\a.dwt" under UpdatePath.
                        rPath.SourcePath = Replace(myIniFile.GetINIString(iniFilename, sTemp, "Source", ""), "/", "\")
                        If Left(rPath.SourcePath, 1) = "\" Then
                            rPath.SourcePath = Mid(rPath.SourcePath, 2)
                        End If
                        ' The target gets the same slash normalisation, then any environment
                        ' variables are expanded, so targets may use variables such as %APPDATA%.
                        rPath.TargetPath = Replace(myIniFile.GetINIString(iniFilename, sTemp, "Target", ""), "/", "\")
                        Using myShortCut As New clsWindowsShortcuts
                            rPath.TargetPath = myShortCut.ExpandEnvironmentVariable(rPath.TargetPath)
                        End Using
                        rPath.SourceFullPath = IO.Path.Combine(UpdatePath, rPath.SourcePath)
                        myConfigData.SectionNames.Add(sTemp)
                        ' Dictionary.Add throws on a repeated section name, which sends the whole
                        ' load into the Catch and discards every section.
                        myConfigData.SectionDict.Add(sTemp, rPath)

                    End If
                Next
                ' Corrects Count from the declared number to the number actually stored, so blank
                ' entries are excluded.
                myConfigData.Count = myConfigData.SectionDict.Count
            End Using

        Catch ex As Exception
            myLog.WriteError(ex.Message, MY_CLASS_NAME, "LoadIniSections")
            ' Returning Nothing from a structure gives Count 0 with Nothing collections, the same
            ' shape as a missing file.
            Return Nothing
        End Try
        Return myConfigData

    End Function
    ''' <summary>
    ''' Looks up one download section by name. When no sections are loaded, the name is unknown or
    ''' the lookup fails, it returns the default ConfigUpdatePath with empty fields.
    ''' </summary>
    Private Function GetSectionDownload(SectionName As String) As ConfigUpdatePath
        Dim rPath As ConfigUpdatePath

        ' Checking Count first avoids touching collections that are Nothing after a failed or
        ' missing load.
        If myConfigSectionsDownload.Count <= 0 Then
            Return Nothing
        End If
        Try
            If myConfigSectionsDownload.SectionNames.Contains(SectionName) Then
                rPath = myConfigSectionsDownload.SectionDict(SectionName)
                Return rPath
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same lookup against the deployed sections, with the same default result for an unknown or
    ''' absent section.
    ''' </summary>
    Private Function GetSectionDeployed(SectionName As String) As ConfigUpdatePath
        Dim rPath As ConfigUpdatePath

        If myConfigSectionsDeployed.Count <= 0 Then
            Return Nothing
        End If
        Try
            If myConfigSectionsDeployed.SectionNames.Contains(SectionName) Then
                rPath = myConfigSectionsDeployed.SectionDict(SectionName)
                Return rPath
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Deletes the profile folder and the HKCU profile key for the current year. It returns the
    ''' registry removal message, or "" when no profile name is set or no registry path exists.
    ''' RemoveStateKit and PerformUpdate call it without checking the result.
    ''' </summary>
    Private Function RemoveRegistryProfile() As String
        Dim rString As String = ""
        With myLog
            .WriteLine("")
            .WriteLine("Removing C3D Profile")
        End With
        ' IsNothing is tested before Length, so the Length case never runs on a Nothing name.
        Select Case True
            Case IsNothing(myVersionOptions.StateKitProfileName)
                If VerboseLogFile Then
                    myLog.WriteLine(vbTab & "Profile Name is not defined - no profile removed")
                End If
                Return rString
            Case myVersionOptions.StateKitProfileName.Length = 0
                If VerboseLogFile Then
                    myLog.WriteLine(vbTab & "Profile Name is not defined - no profile removed")
                End If
                Return rString
        End Select
        myLog.WriteLine(vbTab & "Profile Name: " & myVersionOptions.StateKitProfileName)

        'User Location - this should delete all the files that the Profile Manager can
        If myC3DConfig.ProfileUserPath.Length > 0 Then
            ' The folder is emptied of files, then of subfolders, then removed. Directory.Delete
            ' without recursion throws if anything is left, and nothing in this method catches
            ' that exception.
            If IO.Directory.Exists(myC3DConfig.ProfileUserPath) Then
                If VerboseLogFile Then
                    With myLog
                        .WriteLine(vbTab & "Removing Profile from user location")
                        .WriteLine(vbTab & myC3DConfig.ProfileUserPath)
                        .WriteLine("")

                    End With
                End If
                Using myFunctions As New clsFilesAndFolders
                    myFunctions.DeleteFilesFromFolder(myC3DConfig.ProfileUserPath)
                    myFunctions.DeleteFolders(myC3DConfig.ProfileUserPath)

                    If IO.Directory.Exists(myC3DConfig.ProfileUserPath) Then
                        IO.Directory.Delete(myC3DConfig.ProfileUserPath)
                    End If
                End Using
            End If
        End If

        'Registry
        If myC3DConfig.ProfileRegistryPath.Length > 0 Then
            If VerboseLogFile Then
                With myLog
                    .WriteLine(vbTab & "Removing Profile from registry")
                    .WriteLine(vbTab & myC3DConfig.ProfileRegistryPath)
                    .WriteLine("")

                End With
            End If

            Using myRegistry As New clsRegistry
                ' Removes the whole key path under the current user hive. Its message becomes the
                ' method's return value.
                rString = myRegistry.RemoveKeyPath_HKCU(myC3DConfig.ProfileRegistryPath)
            End Using
        End If

        myLog.WriteLine("")
        Return rString
    End Function
    ''' <summary>
    ''' Uses only the file name of the configured Civil 3D shortcut and removes a shortcut of that
    ''' name from both desktop kinds (dstBoth).
    ''' </summary>
    Public Sub RemoveC3DDesktopShortcut()
        Dim myC3DLink As String = System.IO.Path.GetFileName(myVersionOptions.Civil3D_Shortcut)
        Using myShortcuts As New clsWindowsShortcuts
            myShortcuts.DesktopShortcutRemove(myC3DLink, clsWindowsShortcuts.DesktopShortcutType.dstBoth)
        End Using

    End Sub

    ''' <summary>
    ''' CInt converts the year string and throws on non-numeric text. If Civil 3D for that year is
    ''' running, the method refuses and deletes nothing. Otherwise it deletes the downloaded zip,
    ''' then the download folder.
    ''' </summary>
    Public Function RemoveDownload(VersionYear As String) As String
        Dim rString As String = ""

        'Set versionOptions for this year
        myVersionOptions = myAppOptions.GetVersionOptions(CInt(VersionYear))

        'Load myC3DConfig variables for this year
        SetVersion(CInt(VersionYear))

        'Make sure C3D is not running
        If myC3DInit.IsCivil3DRunning(CInt(VersionYear)) Then
            ' Returned before any file is touched, so the caller can ask the user to close Civil
            ' 3D and try again.
            Return "Civil 3D " & VersionYear & " is currently active. Close all versions of Civil 3D before continuing."
        End If

        'Remove the download from the local drive if it is here
        Using myWebFunctions As New clsStateKit_Web_Server
            ' The zip and folder locations come from the web server settings for the same version
            ' options, not from myC3DConfig.
            myWebFunctions.SetVersionYear(myVersionOptions)
            Dim myWebSettings As clsStateKit_Web_Server.WebSettings = myWebFunctions.WebServerSettings
            'Check for the zip file and remove it
            If IO.File.Exists(myWebSettings.localZipFilename) Then
                IO.File.Delete(myWebSettings.localZipFilename)
            End If

            'Check for the download folder and delete it
            If IO.Directory.Exists(myWebSettings.downloadPath) Then

                Using myFunctions As New clsFilesAndFolders
                    ' Deletion proceeds in three stages. A failure in either of the first two
                    ' returns the same fixed message; an exception from the final Directory.Delete
                    ' returns its own message.
                    If Not myFunctions.DeleteFolder(myWebSettings.downloadPath) Then
                        rString = "Error removing old State Kit download"
                        If VerboseLogFile Then myLog.WriteError(rString, MY_CLASS_NAME, "RemoveDownload")
                        Return rString
                    End If
                    If Not myFunctions.DeleteFolders(myWebSettings.downloadPath) Then
                        rString = "Error removing old State Kit download"
                        If VerboseLogFile Then myLog.WriteError(rString, MY_CLASS_NAME, "RemoveDownload")
                        Return rString
                    End If
                    If IO.Directory.Exists(myWebSettings.downloadPath) Then
                        Try
                            IO.Directory.Delete(myWebSettings.downloadPath)
                        Catch ex As Exception
                            Return ex.Message
                        End Try
                    End If

                End Using


            End If

        End Using


        Return rString
    End Function

    ''' <summary>
    ''' Removes the kit in this order: files named in the download remove list, the configured
    ''' deployed sections, then the profile. Unless AsPreInstall is set, it then removes the Civil
    ''' 3D desktop shortcut and the deployed ini. The first non-empty message stops the sequence.
    ''' </summary>
    Public Function RemoveStateKit(VersionYear As String, Optional AsPreInstall As Boolean = False) As String
        Dim rString As String = ""


        'Set versionOptions for this year
        myVersionOptions = myAppOptions.GetVersionOptions(CInt(VersionYear))

        'Load myC3DConfig variables for this year
        SetVersion(CInt(VersionYear))

        'Make sure C3D is not running
        If myC3DInit.IsCivil3DRunning(CInt(VersionYear)) Then
            Return "Civil 3D " & VersionYear & " is currently active. Close all versions of Civil 3D before continuing."
        End If

        'This is the new way of removing the files
        Dim myRemovelist As String = IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
        ' Points at FileRemoveList inside the download folder. An empty FileRemoveList leaves just
        ' the folder path, and File.Exists is False for a directory, so the step is skipped.
        myRemovelist = IO.Path.Combine(myRemovelist, myIniParamsDownload.FileRemoveList)
        If IO.File.Exists(myRemovelist) Then
            Using myFilesAndFolders As New clsFilesAndFolders
                ' Any message from the list-driven deletion stops the removal before the
                ' ini-driven step.
                rString = myFilesAndFolders.DeleteFilesFromListFile(myRemovelist)
            End Using
        End If
        If rString.Length > 0 Then
            Return rString
        End If

        'Use the Ini file to determine the files and folders to remove
        rString = StateKitRemove(CInt(VersionYear))

        'Exit on an error
        If rString.Length > 0 Then
            ' StateKitRemove also returns a message when the deployed ini has no sections, so a
            ' kit without configuration data stops here and its profile is left in place.
            Return rString
        End If


        'Remove the registry profile and the profile path
        RemoveRegistryProfile()

        'Continue and remove the entire package if we aren't installing a package of the sameversion
        If AsPreInstall Then
            ' In pre-install mode the shortcut and the deployed ini are kept, because an install
            ' of the same version follows.
            Return rString
        End If

        'Remove the ShortCut from the desktop
        RemoveC3DDesktopShortcut()

        'Remove the Ini file that may point to an older version
        Try

            ' A failed delete is only logged, and the method still returns the earlier empty
            ' result.
            IO.File.Delete(myVersionOptions.StateKitIni_Deployed)
        Catch ex As Exception
            myLog.WriteError(ex.Message, MY_CLASS_NAME, "RemoveStateKit")
        End Try

        Return rString
    End Function


    ''' <summary>
    ''' Calls SetVersion again so the deployed sections are current. It requires at least one
    ''' deployed section, runs RemoveStateKitFiles inside a progress dialog, then reloads the
    ''' deployed section list.
    ''' </summary>
    Public Function StateKitRemove(VersionYear As Integer) As String
        Dim rString As String = ""

        With myLog
            .WriteLine("")
            .WriteLine("--------------------------------------------------------------------")
            .WriteLine("Removing State Kit Files")
        End With
        ' This reload also resets myVersionOptions-dependent paths and both parameter sets for
        ' VersionYear.
        SetVersion(VersionYear)
        'Check to see that the ini file has the Configuration data
        If myConfigSectionsDeployed.Count <= 0 Then
            rString = "No files/folders found to remove - Configuration sections = 0"
            myLog.WriteLine(vbTab & rString)
            Return rString
        End If

        Using myDialogs As New clsFormDialogs
            ' Sets the progress range to the section count; RemoveStateKitFiles then resets it to
            ' that count plus 3.
            myDialogs.ProgressBarSetup(0, myConfigSectionsDeployed.Count, 1)

            'Remove Files and folders

            If rString.Length = 0 Then
                Try
                    ' The integer result of RemoveStateKitFiles is ignored; only an exception is
                    ' reported back as a failure.
                    RemoveStateKitFiles(myDialogs)

                Catch ex As Exception
                    myLog.WriteError(ex.Message, "", "")
                    rString = "Remove files exception during uninstall: " & ex.Message

                End Try
                If rString.Length > 0 Then
                    Return rString
                End If

                'need to reload the deployed list 
                myConfigSectionsDeployed = LoadIniSections(myC3DConfig.IniPathDeployed, myIniParamsDeployed.UpdatePath)

            End If

        End Using


        Return rString
    End Function
    ''' <summary>
    ''' Removes the application's own desktop shortcut when AddDesktopIcon is set, then deletes the
    ''' whole downloads folder. The return value is only the shortcut removal result, because folder
    ''' errors are logged and not returned.
    ''' </summary>
    Public Function StateKitRemovePostProcess() As String
        Dim rString As String = ""

        If myGlobalOptions.AddDesktopIcon Then
            Using myDesktop As New clsWindowsShortcuts

                ' This shortcut name is fixed, not taken from the version options.
                rString = myDesktop.DesktopShortcutRemove("MELVARIA State Kit Updater", clsWindowsShortcuts.DesktopShortcutType.dstBoth)
            End Using
        End If

        'Remove the copied files
        Using myFileFunctions As New clsFilesAndFolders
            Try
                If IO.Directory.Exists(myGlobalOptions.DownloadsFolder) Then

                    With myLog
                        .WriteLine("")
                        .WriteLine("Removing Downloads Folder")
                        If VerboseLogFile Then .WriteLine(vbTab & "-> " & myGlobalOptions.DownloadsFolder)
                    End With

                    myFileFunctions.DeleteFilesFromFolder(myGlobalOptions.DownloadsFolder)
                    myFileFunctions.DeleteFolders(myGlobalOptions.DownloadsFolder)

                    ' Directory.Delete without recursion succeeds only because the two calls above
                    ' have already emptied the folder; an exception here is caught and logged.
                    IO.Directory.Delete(myGlobalOptions.DownloadsFolder)
                End If

            Catch ex As Exception
                myLog.WriteError(ex.Message, MY_CLASS_NAME, "StateKitRemovePostProcess")
            End Try

        End Using

        Return rString

    End Function
    ''' <summary>
    ''' Walks the deployed sections in ini order and handles each target in one of three ways. A
    ''' desktop .lnk target is removed unless it is the application's own shortcut. A file target is
    ''' deleted when ClearFirst is set. A folder target is emptied when ClearFirst is set and is
    ''' itself deleted when CreateFolder is also set. The returned count is never incremented, so
    ''' the result is 0.
    ''' </summary>
    Private Function RemoveStateKitFiles(myDialog As clsFormDialogs) As Integer
        Dim rInteger As Integer = 0
        Dim iCounter As Integer = 0
        myLog.WriteLine("")
        myLog.WriteLine("---------------------------------------------------------")
        myLog.WriteLine("Removing State Kit Files")
        myLog.WriteLine("")
        Using myFileFunctions As New clsFilesAndFolders
            Dim myType As clsFilesAndFolders.FileFolderType
            Dim myTargetPath As String
            Dim mySourcePath As String
            Dim isDesktopShortCut As Boolean
            Dim isOurDesktopShortcut As Boolean

            myDialog.ProgressBarSetup(0, myConfigSectionsDeployed.Count + 3, 1)

            ' SectionNames is never Nothing here, because the caller has already required Count
            ' above 0.
            For Each SectionName In myConfigSectionsDeployed.SectionNames
                isDesktopShortCut = False
                isOurDesktopShortcut = False
                iCounter += 1
                ' ConfigUpdatePath is a structure, so this is a copy. The OneDrive retargeting
                ' below changes only the local copy, never the stored dictionary entry.
                Dim myConfigPath As clsCivil3D_Configuration.ConfigUpdatePath = myConfigSectionsDeployed.SectionDict(SectionName)
                With myLog
                    .WriteLine(vbTab & ".............................")
                    .WriteLine(vbTab & "Configuration Section " & iCounter.ToString)
                    .WriteLine(vbTab & vbTab & "--> Name: " & myConfigPath.SectionName)
                    If VerboseLogFile Then
                        .WriteLine(vbTab & vbTab & "--> Source: " & myConfigPath.SourceFullPath)
                        .WriteLine(vbTab & vbTab & "--> Target: " & myConfigPath.TargetPath)

                    End If
                    'Check to see if this is a link to the desktop and if we need to overwrite it
                    If IO.Path.GetExtension(myConfigPath.TargetPath).ToLower = ".lnk" AndAlso
                    InStr(IO.Path.GetDirectoryName(myConfigPath.TargetPath), "Desktop") > 0 Then
                        isDesktopShortCut = True
                        If myConfigPath.TargetPath.Contains(My.Application.Info.Title) Then
                            ' A shortcut whose path contains the application title counts as the
                            ' application's own only while AddDesktopIcon is True; otherwise it is
                            ' handled like any other shortcut.
                            isOurDesktopShortcut = myGlobalOptions.AddDesktopIcon

                        End If
                        Using myShortcuts As New clsWindowsShortcuts
                            ' When OneDriveDesktop returns a path, it replaces the whole target so
                            ' that the log and progress text show the OneDrive desktop location.
                            Dim myNewTarget As String = myShortcuts.OneDriveDesktop()
                            If myNewTarget.Length > 0 Then
                                myConfigPath.TargetPath = myNewTarget
                                If VerboseLogFile Then
                                    .WriteLine(vbTab & vbTab & "--> Windows Desktop target changed for OneDrive connection: " & myConfigPath.TargetPath)

                                End If
                            End If

                        End Using
                    End If
                End With

                myDialog.ProgressUpdate("Civil 3D " & myC3DConfig.VersionYear.ToString & " - Processing Section: " & myConfigPath.SectionName,
                                    myConfigPath.SourceFullPath & " -> " & myConfigPath.TargetPath)

                ' A target that is blank after trimming skips the section; nothing is deleted for
                ' it.
                myTargetPath = Trim(myConfigPath.TargetPath)
                If myTargetPath.Length > 0 Then
                    mySourcePath = Trim(myConfigPath.SourceFullPath)
                    'At this point, we have a "section" of an update

                    myType = myFileFunctions.IsFileOrFolder(myTargetPath)

                    'Determine is this is a DesktopLink ... if so, delete it
                    If isDesktopShortCut Then
                        ' The shortcut to remove is named after the source file without its
                        ' extension and is removed from both desktop kinds. The application's own
                        ' shortcut is skipped when AddDesktopIcon is set.
                        If Not isOurDesktopShortcut Then
                            Using myShortCuts As New clsWindowsShortcuts
                                myShortCuts.DesktopShortcutRemove(IO.Path.GetFileNameWithoutExtension(mySourcePath),
                                                                  clsWindowsShortcuts.DesktopShortcutType.dstBoth)
                            End Using
                        End If
                    Else

                        'We therefore have a file or folder on the target location
                        Select Case True
                            ' Here the target decides between file and folder, whereas UpdatesCopy
                            ' classifies the source instead.
                            Case myType = clsFilesAndFolders.FileFolderType.IsFile
                                If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target is a file")
                                ' DoEvents lets the window repaint between sections during a long
                                ' removal.
                                Application.DoEvents()

                                'Remove readonly and hidden attributes from myTargetFile
                                If myConfigPath.ClearFirst Then
                                    ' A file is deleted only when ClearFirst is set. Clearing the
                                    ' read-only attribute first stops File.Delete from failing on
                                    ' read-only files.
                                    If IO.File.Exists(myTargetPath) Then
                                        myFileFunctions.SetFileReadOnly(myTargetPath, False)
                                        IO.File.Delete(myTargetPath)
                                    End If
                                End If

                            Case myType = clsFilesAndFolders.FileFolderType.IsFolder
                                If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target is a folder")

                                If myConfigPath.ClearFirst Then
                                    ' ClearFirst empties the folder. The folder itself is deleted
                                    ' only when CreateFolder is also True, and a failed delete is
                                    ' ignored. With ClearFirst True and CreateFolder False, an
                                    ' empty folder remains.
                                    myFileFunctions.SetFolderReadOnly(myTargetPath, False)
                                    myFileFunctions.DeleteFilesFromFolder(myTargetPath)
                                    myFileFunctions.DeleteFolders(myTargetPath)
                                    If myConfigPath.CreateFolder Then
                                        Try
                                            IO.Directory.Delete(myTargetPath)
                                        Catch

                                        End Try

                                    End If
                                End If

                            ' Covers targets that are neither a file nor a folder, for example
                            ' targets that no longer exist; these are logged and left alone.
                            Case Else
                                If VerboseLogFile Then
                                    myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target is not recognized as either a file or folder")
                                    myLog.WriteLine(vbTab & vbTab & vbTab & "---> Nothing removed")
                                End If
                        End Select
                    End If
                Else
                    If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Trimmed target path variable is blank, nothing removed")

                End If
                myLog.WriteLine("")

            Next

        End Using
        Return rInteger
    End Function


    ''' <summary>
    ''' Checks that Civil 3D is not running, removes the previous download through RemoveDownload,
    ''' deletes the download folder again if it is still present, downloads the kit, then unzips it
    ''' into the download folder. The first non-empty message is returned.
    ''' </summary>
    Public Function PeformDownload(VersionYear As Integer) As String
        Dim rString As String = ""

        'Set versionOptions for this year
        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)

        'Load myC3DConfig variables for this year
        SetVersion(VersionYear)

        'Make sure C3D is not running
        If myC3DInit.IsCivil3DRunning(VersionYear) Then
            If VerboseLogFile Then
                myLog.WriteLine("Civil 3D is currently active. Close all versions of Civil 3D before continuing.")

            End If
            Return "Civil 3D is currently active. Close all versions of Civil 3D before continuing."
        End If

        'Remove the download from the local drive if it is here
        Using WebFile As New clsStateKit_Web_Server
            WebFile.SetVersionYear(myVersionOptions)

            Dim myWebSettings As clsStateKit_Web_Server.WebSettings = WebFile.WebServerSettings

            'Remove the previous download
            rString = RemoveDownload(CStr(VersionYear))
            ' RemoveDownload calls SetVersion again and repeats the running check. Any message it
            ' returns ends the download before anything is fetched.
            If rString.Length > 0 Then
                Return rString
            End If

            'Check for the download folder and delete it
            If IO.Directory.Exists(myWebSettings.downloadPath) Then
                ' This second check handles a folder that RemoveDownload did not manage to remove.
                Using myFunctions As New clsFilesAndFolders
                    If Not myFunctions.DeleteFolder(myWebSettings.downloadPath) Then
                        rString = "Error removing old State Kit download"
                        myLog.WriteError(rString, MY_CLASS_NAME, "PerformDownload")

                        Return rString
                    End If
                End Using

            End If

            'download the file
            rString = WebFile.DownloadStateKit()
            ' DownloadStateKit returns a message on failure, and unzipping is skipped in that
            ' case.
            If rString.Length > 0 Then
                Return rString
            End If

            'Process the file

            Using myZipFunctions As New clsWebZip
                ' An empty result means the archive was extracted into downloadPath.
                rString = myZipFunctions.UnZipFile(myWebSettings.localZipFilename, myWebSettings.downloadPath)

            End Using

            If rString.Length = 0 Then
                ' Uses the shared myDialog rather than a local dialog, and shows progress only
                ' after a successful extraction.
                myDialog.ProgressBarSetup(0, 2, 1)
                myDialog.ProgressUpdate("Completing Zip Extraction", "Please Wait")

                ' Blocks the calling thread for 5 seconds after extraction before returning.
                Thread.Sleep(5000)
            End If
        End Using

        Return rString
    End Function

    ''' <summary>
    ''' Installs or repairs the kit in this order: initialize Civil 3D and SSA, restore the date
    ''' file on repair, run the pre-update script, process the remove list, copy the sections,
    ''' replace the profile, apply the registry text file, then run the post-update script. The
    ''' first non-empty message is returned and later steps are skipped.
    ''' </summary>
    Public Function PerformUpdate(VersionYear As Integer, AsRepair As Boolean) As String
        Dim rString As String = ""

        'Set versionOptions for this year
        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)

        'Load myC3DConfig variables for this year
        SetVersion(VersionYear)

        'Load the C3D options for this year
        Dim myC3DOptions As clsCivil3D_Initalization.Civil3DParameters = myC3DInit.GetC3DVersion(VersionYear)
        ' These parameters are read before the running check and are used only to decide whether
        ' initialization is needed.
        Dim mySSAOptions As clsCivil3D_Initalization.SSAParameters = myC3DInit.GetSSAVersion(VersionYear)

        'Make sure C3D is not running
        If myC3DInit.IsCivil3DRunning(VersionYear) Then
            ' This check comes before any initialization, script or file change, so refusing here
            ' leaves the system untouched.
            Return "Civil 3D is currently active. Close all versions of Civil 3D before continuing."
        End If

        'Initialize Civil3D and SSA versions
        If mySSAOptions.isInstalled Then
            ' SSA is initialized only when it is installed and not yet initialized.
            If Not mySSAOptions.isIntialized Then
                myC3DInit.InitializeSSA(VersionYear)
            End If
        End If

        If Not myC3DOptions.isIntialized Then
            myC3DInit.InitializeCivil3D(VersionYear)
        End If

        'Copy the version information to the download location if repair is needed
        If AsRepair Then
            ' Copies the deployed date file over the download one, with overwrite on. When
            ' UpdatePostProcess later copies the download file back, the deployed date and version
            ' therefore stay as they were.
            If IO.File.Exists(myVersionOptions.StateKit_DateFile_Deployed) Then
                IO.File.Copy(myVersionOptions.StateKit_DateFile_Deployed, myVersionOptions.StateKit_DateFile_Download, True)
            End If
        End If

        'Run Pre-Installation Script
        If IO.File.Exists(myVersionOptions.ScriptToRunBeforeUpdate) Then
            With myLog
                .WriteLine("")
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("Running Pre Update Script")
                .WriteLine(myVersionOptions.ScriptToRunBeforeUpdate)
            End With

            Using myScript As New clsScriptFile
                ' The pre-update script runs before any kit file is removed or copied.
                myScript.RunScript(myVersionOptions.ScriptToRunBeforeUpdate, "", False, True)
            End Using

            With myLog
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("")
            End With
        End If


        Dim myRemovelist As String = IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
        ' Uses the same remove-list rule as RemoveStateKit. Files listed in the download ini are
        ' deleted before the new sections are copied.
        myRemovelist = IO.Path.Combine(myRemovelist, myIniParamsDownload.FileRemoveList)
        If IO.File.Exists(myRemovelist) Then
            Using myFilesAndFolders As New clsFilesAndFolders
                rString = myFilesAndFolders.DeleteFilesFromListFile(myRemovelist)
            End Using
        End If

        If rString.Length > 0 Then
            Return rString
        End If

        rString = UpdatesInstall(VersionYear)

        'Exit on an error
        If rString.Length > 0 Then
            ' UpdatesInstall returns "No files copied" when the count is zero. That counts as a
            ' failure here and stops the profile and registry steps.
            Return rString
        End If

        'Remove the Registry Profile and this path
        RemoveRegistryProfile()

        'Copy the profile into the registry for this year
        If myVersionOptions.RegistryTextFile_Download.Length > 0 Then
            ' Because RemoveRegistryProfile has just run, the previous profile folder and key are
            ' gone when the registry text file is applied. An entry with an empty KeyName creates
            ' a key; any other entry sets a value. HKCU or HKLM is chosen from isCurrentUser.
            Dim myRegFile As String = IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
            myRegFile = IO.Path.Combine(myRegFile, myVersionOptions.RegistryTextFile_Download)
            If IO.File.Exists(myRegFile) Then
                ' The registry helper is disposed in the Finally block, so it is released even on
                ' the early Return below.
                Dim myRegistry As New clsRegistry
                Try
                    Dim myRegList As List(Of clsRegistry.RegInfo) = myRegistry.ReadRegistryTextFile(myRegFile)
                    For Each myReg In myRegList
                        If myReg.KeyName.Length = 0 Then
                            If myReg.isCurrentUser Then
                                rString = myRegistry.CreateSubKey_HKCU(myReg.KeyPath)
                            Else
                                rString = myRegistry.CreateSubKey_HKLM(myReg.KeyPath)
                            End If
                        Else
                            If myReg.isCurrentUser Then
                                rString = myRegistry.UpdateKeyValue_HKCU(myReg.KeyPath, myReg.KeyName, myReg.KeyValue, myReg.KeyValueKind, True)
                            Else
                                rString = myRegistry.UpdateKeyValue_HKLM(myReg.KeyPath, myReg.KeyName, myReg.KeyValue, myReg.KeyValueKind, True)
                            End If
                        End If
                        ' The first failing entry stops the loop, and its message becomes the
                        ' result; later entries are not written.
                        If rString.Length > 0 Then Exit For

                    Next
                    If rString.Length > 0 Then
                        Return rString
                    End If
                Finally
                    myRegistry.Dispose()
                End Try

            End If
        End If

        'Run Post-Installation Script
        If IO.File.Exists(myVersionOptions.ScriptToRunAfterUpdate) Then
            ' The post-update script runs only when every earlier step succeeded.
            With myLog
                .WriteLine("")
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("Running Post Update Script")
                .WriteLine(myVersionOptions.ScriptToRunAfterUpdate)

            End With

            Using myScript As New clsScriptFile
                myScript.RunScript(myVersionOptions.ScriptToRunAfterUpdate, "", False, True)

            End Using

            With myLog
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("")
            End With

        End If

        Return rString
    End Function
    ''' <summary>
    ''' For each year in the list, it reloads the version, copies the download date file over the
    ''' deployed one, restores the Civil 3D shortcut, updates group policy at most once in total,
    ''' and runs the ending script. After the loop it copies the application's own shortcut once. A
    ''' date file or shortcut failure stops the remaining years.
    ''' </summary>
    Public Function UpdatePostProcess(VersionList As List(Of Integer)) As String
        Dim rString As String = ""
        Dim sTempCopy As String = ""
        Dim isGroupPolicy As Boolean = False

        For Each sVersion In VersionList
            'Get the options for this version year and set the values for myC3DConfig
            myVersionOptions = myAppOptions.GetVersionOptions(sVersion)
            SetVersion(sVersion)

            'Copy the deployed ini file
            Try
                ' An exception here returns immediately, so later years in the list are not
                ' processed.
                IO.File.Copy(myVersionOptions.StateKit_DateFile_Download, myVersionOptions.StateKit_DateFile_Deployed, True)
            Catch ex As Exception
                myLog.WriteError(ex.Message, MY_CLASS_NAME, "UpdatePostProcess")
                Return ex.Message
            End Try

            'Copy ShortCut for this version of C3D to the desktop if it was removed
            If IO.File.Exists(myVersionOptions.Civil3D_Shortcut) Then
                Using myShortCuts As New clsWindowsShortcuts
                    ' CopyShortcutToDesktop returns a message on failure, and that message ends
                    ' the whole post-process.
                    rString = myShortCuts.CopyShortcutToDesktop(myVersionOptions.Civil3D_Shortcut, True, True)
                    'Exit on an error
                    If rString.Length > 0 Then
                        myLog.WriteError("Cannot copy Civil 3D " & sVersion.ToString & " shortcut to windows desktop",
                                     MY_CLASS_NAME, "UpdatePostProcess")
                        Return rString
                    End If

                End Using

            End If

            'Update the Group Policy files for the catalog
            If myVersionOptions.UpdateGroupPolicy Then
                ' The flag keeps group policy updates to one call. With years 2023 and 2024 both
                ' requesting an update, it runs only during 2023.
                If Not isGroupPolicy Then
                    myC3DInit.UpdateGroupPolicy()
                    isGroupPolicy = True
                End If
            End If

            'Execute the Ending Script for the IDE
            sTempCopy = Replace(ENDING_SCRIPT, "YYYY", sVersion.ToString)
            ' For 2024 the checked path contains MDTSK2024.bundle. A missing script is only
            ' logged, not treated as an error.
            If IO.File.Exists(sTempCopy) Then
                myLog.WriteLine("")
                myLog.WriteLine("Executing ending script file: " & sTempCopy)
                myLog.WriteLine("")
                Using myFiles As New clsScriptFile
                    myFiles.RunScript(sTempCopy, "", False, True)
                End Using
            Else
                myLog.WriteLine("")
                myLog.WriteLine("Ending script file not found: " & sTempCopy)
                myLog.WriteLine("")

            End If

        Next
        'Copy our Link into the desktop after all updates are complete
        If myGlobalOptions.AddDesktopIcon Then
            ' The shortcut is expected next to the executable and named after the assembly with a
            ' .lnk extension.
            Dim mySourceLink As String = IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".lnk")
            Using myShortCut As New clsWindowsShortcuts
                ' This result replaces the loop's value, which is always empty by this point
                ' because every loop failure returns early.
                rString = myShortCut.CopyShortcutToDesktop(mySourceLink, True, True)
            End Using

        End If

        Return rString
    End Function
    ''' <summary>
    ''' Calls SetVersion again, so parameters and sections reflect any date file copied just before.
    ''' It requires at least one download section, runs UpdatesCopy, treats a total of zero as the
    ''' failure "No files copied", and on success reloads the download section list.
    ''' </summary>
    Public Function UpdatesInstall(VersionYear As Integer) As String
        Dim rString As String = ""

        'Version year has already been used to setup the variables

        With myLog
            .WriteLine("")
            .WriteLine("--------------------------------------------------------------------")
            .WriteLine("Installing Updates")
        End With
        ' Reloading here picks up files changed since the caller's own SetVersion, such as the
        ' date file restored during a repair.
        SetVersion(VersionYear)
        'Check to see that the ini file has the Configuration data and recopy files and folders to C3D
        If myConfigSectionsDownload.Count <= 0 Then
            rString = "No files/folders found to update - Configuration sections = 0"
            myLog.WriteLine(vbTab & rString)
            Return rString
        End If

        'Copy the files and Folders from the member files list
        Using myDialogs As New clsFormDialogs
            myDialogs.ProgressBarSetup(0, myConfigSectionsDownload.Count, 1)

            'Copy Files and Folders
            If rString.Length = 0 Then
                Dim iCount As Integer = 0

                Try
                    'Run the updates with this year's ini file
                    UpdateFileChecks = 0
                    ' Gets the total number of files copied across all sections; a shortcut
                    ' section adds nothing to it.
                    iCount = UpdatesCopy(myDialogs)
                    If iCount > 0 Then
                        myLog.WriteLine("")
                        myLog.WriteLine("**********************************************************")
                        myLog.WriteLine("")
                        ' Math.Abs keeps the logged total positive whatever the sign of the count.
                        myLog.WriteLine(vbTab & "Total number of files copied: " & Math.Abs(iCount).ToString)
                        myLog.WriteLine("")
                        myLog.WriteLine("**********************************************************")
                        rString = ""
                    Else
                        ' Zero copied files becomes an error message, which makes PerformUpdate
                        ' stop before the profile and registry steps.
                        rString = "No files copied"
                    End If

                Catch ex As Exception
                    myLog.WriteError(ex.Message, "", "")
                    rString = "Copy files exception during update: " & ex.Message

                End Try
                If rString.Length > 0 Then
                    Return rString
                End If

                'need to reload the download list
                myConfigSectionsDownload = LoadIniSections(myC3DConfig.IniPathDownload, myIniParamsDownload.UpdatePath)


            End If

        End Using
        Return rString
    End Function
    ''' <summary>
    ''' Walks the download sections in ini order and returns the number of files copied. A desktop
    ''' shortcut is copied unless it is the application's own. A source file is copied when the
    ''' target is missing or Overwrite is set. A source folder is optionally cleared and then copied
    ''' by CopyFolder.
    ''' </summary>
    Private Function UpdatesCopy(myDialog As clsFormDialogs) As Integer
        Dim rInteger As Integer = 0
        Dim iCount As Integer = 0
        Dim iCounter As Integer = 0
        myLog.WriteLine("")
        myLog.WriteLine("---------------------------------------------------------")
        myLog.WriteLine("Copying Updates")

        myLog.WriteLine("")

        Using myFileFunctions As New clsFilesAndFolders
            Dim myType As clsFilesAndFolders.FileFolderType
            Dim myTargetPath As String
            Dim mySourcePath As String
            Dim targetDirectory As String
            Dim isDesktopShortCut As Boolean
            Dim isOurDesktopShortcut As Boolean
            Dim iFileResult As Integer

            myDialog.ProgressBarSetup(0, myConfigSectionsDownload.Count + 3, 1)

            For Each SectionName In myConfigSectionsDownload.SectionNames
                isDesktopShortCut = False
                isOurDesktopShortcut = False
                iFileResult = 0
                iCounter += 1
                ' A structure copy, so the OneDrive retargeting below never alters the stored
                ' section.
                Dim myConfigPath As clsCivil3D_Configuration.ConfigUpdatePath = myConfigSectionsDownload.SectionDict(SectionName)
                With myLog
                    .WriteLine(vbTab & ".............................")
                    .WriteLine(vbTab & "Configuration Section " & iCounter.ToString)
                    .WriteLine(vbTab & vbTab & "--> Name: " & myConfigPath.SectionName)
                    If VerboseLogFile Then
                        .WriteLine(vbTab & vbTab & "--> Source: " & myConfigPath.SourceFullPath)
                        .WriteLine(vbTab & vbTab & "--> Target: " & myConfigPath.TargetPath)
                        .WriteLine(vbTab & vbTab & "--> Create: " & myConfigPath.CreateFolder.ToString)
                        .WriteLine(vbTab & vbTab & "--> ClearFirst: " & myConfigPath.ClearFirst.ToString)
                        .WriteLine(vbTab & vbTab & "--> Overwrite: " & myConfigPath.Overwrite.ToString)
                    End If

                    'Check to see if this is a link to the desktop and if we need to overwrite it
                    If IO.Path.GetExtension(myConfigPath.TargetPath).ToLower = ".lnk" AndAlso
                    InStr(IO.Path.GetDirectoryName(myConfigPath.TargetPath), "Desktop") > 0 Then
                        ' Uses the same .lnk and "Desktop" test as RemoveStateKitFiles, so a
                        ' shortcut that one method copies is recognized by the other for removal.
                        isDesktopShortCut = True
                        If myConfigPath.TargetPath.Contains(My.Application.Info.Title) Then
                            isOurDesktopShortcut = myGlobalOptions.AddDesktopIcon
                        End If
                        Using myShortcuts As New clsWindowsShortcuts
                            Dim myNewTarget As String = myShortcuts.OneDriveDesktop()
                            If myNewTarget.Length > 0 Then
                                myConfigPath.TargetPath = myNewTarget
                                If VerboseLogFile Then
                                    .WriteLine(vbTab & vbTab & "--> Windows Desktop target changed for OneDrive connection: " & myConfigPath.TargetPath)
                                End If
                            End If

                        End Using
                    End If
                End With

                ' The progress text shows the target after any OneDrive retargeting.
                myDialog.ProgressUpdate("Civil 3D " & myC3DConfig.VersionYear.ToString & " - Processing Section: " & myConfigPath.SectionName,
                                    myConfigPath.SourceFullPath & " -> " & myConfigPath.TargetPath)

                myTargetPath = Trim(myConfigPath.TargetPath)

                If myTargetPath.Length > 0 Then
                    mySourcePath = Trim(myConfigPath.SourceFullPath)
                    'At this point, we have a "section" of an update

                    myType = myFileFunctions.IsFileOrFolder(mySourcePath)

                    'Determine is this is a DesktopLink ... if so, copy it
                    If isDesktopShortCut Then
                        ' A shortcut copy counts only in the per-section log and is never added to
                        ' the returned total. A kit whose sections are all shortcuts therefore
                        ' reports "No files copied" upstream.
                        If Not isOurDesktopShortcut Then
                            Using myShortCuts As New clsWindowsShortcuts
                                If myShortCuts.CopyShortcutToDesktop(mySourcePath, True, True).Length = 0 Then
                                    If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "--> Windows Shortcut copied to desktop")
                                    iFileResult = 1
                                Else
                                    If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "--> Error copying Windows Shortcut to desktop")
                                    iFileResult = 0
                                End If
                            End Using
                        End If


                    Else

                        'We therefore have a file or folder on the target location
                        Select Case True
                            ' The source decides between file and folder. A missing source matches
                            ' neither case and is skipped silently.
                            Case myType = clsFilesAndFolders.FileFolderType.IsFile
                                If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Source is a file")
                                Application.DoEvents()


                                'Remove readonly and hidden attributes from myTargetFile
                                iFileResult = 0
                                ' ClearFirst deletes an existing target, which sends the copy down
                                ' the "target missing" branch. The file is then replaced even when
                                ' Overwrite is False.
                                If myConfigPath.ClearFirst Then
                                    If IO.File.Exists(myTargetPath) Then
                                        myFileFunctions.SetFileReadOnly(myTargetPath, False)
                                        IO.File.Delete(myTargetPath)
                                    End If
                                End If

                                ' Creates any missing parent folder before copying. A copy error
                                ' is logged and only this section is skipped; the loop continues.
                                If Not IO.File.Exists(myTargetPath) Then
                                    Try
                                        targetDirectory = IO.Path.GetDirectoryName(myTargetPath)
                                        If IO.Directory.Exists(targetDirectory) = False Then
                                            IO.Directory.CreateDirectory(targetDirectory)
                                        End If
                                        IO.File.Copy(mySourcePath, myTargetPath, True)

                                        rInteger += 1
                                        iCount += 1

                                        If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target does not exist, file copied")
                                        If IO.File.Exists(myTargetPath) Then iFileResult = 1
                                    Catch ex As Exception
                                        myLog.WriteError(ex.Message, "", "")
                                    End Try

                                Else
                                    ' Overwrite clears the read-only attribute and replaces the
                                    ' file. Exceptions here are not caught locally and end the
                                    ' whole copy run with an error in UpdatesInstall.
                                    If myConfigPath.Overwrite Then
                                        If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target exists, Overwrite = True")
                                        'Remove readonly and hidden attributes from myTargetFile
                                        myFileFunctions.SetFileReadOnly(myTargetPath, False)

                                        IO.File.Copy(mySourcePath, myTargetPath, True)
                                        rInteger += 1
                                        iCount += 1
                                        If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Date comparison = True, file copied")
                                    Else
                                        If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target exists, Overwrite = False, file not copied")
                                    End If

                                    ' iFileResult only feeds the verbose log; it reports whether a
                                    ' target file now exists.
                                    If IO.File.Exists(myTargetPath) Then iFileResult = 1
                                End If
                                If VerboseLogFile Then
                                    myLog.WriteLine("")
                                    myLog.WriteLine(vbTab & "Files copied: " & iFileResult.ToString)
                                    myLog.WriteLine("")
                                End If
                            Case myType = clsFilesAndFolders.FileFolderType.IsFolder
                                If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Source is a folder")

                                ' ClearFirst empties the target folder and then pauses 100 ms
                                ' before CopyFolder writes into it.
                                If myConfigPath.ClearFirst Then
                                    If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Removing any existing files/and subfolders")
                                    myFileFunctions.SetFolderReadOnly(myTargetPath, False)
                                    myFileFunctions.DeleteFilesFromFolder(myTargetPath)
                                    myFileFunctions.DeleteFolders(myTargetPath)
                                    If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Removal complete, wait .1 second before continuing")
                                    Thread.Sleep(100)

                                End If

                                ' CreateFolder and Overwrite are passed through, so CopyFolder
                                ' decides whether the target folder may be created and whether
                                ' existing files are replaced.
                                iCount = myFileFunctions.CopyFolder(mySourcePath, myTargetPath, myConfigPath.CreateFolder, myConfigPath.Overwrite)

                                ' Math.Abs adds the magnitude, so a CopyFolder result of -4 or 4
                                ' both add 4 to the total.
                                rInteger += Math.Abs(iCount)

                        End Select

                    End If
                End If
                myLog.WriteLine("")

            Next

        End Using
        Return rInteger
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No field of this class needs releasing, so disposing only records that it ran; repeated
        ' calls do nothing more.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Lets callers place the class in a Using block like the helper classes it uses.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
