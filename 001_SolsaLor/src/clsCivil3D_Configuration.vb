' Tracks and changes, one version year at a time, a kit of files, registry entries and a user
' profile. The kit is downloaded into a downloads folder and deployed into target locations.
' SetVersion must run first: it builds the per-version paths, reads the downloaded and deployed
' INI files into IniParameters, and loads each INI's numbered sections into
' ConfigurationSectionData. The status checks and the install and remove routines then read those
' cached values. PerformUpdate installs through UpdatesInstall and UpdatesCopy, and RemoveStateKit
' uninstalls through StateKitRemove and RemoveStateKitFiles. UpdatePostProcess copies the date
' file that IsUpToDate compares; RemoveDownload, RemoveStateKit, PerformUpdate and
' UpdatePostProcess call SetVersion themselves, so their state matches the disk at that moment.
Imports System.IO

''' <summary>
''' Keeps the per-version state built by SetVersion in private fields. Before the first SetVersion,
''' the INI parameter sets are in their cleared form and the paths in myC3DConfig are unset, so the
''' Is* checks return False.
''' </summary>
Public Class clsCivil3D_Configuration
    Implements IDisposable

    ''' <summary>
    ''' SetVersion replaces YYYY with the version year and expands the environment token through
    ''' clsWindowsShortcuts.ExpandEnvironmentVariable. It then appends the profile name as a
    ''' subfolder.
    ''' </summary>
    Private Const PROFILE_PATH = "%APPDATA%\Autodesk\C3D YYYY\enu\Support\Profiles\"
    ''' <summary>
    ''' SetVersion replaces RRRR with the version's Civil3DVersionID and AAAA with its
    ''' Civil3DRegistryFolder. The key path has no hive, and RemoveRegistryProfile passes it to the
    ''' HKCU removal call.
    ''' </summary>
    Private Const PROFILE_REGISTRY_PATH = "SOFTWARE\Autodesk\AutoCAD\RRRR\AAAA\Profiles\"

    ''' <summary>
    ''' Profile folder for the current year with the environment token left as written;
    ''' IsProfileInstalled combines this value directly with a profile name, while
    ''' myC3DConfig.ProfileUserPath holds the expanded form.
    ''' </summary>
    Private CurrentVersionProfile As String = ""

    ''' <summary>
    ''' Both parameter sets start cleared, with ConfigurationExists False and the date at DATE_MIN,
    ''' so IsUpToDate, IsRepairable and DeployedDate give their negative or empty answers until
    ''' SetVersion loads real values.
    ''' </summary>
    Private myIniParamsDeployed As IniParameters = ClearIniParameters()
    Private myIniParamsDownload As IniParameters = ClearIniParameters()

    ''' <summary>
    ''' Section tables read from the download and deployed INIs. Until loaded they are default
    ''' structures with Count 0, which the Count &lt;= 0 guards in UpdatesInstall, StateKitRemove
    ''' and the section getters depend on.
    ''' </summary>
    Private myConfigSectionsDeployed As ConfigurationSectionData
    Private myConfigSectionsDownload As ConfigurationSectionData
    Private myC3DConfig As Civil3DConfiguration

    ''' <summary>
    ''' Paths derived for the selected version year; an empty string marks an item that the version
    ''' options leave undefined. isRepairable is True exactly when the downloaded INI was read
    ''' without error.
    ''' </summary>
    Public Structure Civil3DConfiguration
        Public VersionYear As Integer
        Public DownloadPath As String
        Public IniPathDownload As String
        Public IniPathDeployed As String
        Public DateFileDownload As String
        Public DateFileDeployed As String
        Public ProfileRegistryPath As String
        Public ProfileUserPath As String
        Public isRepairable As Boolean
    End Structure

    ''' <summary>
    ''' Rebuilds all per-version state in a fixed order: version options, then the paths in
    ''' myC3DConfig, then both INI parameter sets, which read those paths, and last the section
    ''' tables, which read fields of the parameter sets. Running a loader before the paths are set
    ''' would read the previous year's files.
    ''' </summary>
    Public Sub SetVersion(VersionYear As Integer)

        ' Assigns myVersionOptions, which the other methods in this class read for the current
        ' year, so switching years anywhere else must also go through here.
        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)

        CurrentVersionProfile = Replace(PROFILE_PATH, "YYYY", VersionYear.ToString)

        With myC3DConfig
            .VersionYear = VersionYear
            ' A missing download INI name blanks both download paths, so IsDownloaded finds no
            ' file and LoadDownloadIni returns the cleared parameter set.
            If IsNothing(myVersionOptions.StateKitIni_Download) Then
                .IniPathDownload = ""
                .DownloadPath = ""
            Else
                ' Example: downloads folder D:\Kits and kit folder K1 give DownloadPath
                ' D:\Kits\K1, and INI name kit.ini gives IniPathDownload D:\Kits\K1\kit.ini.
                .DownloadPath = Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
                .IniPathDownload = Path.Combine(.DownloadPath, myVersionOptions.StateKitIni_Download)
            End If

            If IsNothing(myVersionOptions.StateKitIni_Deployed) Then
                .IniPathDeployed = ""
            Else
                ' The deployed INI setting is used as a complete path and is not combined with any
                ' folder.
                .IniPathDeployed = myVersionOptions.StateKitIni_Deployed
            End If

            ' Each path is switched to its .txt or .ini twin when only the twin exists on disk;
            ' empty paths pass through unchanged.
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

            ' The two placeholders are replaced in turn, giving a key path under SOFTWARE that
            ' ends in Profiles\ for this version.
            .ProfileRegistryPath = Replace(PROFILE_REGISTRY_PATH, "RRRR", myVersionOptions.Civil3DVersionID)
            .ProfileRegistryPath = Replace(.ProfileRegistryPath, "AAAA", myVersionOptions.Civil3DRegistryFolder)

            .ProfileUserPath = CurrentVersionProfile
            ' Expands the environment token so that Directory.Exists and the delete calls in
            ' RemoveRegistryProfile receive a real folder path.
            Using linkFunctions As New clsWindowsShortcuts
                .ProfileUserPath = linkFunctions.ExpandEnvironmentVariable(.ProfileUserPath)
            End Using

            ' Without a profile name both profile paths are blanked. Otherwise the name is
            ' appended to the key path inside << and >> and added as a subfolder of the expanded
            ' user profile folder.
            If IsNothing(myVersionOptions.StateKitProfileName) Then
                .ProfileRegistryPath = ""
                .ProfileUserPath = ""
            Else
                .ProfileRegistryPath = .ProfileRegistryPath + "<<" + myVersionOptions.StateKitProfileName + ">>"
                .ProfileUserPath = Path.Combine(.ProfileUserPath, myVersionOptions.StateKitProfileName)
            End If
        End With

        ' Both loaders read only their own myC3DConfig paths set above, so loading deployed before
        ' download does not change either result.
        LoadDeployedIni()
        LoadDownloadIni()

        ' File names are derived again on the loaded parameter set: the download name goes under
        ' its UpdatePath, the deployed name is used as given, and both pass through IniOrTxt.
        If myIniParamsDownload.ConfigurationExists Then
            myIniParamsDownload.IniFilenameDownload = Path.Combine(myIniParamsDownload.UpdatePath, myVersionOptions.StateKitIni_Download)
            myIniParamsDownload.IniFilenameDepolyed = myVersionOptions.StateKitIni_Deployed

            myIniParamsDownload.IniFilenameDownload = IniOrTxt(myIniParamsDownload.IniFilenameDownload)
            myIniParamsDownload.IniFilenameDepolyed = IniOrTxt(myIniParamsDownload.IniFilenameDepolyed)

            ' Install sections come from the downloaded INI, with each source path resolved under
            ' the download UpdatePath.
            myConfigSectionsDownload = LoadIniSections(myIniParamsDownload.IniFilenameDownload, myIniParamsDownload.UpdatePath)
        End If

        If myIniParamsDeployed.ConfigurationExists Then
            myIniParamsDeployed.IniFilenameDownload = Path.Combine(myIniParamsDeployed.UpdatePath, myVersionOptions.StateKitIni_Download)
            myIniParamsDeployed.IniFilenameDepolyed = myVersionOptions.StateKitIni_Deployed

            myIniParamsDeployed.IniFilenameDownload = IniOrTxt(myIniParamsDeployed.IniFilenameDownload)
            myIniParamsDeployed.IniFilenameDepolyed = IniOrTxt(myIniParamsDeployed.IniFilenameDepolyed)

            ' Removal sections come from the deployed INI, but SourceFullPath is resolved under
            ' the download parameters' UpdatePath. If the download INI was not read, that
            ' UpdatePath is empty and SourceFullPath is the bare Source value.
            myConfigSectionsDeployed = LoadIniSections(myIniParamsDeployed.IniFilenameDepolyed, myIniParamsDownload.UpdatePath)
        End If

        myC3DConfig.isRepairable = myIniParamsDownload.ConfigurationExists
    End Sub

    ''' <summary>
    ''' Returns the given path when it exists or is empty. Otherwise it tries the same name with the
    ''' other of .ini and .txt, with the extension compared case-insensitively, and keeps the twin
    ''' only if it exists. Example: C:\K\a.INI missing and C:\K\a.txt present gives C:\K\a.txt. If
    ''' neither exists, or the extension is .cfg, the input is returned. The argument must not be
    ''' Nothing, since its Length is read first.
    ''' </summary>
    Private Function IniOrTxt(Filename As String) As String
        Dim iniName As String
        iniName = Filename

        If iniName.Length = 0 Then
            Return iniName
        End If

        If File.Exists(iniName) Then
            Return iniName
        End If

        Dim ext As String
        ext = LCase(Path.GetExtension(iniName))
        iniName = Path.GetFileNameWithoutExtension(iniName)
        Select Case ext
            Case ".ini"
                iniName = Path.Combine(Path.GetDirectoryName(Filename), iniName + ".txt")
            Case ".txt"
                iniName = Path.Combine(Path.GetDirectoryName(Filename), iniName + ".ini")
            Case Else
                iniName = Filename
        End Select

        If Not File.Exists(iniName) Then
            iniName = Filename
        End If

        Return iniName
    End Function

    ''' <summary>
    ''' Reports the state captured by the last SetVersion rather than checking the disk again.
    ''' </summary>
    Public Function IsRepairable() As Boolean
        Return myC3DConfig.isRepairable
    End Function

    ''' <summary>
    ''' Checks the disk at call time against the path from the last SetVersion; an empty or unset
    ''' path gives False.
    ''' </summary>
    Public Function IsDownloaded() As Boolean
        Return File.Exists(myC3DConfig.IniPathDownload)
    End Function

    Public Function IsInstalled() As Boolean
        Return File.Exists(myC3DConfig.IniPathDeployed)
    End Function

    ''' <summary>
    ''' Builds a fixed per-machine path, expands any environment tokens in it, and replaces each
    ''' occurrence of the text 2022 with the current VersionYear, so year 2024 looks in the 2024
    ''' folder. The year comes from the last SetVersion; before that it is 0.
    ''' </summary>
    Public Function IsDefaultInstalled() As Boolean
        Dim DefaultIni As String

        Using linkFunctions As New clsWindowsShortcuts
            DefaultIni = "C:\ProgramData\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini"
            DefaultIni = linkFunctions.ExpandEnvironmentVariable(DefaultIni)
            DefaultIni = Replace(DefaultIni, "2022", myC3DConfig.VersionYear.ToString)
            Return File.Exists(DefaultIni)
        End Using
    End Function

    ''' <summary>
    ''' True only when the downloaded and deployed dates are equal and are not DATE_MIN. Two cleared
    ''' parameter sets both hold DATE_MIN and so count as not up to date. UpdatePostProcess copies
    ''' the download date file over the deployed one, which makes the two dates match on the next
    ''' load.
    ''' </summary>
    Public Function IsUpToDate() As Boolean
        Using dateFunctions As New clsDateFunctions
            If dateFunctions.AreDatesEqual(myIniParamsDownload.LastUpdateInstalled, myIniParamsDeployed.LastUpdateInstalled) Then
                If dateFunctions.AreDatesEqual(myIniParamsDownload.LastUpdateInstalled, CDate(DATE_MIN)) Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Compares a caller-supplied date with the deployed date only. Unlike the overload above it
    ''' does not reject DATE_MIN, so a DATE_MIN argument matches a deployment that was never read.
    ''' </summary>
    Public Function IsUpToDate(WebDate As Date) As Boolean
        Using dateFunctions As New clsDateFunctions
            If dateFunctions.AreDatesEqual(WebDate, myIniParamsDeployed.LastUpdateInstalled) Then
                Return True
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Looks for a Profile.aws file in the named subfolder of CurrentVersionProfile; the caller
    ''' supplies the name instead of it being taken from the version options.
    ''' </summary>
    Public Function IsProfileInstalled(ProfileName As String) As Boolean
        Dim profilePath As String

        profilePath = Path.Combine(CurrentVersionProfile, ProfileName)
        profilePath = Path.Combine(profilePath, "Profile.aws")

        Return File.Exists(profilePath)
    End Function

    ''' <summary>
    ''' Gives an empty string while the deployed date is the cleared DATE_MIN value, otherwise the
    ''' short date format of the current culture.
    ''' </summary>
    Public ReadOnly Property DeployedDate() As String
        Get
            Using dateFunctions As New clsDateFunctions
                If dateFunctions.AreDatesEqual(myIniParamsDeployed.LastUpdateInstalled, CDate(DATE_MIN)) Then
                    Return ""
                Else
                    Return myIniParamsDeployed.LastUpdateInstalled.ToShortDateString
                End If
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Version text read from the deployed date file. It is ---- when the key is missing from an
    ''' existing file and empty when no deployed INI was loaded.
    ''' </summary>
    Public ReadOnly Property DeployedVersion() As String
        Get
            Return myIniParamsDeployed.StateKitVersion
        End Get
    End Property

    ''' <summary>
    ''' Values read from one kit INI and its date file. LastUpdateInstalled and StateKitVersion come
    ''' from the date file, FileRemoveList and RegistrySettings come from the INI, and UpdatePath is
    ''' computed. ConfigurationExists marks a read that finished without error.
    ''' </summary>
    Public Structure IniParameters
        Public LastUpdateInstalled As Date
        Public StateKitVersion As String
        Public RegistrySettings As String
        Public UpdatePath As String
        Public FileRemoveList As String
        Public IniFilenameDownload As String
        Public IniFilenameDepolyed As String
        Public DateFilename As String
        Public ConfigurationExists As Boolean
    End Structure

    ''' <summary>
    ''' Starts from the cleared set and returns it unchanged when the INI file is missing. An
    ''' exception during reading leaves ConfigurationExists False but keeps any fields already
    ''' filled in before the failure.
    ''' </summary>
    Private Function LoadIniParameters(iniFileName As String, dateFileName As String) As IniParameters
        Dim iniParams As IniParameters

        iniParams = ClearIniParameters()

        If Not File.Exists(iniFileName) Then
            Return iniParams
        End If

        Try
            Using iniFile As New clsIniFile
                Dim strUpdateDate As String
                ' The update date is read from the date file, not from the INI; a blank result
                ' takes the fallback below.
                strUpdateDate = iniFile.GetINIString(dateFileName, "DATE_VERSION", "Date", "")

                iniParams.StateKitVersion = iniFile.GetINIString(dateFileName, "DATE_VERSION", "Version", "----")
                ' UpdatePath is the downloads folder plus the kit folder for both the download and
                ' the deployed INI, whichever file is being read.
                iniParams.UpdatePath = Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
                iniParams.FileRemoveList = iniFile.GetINIString(iniFileName, "FILE_REMOVE_LIST", "File", "")
                iniParams.RegistrySettings = iniFile.GetINIString(iniFileName, "REGISTRY_SETTINGS", "File", "")

                Using dateFunctions As New clsDateFunctions
                    ' Blank dates, dates whose trimmed text starts with 00, and text that CDate
                    ' cannot parse all fall back to dateFunctions.GetAlternateDate for the INI
                    ' file. Example: a value beginning 00 takes the second case without CDate ever
                    ' being tried.
                    Select Case True
                        Case Len(Trim(strUpdateDate)) = 0
                            iniParams.LastUpdateInstalled = dateFunctions.GetAlternateDate(iniFileName)
                        Case Left(Trim(strUpdateDate), 2) = "00"
                            iniParams.LastUpdateInstalled = dateFunctions.GetAlternateDate(iniFileName)
                        Case Else
                            Try
                                iniParams.LastUpdateInstalled = CDate(strUpdateDate)
                            Catch ex As Exception
                                iniParams.LastUpdateInstalled = dateFunctions.GetAlternateDate(iniFileName)
                            End Try
                    End Select
                End Using
            End Using

            ' Set only after every read above succeeded, so a failure at any step reports the
            ' configuration as absent.
            iniParams.ConfigurationExists = True

        Catch ex As Exception
            iniParams.ConfigurationExists = False
        End Try

        Return iniParams
    End Function

    ''' <summary>
    ''' Baseline value for the fields and for every skipped or failed load. DATE_MIN is the marker
    ''' that IsUpToDate and DeployedDate treat as having no date.
    ''' </summary>
    Private Function ClearIniParameters() As IniParameters
        Dim iniParams As IniParameters
        iniParams.LastUpdateInstalled = CDate(DATE_MIN)
        iniParams.StateKitVersion = ""
        iniParams.UpdatePath = ""
        iniParams.FileRemoveList = ""
        iniParams.RegistrySettings = ""
        iniParams.IniFilenameDepolyed = ""
        iniParams.IniFilenameDownload = ""
        iniParams.ConfigurationExists = False
        iniParams.DateFilename = ""
        Return iniParams
    End Function

    ''' <summary>
    ''' Reloads from the path set by the last SetVersion and stores the result in the field that
    ''' IsUpToDate, the remove-list lookups and UpdatesCopy read.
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
    ''' The setter replaces the cached set wholesale; the section tables and isRepairable are
    ''' recomputed only by the next SetVersion.
    ''' </summary>
    Public Property IniParameters_Download() As IniParameters
        Get
            Return myIniParamsDownload
        End Get
        Set(value As IniParameters)
            myIniParamsDownload = value
        End Set
    End Property

    Public Property IniParameters_Deployed() As IniParameters
        Get
            Return myIniParamsDeployed
        End Get
        Set(value As IniParameters)
            myIniParamsDeployed = value
        End Set
    End Property

    ''' <summary>
    ''' One INI section describing a copy or removal target. Source is relative to the kit folder
    ''' and is resolved into SourceFullPath, and Target has its environment tokens expanded. The
    ''' three flags default to true when their keys are missing.
    ''' </summary>
    Public Structure ConfigUpdatePath
        Public SectionName As String
        Public SourcePath As String
        Public TargetPath As String
        Public CreateFolder As Boolean
        Public Overwrite As Boolean
        Public ClearFirst As Boolean
        Public SourceFullPath As String
    End Structure

    ''' <summary>
    ''' After a successful load, Count equals the number of entries in SectionDict. SectionNames
    ''' keeps the order of the numbered keys, which sets the processing order in UpdatesCopy and
    ''' RemoveStateKitFiles.
    ''' </summary>
    Public Structure ConfigurationSectionData
        Public Count As Integer
        Public SectionNames As List(Of String)
        Public SectionDict As Dictionary(Of String, ConfigUpdatePath)
    End Structure

    ''' <summary>
    ''' Reads CONFIGURATION/SECTIONS as N, then keys 1 to N, each naming a section to read. A
    ''' missing file gives Count 0 with Nothing collections. Any exception, such as a non-numeric
    ''' count, a non-boolean flag or a duplicate name rejected by Dictionary.Add, reaches Return
    ''' Nothing. That returns a default structure with Count 0 as well.
    ''' </summary>
    Public Function LoadIniSections(iniFilename As String, UpdatePath As String) As ConfigurationSectionData
        Dim sectionData As ConfigurationSectionData
        Dim sectionPath As ConfigUpdatePath

        Dim i As Integer
        Dim strSection As String

        If Not File.Exists(iniFilename) Then
            sectionData.Count = 0
            sectionData.SectionDict = Nothing
            sectionData.SectionNames = Nothing

            Return sectionData
        End If

        Try
            Using iniFile As New clsIniFile
                ' The returned string converts to Integer implicitly, and a count of 0 or less
                ' skips the loop.
                sectionData.Count = iniFile.GetINIString(iniFilename, "CONFIGURATION", "SECTIONS", "0")
                sectionData.SectionNames = New List(Of String)
                sectionData.SectionDict = New Dictionary(Of String, ConfigUpdatePath)

                For i = 1 To sectionData.Count
                    ' Example: SECTIONS=3 with key 2 blank loads the sections named by keys 1 and
                    ' 3, and Count is reset to 2 after the loop.
                    strSection = iniFile.GetINIString(iniFilename, "CONFIGURATION", i.ToString, "")
                    If strSection.Length > 0 Then
                        With sectionPath
                            .SectionName = strSection
                            ' The flag strings convert to Boolean implicitly, so true or False in
                            ' any letter case work and other text throws into the Catch.
                            .ClearFirst = iniFile.GetINIString(iniFilename, strSection, "ClearFirst", "true")
                            .CreateFolder = iniFile.GetINIString(iniFilename, strSection, "CreateFolder", "true")
                            .Overwrite = iniFile.GetINIString(iniFilename, strSection, "Overwrite", "true")

                            ' Forward slashes become backslashes, and one leading backslash is
                            ' removed. Path.Combine returns its second argument alone when that
                            ' argument is rooted, so without this SourceFullPath would ignore
                            ' UpdatePath.
                            .SourcePath = Replace(iniFile.GetINIString(iniFilename, strSection, "Source", ""), "/", "\")
                            If Left(.SourcePath, 1) = "\" Then
                                .SourcePath = Mid(.SourcePath, 2)
                            End If
                            .TargetPath = Replace(iniFile.GetINIString(iniFilename, strSection, "Target", ""), "/", "\")

                            Using linkFunctions As New clsWindowsShortcuts
                                .TargetPath = linkFunctions.ExpandEnvironmentVariable(.TargetPath)
                            End Using
                            .SourceFullPath = Path.Combine(UpdatePath, .SourcePath)
                        End With

                        sectionData.SectionNames.Add(strSection)
                        ' sectionPath is a structure, so Add stores a copy and reusing the
                        ' variable on the next pass leaves earlier entries unchanged.
                        sectionData.SectionDict.Add(strSection, sectionPath)
                    End If
                Next i

                sectionData.Count = sectionData.SectionDict.Count
            End Using

            Return sectionData

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one section by name in the download table. An empty table, a missing name or a
    ''' lookup failure returns the default ConfigUpdatePath, with Nothing strings and False flags.
    ''' </summary>
    Private Function GetSectionDownload(SectionName As String) As ConfigUpdatePath
        If myConfigSectionsDownload.Count <= 0 Then
            Return Nothing
        End If

        Try
            If myConfigSectionsDownload.SectionNames.Contains(SectionName) Then
                Return myConfigSectionsDownload.SectionDict.Item(SectionName)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetSectionDownload, against the deployed table.
    ''' </summary>
    Private Function GetSectionDeployed(SectionName As String) As ConfigUpdatePath
        If myConfigSectionsDeployed.Count <= 0 Then
            Return Nothing
        End If

        Try
            If myConfigSectionsDeployed.SectionNames.Contains(SectionName) Then
                Return myConfigSectionsDeployed.SectionDict.Item(SectionName)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes the version's user profile folder and its registry key, logging each step. Returns
    ''' an empty string when no profile name is set or when removal succeeds, otherwise the registry
    ''' helper's message. Errors from the folder deletion are not caught in this method.
    ''' </summary>
    Private Function RemoveRegistryProfile() As String
        Dim strError As String = ""

        With myLog
            .WriteLine("")
            .WriteLine("Removing C3D Profile")
        End With

        Select Case True
            Case IsNothing(myVersionOptions.StateKitProfileName)
                myLog.WriteLine("" + vbTab + "Profile Name is not defined - no profile removed")
                Return strError
            Case myVersionOptions.StateKitProfileName.Length = 0
                myLog.WriteLine("" + vbTab + "Profile Name is not defined - no profile removed")
                Return strError
            Case Else
                myLog.WriteLine("" + vbTab + "Profile Name: " + myVersionOptions.StateKitProfileName)
        End Select


        If myC3DConfig.ProfileUserPath.Length > 0 Then
            If Directory.Exists(myC3DConfig.ProfileUserPath) Then
                With myLog
                    .WriteLine("" + vbTab + "Removing Profile from user location")
                    .WriteLine("" + vbTab + myC3DConfig.ProfileUserPath)
                    .WriteLine("")
                End With

                ' Files go first, then subfolders, then the emptied folder itself, because
                ' Directory.Delete without recursion only removes an empty folder.
                Using fileFunction As New clsFilesAndFolders
                    fileFunction.DeleteFilesFromFolder(myC3DConfig.ProfileUserPath)
                    fileFunction.DeleteFolders(myC3DConfig.ProfileUserPath)
                    If Directory.Exists(myC3DConfig.ProfileUserPath) Then
                        Directory.Delete(myC3DConfig.ProfileUserPath)
                    End If
                End Using
            End If
        End If

        If myC3DConfig.ProfileRegistryPath.Length > 0 Then
            With myLog
                .WriteLine("" + vbTab + "Removing Profile from registry")
                .WriteLine("" + vbTab + myC3DConfig.ProfileRegistryPath)
                .WriteLine("")
            End With
            Using regProfile As New clsRegistry
                ' Only the HKCU hive is touched, using the key path with the bracketed profile
                ' name built in SetVersion.
                strError = regProfile.RemoveKeyPath_HKCU(myC3DConfig.ProfileRegistryPath)
            End Using
        End If

        myLog.WriteLine("")

        Return strError
    End Function

    ''' <summary>
    ''' Removes the desktop shortcut whose file name matches the version's Civil3D_Shortcut setting,
    ''' passing dstBoth as the shortcut type.
    ''' </summary>
    Public Sub RemoveC3DDesktopShortcut()
        Dim linkName As String

        linkName = Path.GetFileName(myVersionOptions.Civil3D_Shortcut)
        Using linkFunctions As New clsWindowsShortcuts
            linkFunctions.DesktopShortcutRemove(linkName, clsWindowsShortcuts.DesktopShortcutType.dstBoth)
        End Using
    End Sub

    ''' <summary>
    ''' Deletes the downloaded archive and the kit folder for one version after refreshing state and
    ''' refusing while the application is running. Returns an empty string on success. A failed
    ''' folder helper call logs and returns a fixed message, and a failing final Directory.Delete
    ''' returns the exception text.
    ''' </summary>
    Public Function RemoveDownload(VersionYear As String) As String
        Dim strError As String = ""

        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)
        ' VersionYear is a string here and converts implicitly to SetVersion's Integer parameter,
        ' so non-numeric text throws.
        SetVersion(VersionYear)
        myC3DInit.SetVersionDefault(VersionYear, clsCivil3D_Initalization.Civil3DProfile.Other)

        If myC3DInit.IsCivil3DRunning Then
            Return "Civil 3D " + VersionYear + " is currently active. Close all versions of Civil 3D before continuing."
        End If

        ' The archive and folder paths come from the web server settings for this version, not
        ' from myC3DConfig.
        Using webServer As New clsStateKit_Web_Server
            webServer.SetVersionYear(myVersionOptions)
            With webServer.WebServerSettings
                If File.Exists(.localZipFilename) Then
                    File.Delete(.localZipFilename)
                End If

                If Directory.Exists(.downloadPath) Then
                    Using fileFunctions As New clsFilesAndFolders
                        If Not fileFunctions.DeleteFolder(.downloadPath) Then
                            strError = "Error removing old State Kit download"
                            myLog.WriteError(strError, "clsCivil3D_Configuration", "RemoveDownload")
                            Return strError
                        End If

                        If Not fileFunctions.DeleteFolders(.downloadPath) Then
                            strError = "Error removing old State Kit download"
                            myLog.WriteError(strError, "clsCivil3D_Configuration", "RemoveDownload")
                            Return strError
                        End If

                        If Directory.Exists(.downloadPath) Then
                            Try
                                Directory.Delete(.downloadPath)
                            Catch ex As Exception
                                Return ex.Message
                            End Try
                        End If
                    End Using
                End If
            End With
        End Using

        Return strError
    End Function

    ''' <summary>
    ''' Uninstall order: refresh state, refuse while the application runs, delete the files named in
    ''' the download kit's remove list, and remove the deployed sections. Then the profile and the
    ''' desktop shortcut go, and last the deployed INI. An error from the list deletion or from
    ''' StateKitRemove stops the sequence, while later failures are logged or ignored.
    ''' </summary>
    Public Function RemoveStateKit(VersionYear As String) As String
        Dim strError As String = ""

        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)
        SetVersion(VersionYear)
        myC3DInit.SetVersionDefault(VersionYear, clsCivil3D_Initalization.Civil3DProfile.Other)

        If myC3DInit.IsCivil3DRunning Then
            Return "Civil 3D " + VersionYear + " is currently active. Close all versions of Civil 3D before continuing."
        End If

        Dim removeFilename As String

        ' When FileRemoveList is empty the combined path is the kit folder itself. File.Exists
        ' returns False for a folder, so nothing is deleted.
        removeFilename = Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
        removeFilename = Path.Combine(removeFilename, myIniParamsDownload.FileRemoveList)

        If File.Exists(removeFilename) Then
            Using fileFunctions As New clsFilesAndFolders
                strError = fileFunctions.DeleteFilesFromListFile(removeFilename)
            End Using
        End If

        If strError.Length > 0 Then
            Return strError
        End If

        strError = StateKitRemove(VersionYear)
        If strError.Length > 0 Then
            Return strError
        End If

        RemoveRegistryProfile()
        RemoveC3DDesktopShortcut()

        Try
            ' A failure to delete the deployed INI is only logged and does not change the returned
            ' value.
            File.Delete(myVersionOptions.StateKitIni_Deployed)
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsCivil3D_Configuration", "RemoveStateKit")
        End Try

        Return strError
    End Function

    ''' <summary>
    ''' Reloads state and returns a message when the deployed INI lists no sections. Otherwise it
    ''' runs RemoveStateKitFiles under a progress dialog. An exception from the removal becomes the
    ''' returned message; on success the deployed sections are read again from the deployed INI.
    ''' </summary>
    Public Function StateKitRemove(VersionYear As Integer) As String
        Dim strError As String = ""

        With myLog
            .WriteLine("")
            .WriteLine("--------------------------------------------------------------------")
            .WriteLine("Removing StateKit Files")
        End With

        SetVersion(VersionYear)

        If myConfigSectionsDeployed.Count <= 0 Then
            strError = "No files/folders found to remove - Configuration sections = 0"
            myLog.WriteLine("" + vbTab + strError)
            Return strError
        End If


        Using myDialog As New clsFormDialogs
            ' RemoveStateKitFiles sets the progress range again with three extra steps, replacing
            ' this range.
            myDialog.ProgressBarSetup(0, myConfigSectionsDeployed.Count, 1)

            If strError.Length = 0 Then
                Try
                    RemoveStateKitFiles(myDialog)
                Catch ex As Exception
                    myLog.WriteError(ex.Message, "", "")
                    strError = "Remove files exception during uninstall: " + ex.Message
                End Try

                If strError.Length > 0 Then
                    Return strError
                End If

                myConfigSectionsDeployed = LoadIniSections(myC3DConfig.IniPathDeployed, myIniParamsDeployed.UpdatePath)
            End If
        End Using

        Return strError
    End Function

    ''' <summary>
    ''' Final uninstall cleanup for all versions. When AddDesktopIcon is set it removes this tool's
    ''' own desktop shortcut, then it deletes the whole downloads folder. The returned string holds
    ''' only the shortcut result; folder errors are logged.
    ''' </summary>
    Public Function StateKitRemovePostProcess() As String
        Dim strError As String = ""

        If myGlobalOptions.AddDesktopIcon Then
            Using linkFunctions As New clsWindowsShortcuts
                strError = linkFunctions.DesktopShortcutRemove("MELVARIA State Kit Updater", clsWindowsShortcuts.DesktopShortcutType.dstBoth)
            End Using
        End If


        Using fileFunction As New clsFilesAndFolders
            Try
                If Directory.Exists(myGlobalOptions.DownloadsFolder) Then
                    With myLog
                        .WriteLine("")
                        .WriteLine("Removing Downloads Folder")
                        .WriteLine("" + vbTab + "-> " + myGlobalOptions.DownloadsFolder)
                    End With

                    ' Files, then subfolders, then the folder itself, since the last
                    ' Directory.Delete call is not recursive.
                    fileFunction.DeleteFilesFromFolder(myGlobalOptions.DownloadsFolder)
                    fileFunction.DeleteFolders(myGlobalOptions.DownloadsFolder)
                    Directory.Delete(myGlobalOptions.DownloadsFolder)
                End If
            Catch ex As Exception
                myLog.WriteError(ex.Message, "clsCivil3D_Configuration", "StateKitRemovePostProcess")
            End Try
        End Using

        Return strError
    End Function

    ''' <summary>
    ''' Walks the deployed sections in SectionNames order and handles each target. Unlike
    ''' UpdatesCopy, the kind of item is decided from the target path. Files and folders are removed
    ''' only when the section's ClearFirst flag is True, and a target that is neither is only
    ''' logged.
    ''' </summary>
    Private Function RemoveStateKitFiles(myDialog As clsFormDialogs) As Integer
        Dim intCountTotal As Integer = 0
        Dim intCount As Integer = 0

        With myLog
            .WriteLine("")
            .WriteLine("---------------------------------------------------------")
            .WriteLine("Removing StateKit Files")
            .WriteLine("")
        End With

        Dim fileOrFolder As clsFilesAndFolders.FileFolderType
        Dim sourceFullFilename As String
        Dim targetFullFilename As String
        Dim isDesktopShortcut As Boolean
        Dim addDesktopIcon As Boolean
        Dim configSection As ConfigUpdatePath


        Using fileFunctions As New clsFilesAndFolders
            ' The range is the section count plus 3, and ProgressUpdate advances it once per
            ' section.
            myDialog.ProgressBarSetup(0, myConfigSectionsDeployed.Count + 3, 1)

            For Each sectionName As String In myConfigSectionsDeployed.SectionNames
                isDesktopShortcut = False
                addDesktopIcon = False

                intCount = intCount + 1
                ' Dictionary.Item returns a copy of the structure, so rewriting the target below
                ' does not change the stored section.
                configSection = myConfigSectionsDeployed.SectionDict.Item(sectionName)

                With myLog
                    .WriteLine("" + vbTab + ".............................")
                    .WriteLine("" + vbTab + "Configuration Section " + intCount.ToString)
                    .WriteLine("" + vbTab + vbTab + "--> Name: " + configSection.SectionName)
                    .WriteLine("" + vbTab + vbTab + "--> Source: " + configSection.SourceFullPath)
                    .WriteLine("" + vbTab + vbTab + "--> Target: " + configSection.TargetPath)

                    ' Treated as a desktop shortcut when the target ends in ".lnk" and its folder
                    ' path contains "Desktop".
                    If Path.GetExtension(configSection.TargetPath).ToLower = ".lnk" AndAlso InStr(Path.GetDirectoryName(configSection.TargetPath), "Desktop") > 0 Then
                        isDesktopShortcut = True

                        ' The tool's own shortcut is recognised by the application title appearing
                        ' in the target path, and with AddDesktopIcon on it is left in place.
                        If configSection.TargetPath.Contains(My.Application.Info.Title) Then
                            addDesktopIcon = myGlobalOptions.AddDesktopIcon
                        End If

                        Using linkFunctions As New clsWindowsShortcuts
                            Dim oneDriveLink As String
                            ' A non-empty OneDriveDesktop value replaces the whole target. That
                            ' only changes logging and progress text, because the shortcut branch
                            ' below removes by the source name.
                            oneDriveLink = linkFunctions.OneDriveDesktop
                            If oneDriveLink.Length > 0 Then
                                configSection.TargetPath = oneDriveLink
                                .WriteLine("" + vbTab + vbTab + "--> Windows Desktop target changed for OneDrive connection: " + configSection.TargetPath)
                            End If
                        End Using
                    End If
                End With

                myDialog.ProgressUpdate("Civil 3D " + myC3DConfig.VersionYear.ToString + " - Processing Section: " + configSection.SectionName, configSection.SourceFullPath + " -> " + configSection.TargetPath)

                ' Trimming makes a target of only spaces count as blank, so the section is
                ' skipped.
                targetFullFilename = Trim(configSection.TargetPath)
                Select Case targetFullFilename.Length
                    Case 0
                        myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Trimmed target path variable is blank, nothing removed")
                    Case Else
                        sourceFullFilename = Trim(configSection.SourceFullPath)
                        fileOrFolder = fileFunctions.IsFileOrFolder(targetFullFilename)

                        Select Case True
                            Case isDesktopShortcut
                                If Not addDesktopIcon Then
                                    Using linkFunctions As New clsWindowsShortcuts
                                        ' The shortcut to remove is named after the source file
                                        ' without its extension; a source ending in Tools.lnk
                                        ' removes the shortcut named Tools.
                                        linkFunctions.DesktopShortcutRemove(Path.GetFileNameWithoutExtension(sourceFullFilename), clsWindowsShortcuts.DesktopShortcutType.dstBoth)
                                    End Using
                                End If
                            Case fileOrFolder = clsFilesAndFolders.FileFolderType.IsFile
                                myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Target is a file")
                                ' Lets the progress dialog process pending window messages before
                                ' the file is deleted.
                                System.Windows.Forms.Application.DoEvents()
                                If configSection.ClearFirst Then
                                    If File.Exists(targetFullFilename) Then
                                        fileFunctions.SetFileReadOnly(targetFullFilename, False)
                                        File.Delete(targetFullFilename)
                                    End If
                                End If
                            Case fileOrFolder = clsFilesAndFolders.FileFolderType.IsFolder
                                myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Target is a folder")
                                If configSection.ClearFirst Then
                                    fileFunctions.SetFolderReadOnly(targetFullFilename, False)
                                    fileFunctions.DeleteFilesFromFolder(targetFullFilename)
                                    fileFunctions.DeleteFolders(targetFullFilename)
                                    Try
                                        ' The folder itself is removed only when the section also
                                        ' has CreateFolder set; any error here, such as leftover
                                        ' content, is swallowed.
                                        If configSection.CreateFolder = True Then
                                            Directory.Delete(targetFullFilename)
                                        End If
                                    Catch
                                    End Try
                                End If
                            Case Else
                                myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Target is not recognized as either a file or folder")
                                myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Nothing removed")
                        End Select
                End Select

                myLog.WriteLine("")
            Next
        End Using

        Return intCountTotal
    End Function

    ''' <summary>
    ''' Install sequence for one version year, returning the first error text or an empty string. It
    ''' refreshes state and refuses while the application runs, initialises components and runs the
    ''' pre-update script. Then it applies the remove list, copies the kit and removes the old
    ''' profile. Last it writes the registry entries and runs the post-update script.
    ''' </summary>
    Public Function PerformUpdate(VersionYear As Integer) As String
        Dim strError As String = ""

        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)
        SetVersion(VersionYear)
        myC3DInit.SetVersionDefault(VersionYear, clsCivil3D_Initalization.Civil3DProfile.Other)

        If myC3DInit.IsCivil3DRunning Then
            Return "Civil 3D is currently active. Close all versions of Civil 3D before continuing."
        End If

        ' The storm and sanitary component is initialised only when installed and not yet
        ' initialised, then the main application if needed, all before any file changes.
        If myC3DInit.IsStormAndSanitaryInstalled Then
            If Not myC3DInit.IsStormAndSanitaryInitialized Then
                myC3DInit.InitializeSSA()
            End If
        End If
        If Not myC3DInit.IsCivil3DInitialized Then
            myC3DInit.InitializeCivil3D()
        End If

        ' The pre-update script runs only when the configured file exists, and its outcome is not
        ' checked.
        If File.Exists(myVersionOptions.ScriptToRunBeforeUpdate) Then
            With myLog
                .WriteLine("")
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("Running Pre Update Script")
                .WriteLine(myVersionOptions.ScriptToRunBeforeUpdate)
            End With
            Using myScriptFile As New clsScriptFile
                myScriptFile.RunScript(myVersionOptions.ScriptToRunBeforeUpdate, "", False, True)
            End Using
            With myLog
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("")
            End With
        End If

        Dim removeFilename As String

        removeFilename = Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
        ' Files listed in the download kit's remove list are deleted before anything is copied; an
        ' empty list name resolves to the folder and is skipped.
        removeFilename = Path.Combine(removeFilename, myIniParamsDownload.FileRemoveList)

        If File.Exists(removeFilename) Then
            Using fileFunctions As New clsFilesAndFolders
                strError = fileFunctions.DeleteFilesFromListFile(removeFilename)
            End Using
        End If

        If strError.Length > 0 Then
            Return strError
        End If

        ' UpdatesInstall calls SetVersion again, so its parameters and sections reflect the disk
        ' after the remove list ran.
        strError = UpdatesInstall(VersionYear)
        If strError.Length > 0 Then
            Return strError
        End If

        ' The existing profile is removed after the copy, and its result is not checked.
        RemoveRegistryProfile()

        ' RegistryTextFile_Download must not be Nothing here, since its Length is read.
        If myVersionOptions.RegistryTextFile_Download.Length > 0 Then
            Dim RegistryFile As String
            RegistryFile = Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
            RegistryFile = Path.Combine(RegistryFile, myVersionOptions.RegistryTextFile_Download)

            If File.Exists(RegistryFile) Then
                Dim regData As List(Of clsRegistry.RegInfo)

                Using regInstall As New clsRegistry
                    regData = regInstall.ReadRegistryTextFile(RegistryFile)
                    ' An empty KeyName only creates the key, otherwise the value is written.
                    ' The first entry that fails ends the loop, and its message is returned.
                    For Each regInfo As clsRegistry.RegInfo In regData
                        If regInfo.KeyName.Length = 0 Then
                            If regInfo.isCurrentUser Then
                                strError = regInstall.CreateSubKey_HKCU(regInfo.KeyPath)
                            Else
                                strError = regInstall.CreateSubKey_HKLM(regInfo.KeyPath)
                            End If
                        Else
                            If regInfo.isCurrentUser Then
                                strError = regInstall.UpdateKeyValue_HKCU(regInfo.KeyPath, regInfo.KeyName, regInfo.KeyValue, regInfo.KeyValueKind, True)
                            Else
                                strError = regInstall.UpdateKeyValue_HKLM(regInfo.KeyPath, regInfo.KeyName, regInfo.KeyValue, regInfo.KeyValueKind, True)
                            End If
                        End If
                        If strError.Length > 0 Then Exit For
                    Next
                    If strError.Length > 0 Then
                        Return strError
                    End If
                End Using
            End If
        End If

        ' Reached only after every registry entry succeeded; like the pre-update script, it runs
        ' only when the file exists.
        If File.Exists(myVersionOptions.ScriptToRunAfterUpdate) Then
            With myLog
                .WriteLine("")
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("Running Post Update Script")
                .WriteLine(myVersionOptions.ScriptToRunAfterUpdate)
            End With
            Using myScriptFile As New clsScriptFile
                myScriptFile.RunScript(myVersionOptions.ScriptToRunAfterUpdate, "", False, True)
            End Using
            With myLog
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("")
            End With
        End If

        Return strError
    End Function

    ''' <summary>
    ''' Runs once after updates for a list of years. For each year it refreshes state, copies the
    ''' date file and, at most once, updates group policy. Afterwards it copies this tool's shortcut
    ''' to the desktop when AddDesktopIcon is set. The returned string is the first copy error or
    ''' the shortcut result.
    ''' </summary>
    Public Function UpdatePostProcess(VersionList As List(Of Integer)) As String
        Dim strError As String = ""
        Dim verYear As Integer

        Dim gpUpdated As Boolean = False

        For Each verYear In VersionList
            myVersionOptions = myAppOptions.GetVersionOptions(verYear)
            SetVersion(verYear)

            'Copy date file
            Try
                ' Overwrites the deployed date file with the downloaded one, so both carry the
                ' same DATE_VERSION values that IsUpToDate compares after the next load. A failed
                ' copy returns at once and skips the remaining years and the shortcut step.
                File.Copy(myVersionOptions.StateKit_DateFile_Download, myVersionOptions.StateKit_DateFile_Deployed, True)
            Catch ex As Exception
                myLog.WriteError(ex.Message, "clsCivil3D_Configuration", "UpdatePostProcess")
                Return ex.Message
            End Try

            ' gpUpdated limits UpdateGroupPolicy to one call per invocation, made for the first
            ' year whose options ask for it.
            If myVersionOptions.UpdateGroupPolicy And Not gpUpdated Then
                myC3DInit.UpdateGroupPolicy()
                gpUpdated = True
            End If
        Next

        'Copy shortcut icon to desktop
        If myGlobalOptions.AddDesktopIcon Then
            Dim linkName As String

            ' The shortcut is looked for next to the executable and named after the assembly, for
            ' example Updater.lnk for an assembly named Updater.
            linkName = Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName + ".lnk")

            Using linkFunctions As New clsWindowsShortcuts
                strError = linkFunctions.CopyShortcutToDesktop(linkName, True, True)
            End Using
        End If

        Return strError
    End Function

    ''' <summary>
    ''' Reloads state, requires at least one download section, and copies under a progress dialog.
    ''' Copying zero files is returned as the error No files copied, and an exception becomes a copy
    ''' error message. On success the download sections are read again from the downloaded INI.
    ''' </summary>
    Public Function UpdatesInstall(VersionYear As Integer) As String
        Dim strError As String = ""

        With myLog
            .WriteLine("")
            .WriteLine("--------------------------------------------------------------------")
            .WriteLine("Installing Updates")
        End With

        SetVersion(VersionYear)

        If myConfigSectionsDownload.Count <= 0 Then
            strError = "No files/folders found to update - Configuration sections = 0"
            myLog.WriteLine("" + vbTab + strError)
            Return strError
        End If

        Using myDialog As New clsFormDialogs

            myDialog.ProgressBarSetup(0, myConfigSectionsDownload.Count, 1)

            If strError.Length = 0 Then
                Dim intUpdates As Integer = 0
                Try
                    intUpdates = UpdatesCopy(myDialog)
                    If intUpdates > 0 Then
                        myLog.WriteLine("")
                        myLog.WriteLine("**********************************************************")
                        myLog.WriteLine("")
                        myLog.WriteLine("" + vbTab + "Total number of files copied: " + Math.Abs(intUpdates).ToString)
                        myLog.WriteLine("")
                        myLog.WriteLine("**********************************************************")
                        strError = ""
                    Else
                        strError = "No files copied"
                    End If
                Catch ex As Exception
                    myLog.WriteError(ex.Message, "", "")
                    strError = "Copy files exception during update: " + ex.Message
                End Try

                If strError.Length > 0 Then
                    Return strError
                End If

                myConfigSectionsDownload = LoadIniSections(myC3DConfig.IniPathDownload, myIniParamsDownload.UpdatePath)
            End If
        End Using

        Return strError
    End Function

    ''' <summary>
    ''' Walks the download sections in SectionNames order and copies each source to its target,
    ''' returning the number of files copied across all sections. The kind of item is decided from
    ''' the source path, and blank targets or unrecognised sources are only logged.
    ''' </summary>
    Private Function UpdatesCopy(myDialog As clsFormDialogs) As Integer
        Dim intCountTotal As Integer = 0
        Dim intCountFiles As Integer = 0
        Dim intCountSections As Integer = 0

        With myLog
            .WriteLine("")
            .WriteLine("---------------------------------------------------------")
            .WriteLine("Copying Updates")
            .WriteLine("")
        End With

        Dim fileOrFolder As clsFilesAndFolders.FileFolderType
        Dim sourceFullFilename As String
        Dim targetFullFilename As String
        Dim isDesktopShortcut As Boolean
        Dim addDesktopIcon As Boolean
        Dim configSection As ConfigUpdatePath


        Using fileFunctions As New clsFilesAndFolders
            myDialog.ProgressBarSetup(0, myConfigSectionsDownload.Count + 3, 1)

            For Each sectionName As String In myConfigSectionsDownload.SectionNames
                isDesktopShortcut = False
                addDesktopIcon = False

                intCountSections = intCountSections + 1
                configSection = myConfigSectionsDownload.SectionDict.Item(sectionName)

                With myLog
                    .WriteLine("" + vbTab + ".............................")
                    .WriteLine("" + vbTab + "Configuration Section " + intCountSections.ToString)
                    .WriteLine("" + vbTab + vbTab + "--> Name: " + configSection.SectionName)
                    .WriteLine("" + vbTab + vbTab + "--> Source: " + configSection.SourceFullPath)
                    .WriteLine("" + vbTab + vbTab + "--> Target: " + configSection.TargetPath)

                    If Path.GetExtension(configSection.TargetPath).ToLower = ".lnk" AndAlso InStr(Path.GetDirectoryName(configSection.TargetPath), "Desktop") > 0 Then
                        isDesktopShortcut = True

                        If configSection.TargetPath.Contains(My.Application.Info.Title) Then
                            addDesktopIcon = myGlobalOptions.AddDesktopIcon
                        End If

                        Using linkFunctions As New clsWindowsShortcuts
                            Dim oneDriveLink As String
                            oneDriveLink = linkFunctions.OneDriveDesktop
                            If oneDriveLink.Length > 0 Then
                                configSection.TargetPath = oneDriveLink
                                .WriteLine("" + vbTab + vbTab + "--> Windows Desktop target changed for OneDrive connection: " + configSection.TargetPath)
                            End If
                        End Using
                    End If
                End With

                myDialog.ProgressUpdate("Civil 3D " + myC3DConfig.VersionYear.ToString + " - Processing Section: " + configSection.SectionName, configSection.SourceFullPath + " -> " + configSection.TargetPath)

                targetFullFilename = Trim(configSection.TargetPath)
                Select Case targetFullFilename.Length
                    Case 0
                        myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Trimmed target path variable is blank, nothing copied")
                    Case Else
                        sourceFullFilename = Trim(configSection.SourceFullPath)
                        ' Unlike removal, here the source path decides between file and folder
                        ' handling.
                        fileOrFolder = fileFunctions.IsFileOrFolder(sourceFullFilename)

                        Select Case True
                            Case isDesktopShortcut
                                ' A desktop shortcut section copies its source shortcut through
                                ' CopyShortcutToDesktop, except for this tool's own shortcut when
                                ' AddDesktopIcon is on.
                                If Not addDesktopIcon Then
                                    Using linkFunctions As New clsWindowsShortcuts
                                        If linkFunctions.CopyShortcutToDesktop(sourceFullFilename, True, True).Length = 0 Then
                                            myLog.WriteLine("" + vbTab + vbTab + "--> Windows Shortcut copied to desktop")
                                        Else
                                            myLog.WriteLine("" + vbTab + vbTab + "--> Error copying Windows Shortcut to desktop")
                                        End If
                                    End Using
                                End If
                            Case fileOrFolder = clsFilesAndFolders.FileFolderType.IsFile
                                myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Source is a file")
                                System.Windows.Forms.Application.DoEvents()
                                ' With ClearFirst the existing target is made writable and
                                ' deleted, so the copy branch just below runs.
                                If configSection.ClearFirst Then
                                    If File.Exists(targetFullFilename) Then
                                        fileFunctions.SetFileReadOnly(targetFullFilename, False)
                                        File.Delete(targetFullFilename)
                                    End If
                                End If

                                ' A missing target gets its folder created and the file copied; a
                                ' copy error is logged, the file is not counted, and the loop goes
                                ' on.
                                If Not File.Exists(targetFullFilename) Then
                                    Try
                                        Dim targetFolder As String
                                        targetFolder = Path.GetDirectoryName(targetFullFilename)
                                        If Not Directory.Exists(targetFolder) Then
                                            Directory.CreateDirectory(targetFolder)
                                        End If
                                        File.Copy(sourceFullFilename, targetFullFilename, True)
                                        intCountTotal += 1
                                        intCountFiles += 1
                                        myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Target does not exist, file copied")
                                    Catch ex As Exception
                                        myLog.WriteError(ex.Message, "", "")
                                    End Try
                                Else
                                    ' With Overwrite set the file is copied whenever the target
                                    ' exists; the write times are only logged and are not
                                    ' compared.
                                    If configSection.Overwrite Then
                                        myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Target exists, Overwrite = True")
                                        myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Source and Target file modification dates used for date comparison")
                                        myLog.WriteLine("" + vbTab + vbTab + vbTab + vbTab + "----> Target file last update date:" + File.GetLastWriteTime(targetFullFilename).ToString)
                                        myLog.WriteLine("" + vbTab + vbTab + vbTab + vbTab + "----> Source file last update date:" + File.GetLastWriteTime(sourceFullFilename).ToString)
                                        File.Copy(sourceFullFilename, targetFullFilename, True)
                                        intCountTotal += 1
                                        intCountFiles += 1
                                        myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Date comparison = True, file copied")
                                    Else
                                        myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Target exists, Overwrite = False, file not copied")
                                    End If
                                End If
                            Case fileOrFolder = clsFilesAndFolders.FileFolderType.IsFolder
                                myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Source is a folder")
                                ' ClearFirst empties the target folder before the copy. CopyFolder
                                ' receives the download date and the Overwrite flag, and its
                                ' result is added to the total as an absolute value.
                                If configSection.ClearFirst Then

                                    fileFunctions.SetFolderReadOnly(targetFullFilename, False)

                                    fileFunctions.DeleteFilesFromFolder(targetFullFilename)
                                    fileFunctions.DeleteFolders(targetFullFilename)
                                End If
                                intCountFiles = fileFunctions.CopyFolder(sourceFullFilename, targetFullFilename, myIniParamsDownload.LastUpdateInstalled, False, configSection.Overwrite)
                                intCountTotal += Math.Abs(intCountFiles)
                            Case Else
                                myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Source is not recognized as either a file or folder")
                                myLog.WriteLine("" + vbTab + vbTab + vbTab + "---> Nothing updated")
                        End Select
                End Select
                myLog.WriteLine("")
                myLog.WriteLine("" + vbTab + "Files copied: " + intCountFiles.ToString)
                myLog.WriteLine("")
                myLog.WriteLine("")

            Next
        End Using
        Return intCountTotal
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Releases nothing; it only records that disposal has run, so repeated calls do nothing
        ' more.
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
