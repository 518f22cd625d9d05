' Startup and shutdown logic for the updater. MainStart prepares a temp folder and log, then loads
' options from an ini file or from built-in defaults, and fills the module-level helper objects
' that other code reads. It then walks each configured version and adds one status row per version
' to the main form's list view. For installed versions it first downloads and reads the published
' date file. MainEnd closes the log that MainStart opened, so the two are meant to bracket the
' application's run.
Imports System.IO
Imports Ionic.Zip
Imports TelmeRix.clsAppOptions
Module modMain
    Public Const APP_NAME As String = "MELVARIA State Kit Updater"
    Public Const APP_NAME_INSTALLER As String = "MELVARIA State Kit Updater"
    ' =============================================================================================================================
    '  Defaults for MELVARIA
    ' =============================================================================================================================
    Public Const DEFAULT_VERSION As String = "2022"
    Public Const DEFAULT_DOWNLOADS_FOLDER As String = "C:\ZENLABEX\StateKit\Downloads"
    Public Const DEFAULT_STATEKIT_HOME_FOLDER As String = "C:\ZENLABEX\StateKit"
    Public Const DEFAULT_PROFILE_NAME As String = "MELVARIA"
    Public Const DEFAULT_STATEKIT_PREFIX As String = "MELVARIAStateKit"
    Public Const DEFAULT_STATEKITINI_DOWNLOAD As String = "Source\App\MDTSK2022.bundle\Content\MELVARIAStatekit.ini"
    Public Const DEFAULT_STATEKITINI_FILE As String = "C:\ProgramData\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStatekit.ini"
    Public Const DEFAULT_STATEKITDATE_FILE As String = "C:\ProgramData\Autodesk\ApplicationPlugins\MDTSK2022.bundle\Content\MELVARIAStateKit_2022_Date.txt"
    Public Const DEFAULT_STATEKIT_SOURCEZIP As String = "https://downloads.example/other/webdata/external/CaddResources/StateKit/MELVARIAStateKit_2021.zip"
    Public Const DEFAULT_STATEKIT_DATEFILE As String = "https://downloads.example/other/webdata/external/CaddResources/StateKit/update2022.txt"
    Public Const DEFAULT_ACAD_VERSION_ID As String = "R24.1"
    Public Const DEFAULT_ACAD_REGISTRY_FOLDER As String = "ACAD-5100:409"
    Public Const DEFAULT_HELP_FILE As String = "MELVARIA StateKit Updater User's Guide.pdf"

    Public Const END_SCRIPT As String = "C:\ZENLABEX\StateKit\Civil 3D\<<%%YEAR%%>>\Tools\Support"
    Public Const DEFAULT_INI As String = "StandardDesktopConfiguration.ini"
    Public Const DATE_MIN As String = "01/01/1900"

    Public VerboseLogFile As Boolean = False
    ''' <summary>
    ''' Only the file name; MainStart joins it to App_Temp_Path, so the log lands in the per-user
    ''' temp folder.
    ''' </summary>
    Private LOG_FILENAME As String = My.Application.Info.Title & ".log"
    Public myLog As clsLogFile
    ' ================================================================================================================================
    '  Application Status
    ' ================================================================================================================================
    Public myC3DInit As clsCivil3D_Initalization
    Public myC3DConfig As clsCivil3D_Configuration
    Public myAppOptions As clsAppOptions
    Public myGlobalOptions As clsAppOptions.GlobalOptions
    Public myVersionOptions As clsAppOptions.VersionOptions
    Public myDialog As clsFormDialogs
    Public myWebServer As clsStateKit_Web_Server
    ' ================================================================================================================================
    '  STATEKIT Status
    ' ================================================================================================================================
    Public Const STATEKIT_STATUS_C3D_NOTINSTALLED As String = "Civil 3D Not Installed"
    Public Const STATEKIT_STATUS_UPTODATE As String = "Up to date"
    Public Const STATEKIT_STATUS_PENDING As String = "Update Pending"
    Public Const STATEKIT_STATUS_INSTALLED As String = "Installed"
    Public Const STATEKIT_STATUS_UNAVAILABLE As String = "Not Installed/Not Available"
    ''' <summary>
    ''' Set by CreateTempFolder, which must run before any code that builds paths from it, such as
    ''' the log file.
    ''' </summary>
    Public App_Temp_Path As String
    ''' <summary>
    ''' Reset to False at the start of each MainStart and then ORed across installed versions, so
    ''' one repairable version is enough to make it True.
    ''' </summary>
    Public RepairsAvailable As Boolean
    Public UpdateFileChecks As Integer
    ' =====================================================================================================================
    Public Function MainStart() As String
        ' An empty string means success; any other value is the exception message, shown to the
        ' user and returned unchanged.
        Dim ErrorMessage As String = CreateTempFolder()
        Dim LogFileName As String
        Dim StateKitDate As Date
        If ErrorMessage.Length > 0 Then
            MsgBox(ErrorMessage)
            Return ErrorMessage
        End If
        ' With a title of "Updater", this gives %TEMP%\<CompanyName>\Updater\Updater.log.
        LogFileName = Path.Combine(App_Temp_Path, LOG_FILENAME)
        ' Initializations
        myLog = New clsLogFile
        With myLog
            .OpenFile_ForWrite(LogFileName)    ' Create new log file
            .WriteHeader()
            .WriteLine("")
        End With
        ' =====================================================================================================================
        ' Process the commad line and build the ini file
        ' =====================================================================================================================
        myAppOptions = New clsAppOptions
        myC3DInit = New clsCivil3D_Initalization
        myC3DConfig = New clsCivil3D_Configuration
        myDialog = New clsFormDialogs
        myWebServer = New clsStateKit_Web_Server

        Dim IniFileName As String
        ' Nothing and an empty string are handled the same way: both fall back to the default ini
        ' beside the executable.
        IniFileName = myAppOptions.ParseCommandLine()
        If IsNothing(IniFileName) Then
            IniFileName = Path.Combine(My.Application.Info.DirectoryPath, DEFAULT_INI)
        ElseIf IniFileName.Length = 0 Then
            IniFileName = Path.Combine(My.Application.Info.DirectoryPath, DEFAULT_INI)
        End If
        If File.Exists(IniFileName) Then
            myAppOptions.BuildDictionaryFromIni(IniFileName)
            ' The chosen ini path is kept in the VB per-user settings store under the "Deployment"
            ' section.
            SaveSetting(APP_NAME, "Deployment", "INI_Filename", IniFileName)
        Else
            myAppOptions.BuildDefaultDictionary()
            Try
                ' DeleteSetting raises an error when no saved section exists, which is the usual
                ' case on first run, so the error is ignored.
                DeleteSetting(APP_NAME)
            Catch ex As Exception
            End Try
        End If
        myGlobalOptions = myAppOptions.GlobalSettings
        ' =====================================================================================================================
        Dim StateKitStatusVersion As String
        Dim StateKitLatestVersion As String
        Dim StateKitStatusText As String
        StateKitStatusText = ""
        RepairsAvailable = False
        GetVersionString()
        ' =====================================================================================================================
        ' Get the C3D and SSA versions and check for the latest StateKit version
        ' =====================================================================================================================
        Dim ListStr As New List(Of String)
        ' Each pass reuses ListStr and resets the two version strings, so an uninstalled version
        ' never shows values left over from the previous one.
        For Each VersionIdx As Integer In myAppOptions.VersionList
            myC3DConfig.SetVersion(VersionIdx)
            Dim myC3DInfo As clsCivil3D_Initalization.Civil3DParameters = myC3DInit.GetC3DVersion(VersionIdx)
            myC3DInit.GetSSAVersion(VersionIdx)
            ListStr.Clear()
            StateKitLatestVersion = ""
            StateKitStatusVersion = ""
            If myC3DInfo.isInstalled Then
                myVersionOptions = myAppOptions.GetVersionOptions(VersionIdx)
                With myC3DConfig
                    RepairsAvailable = RepairsAvailable Or .IsRepairable
                End With
                With myWebServer
                    .SetVersionYear(myVersionOptions)
                    ' Any download failure ends MainStart at once, so later versions get no row in
                    ' the list view.
                    ErrorMessage = .DownloadDateFile()
                    If ErrorMessage.Length > 0 Then Return ErrorMessage
                    ' Fills StateKitDate and both version strings by reference from the downloaded
                    ' date file.
                    .GetDateAndVersion(StateKitDate, StateKitLatestVersion, StateKitStatusVersion)
                End With
            End If
            ' Order matters: an uninstalled version is reported first, and the version comparison
            ' runs only when the product is present. For latest "3.2" and an outdated deployment
            ' the text becomes "Update Pending - V3.2".
            If myC3DInfo.isInstalled = False Then
                StateKitStatusText = STATEKIT_STATUS_C3D_NOTINSTALLED
            ElseIf myC3DConfig.IsVersionUptoDate(StateKitLatestVersion) Then
                StateKitStatusText = STATEKIT_STATUS_UPTODATE
            Else
                StateKitStatusText = STATEKIT_STATUS_PENDING & " - V" & StateKitLatestVersion
            End If
            ' Row columns in order: label, installed flag, initialized flag, status text, deployed
            ' date, deployed version, status version. The list view's column layout has to match
            ' this order.
            ListStr.Add("Civil 3D " & VersionIdx.ToString)
            ListStr.Add(myC3DInfo.isInstalled.ToString)
            ListStr.Add(myC3DInfo.isIntialized.ToString)
            ListStr.Add(StateKitStatusText)
            ListStr.Add(myC3DConfig.DeployedDate)
            ListStr.Add(myC3DConfig.DeployedVersion)
            ListStr.Add(StateKitStatusVersion)
            ' This local instance hides the module-level myDialog and is disposed after each row
            ' is added.
            Using myDialog As New clsFormDialogs
                myDialog.ListView_Item_Add(ListStr, frmMain.lvCivil3DVersions, frmMain.lblMajor)
            End Using
        Next
        ' Reaching here means every date-file download succeeded, so this returns the empty string
        ' from CreateTempFolder.
        Return ErrorMessage
    End Function
    Public Sub MainEnd()
        ' If MainStart returned before myLog was created, the call fails on Nothing, and that
        ' error is swallowed too.
        Try
            myLog.CloseFile_ForWrite()
        Catch ex As Exception
        End Try
    End Sub
    Public Function VersionID() As String
        Return " - Version: " & My.Application.Info.Version.ToString
    End Function
    Private Function CreateTempFolder() As String
        Try
            ' Resolves to %TEMP%\<CompanyName>\<Title>; CreateDirectory also builds the company
            ' level if it is missing.
            App_Temp_Path = Path.Combine(Environ("TEMP"), My.Application.Info.CompanyName & "\" & My.Application.Info.Title)
            If Not Directory.Exists(App_Temp_Path) Then Directory.CreateDirectory(App_Temp_Path)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' True only when the registry helper returns a non-empty string for the profile-named key
    ''' under the HKLM path.
    ''' </summary>
    Public Function MELVARIAComputer() As Boolean
        Dim MELVARIA_BIM_StateKit_Status As String = ""
        Using myRegistry As New clsRegistry
            MELVARIA_BIM_StateKit_Status = myRegistry.DoesKeyExist_HKLM("SOFTWARE\Autodesk", DEFAULT_PROFILE_NAME)
        End Using
        Return (MELVARIA_BIM_StateKit_Status.Length > 0)
    End Function
    ''' <summary>
    ''' For a VersionList of 2021 and 2022 this returns " 2021 2022", with each value preceded by a
    ''' space.
    ''' </summary>
    Private Function GetVersionString() As String
        Dim ret As String = ""
        For Each val As Integer In myAppOptions.VersionList
            ret += " " & CStr(val)
        Next
        Return ret
    End Function
End Module
