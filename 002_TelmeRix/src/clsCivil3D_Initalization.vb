' Keeps a record per version year of where C3D and SSA are installed and whether their per-user
' data exists, and runs a first-time setup that starts each program, waits, then kills it.
' AddVersion builds both records from an INI file, registry helpers and the path constants, and
' stores them in dictionaries keyed by year. GetC3DVersion and GetSSAVersion read those records
' back into the shared fields myC3D and mySSA. Most public methods load the requested year into
' these fields first. StopCivil3D, StopSSA, SetProfile and the parameterless IsCivil3DInitialized
' act on whatever year was loaded last. Every YYYY in the path constants is replaced by the
' version year.
Imports System.IO

Public Class clsCivil3D_Initalization : Implements IDisposable

#Region "Variables & Paramters"

    ' INI File Parameters--------------------------------------------------------------------

#Region "INI PARAMETERS"

    ''' <summary>
    ''' INI section whose keys are version years as text; each value is the version ID handed to the
    ''' registry lookups in AddVersion.
    ''' </summary>
    Private Const INI_SECTION_VERSION As String = "C3D_VERSION_ID"

    ''' <summary>
    ''' INI section, also keyed by year, that gives the profile folder passed to the registry
    ''' lookups alongside the version ID.
    ''' </summary>
    Private Const INI_SECTION_REGISTRY = "PROFILE_FOLDERS"

#End Region

#Region "C3D PARAMETERS"

    ' C3D Parameters ------------------------------------------------------------------------

    Private Const C3D_EXE_NAME As String = "acad"

    ''' <summary>
    ''' Fallback executable path, used when the INI file is missing or the registry gives an empty
    ''' product folder.
    ''' </summary>
    Public Const C3D_PATH As String = "C:\Program Files\Autodesk\AutoCAD YYYY\acad.exe"

    ''' <summary>
    ''' Launch arguments for each profile. StartCivil3D always uses the Imperial one, while Metric
    ''' and Other reach ProfileDefault only through SetProfile.
    ''' </summary>
    Private Const C3D_IMPERIAL_PROFILE As String = "/ld ""C:\Program Files\Autodesk\AutoCAD YYYY\\AecBase.dbx"" /p ""<<C3D_Imperial>>"" /product ""C3D"""
    Private Const C3D_METRIC_PROFILE As String = "/ld ""C:\Program Files\Autodesk\AutoCAD YYYY\\AecBase.dbx"" /p ""<<C3D_Metric>>"" /product ""C3D"" /language ""en-US"""
    Private Const C3D_OTHER_PROFILE As String = "/ld ""C:\Program Files\Autodesk\AutoCAD YYYY\\AecBase.dbx"" /p ""OTHER_PROFILE"" /product ""C3D"" /language ""en-US"""

    ''' <summary>
    ''' Process name that IsSSARunning and StopSSA match against.
    ''' </summary>
    Private Const SSA_EXE_NAME As String = "StormSanitary"

    ''' <summary>
    ''' One year's C3D record as built by AddVersion. Path holds the full executable path, and the
    ''' Profile fields hold finished argument strings.
    ''' </summary>
    Public Structure Civil3DParameters
        Public Path As String
        Public AppDataPath As String
        Public PatchNumber As String
        Public ProfileDefault As String
        Public ProfileImperial As String
        Public ProfileMetric As String
        Public ProfileOther As String
        Public VersionYear As Integer
        Public isInstalled As Boolean
        Public isIntialized As Boolean
        Public VersionID As String
        Public ProfileFolder As String
    End Structure

    ''' <summary>
    ''' Picks the argument string that SetProfile copies into ProfileDefault; any value other than
    ''' Metric or Other falls back to Imperial.
    ''' </summary>
    Public Enum Civil3DProfile
        Imperial
        Metric
        Other
    End Enum

#End Region

#Region "SSA PARAMETERS"

    ' Storm and Sanitary Parameters ---------------------------------------------------------

    Public Const SSA_PATH As String = "C:\Program Files (x86)\Autodesk\SSA YYYY\StormSanitary.exe"
    ''' <summary>
    ''' Database folder; AddVersion's initialized flag needs only the folder to exist, but
    ''' IsStormAndSanitaryInitialized also needs it to contain files.
    ''' </summary>
    Private Const SSA_DATABASE As String = "C:\ProgramData\Autodesk\SSA YYYY\Database"

    Private Const SLEEP_VALUE_SSA As Integer = 20000 '(in milliseconds)

    Public Structure SSAParameters
        Public StormSanitaryPath As String
        Public StormSanitaryDatabase As String
        Public isInstalled As Boolean
        Public isIntialized As Boolean
    End Structure

#End Region

    ''' <summary>
    ''' Wait per attempt: InitializeCivil3D checks up to three times (60 seconds at most), and
    ''' InitializeSSA waits once.
    ''' </summary>
    Private Const SLEEP_VALUE As Integer = 20000 '(in milliseconds)

    ' Structure Members ---------------------------------------------------------------------

    Private myC3D As Civil3DParameters
    ''' <summary>
    ''' myC3D and mySSA are scratch copies that almost every method overwrites, so a value read
    ''' after another call may belong to a different year.
    ''' </summary>
    Private mySSA As SSAParameters
    ''' <summary>
    ''' Name logged by SetProfile for Civil3DProfile.Other; it starts empty.
    ''' </summary>
    Private Profile_Other As String = ""
    ''' <summary>
    ''' Expanded profile file path, set by InitializeCivil3D and tested by DefaultProfileExists;
    ''' while it is Nothing, File.Exists returns False.
    ''' </summary>
    Private ProfilePath As String

#End Region

    Private Const MY_CLASS_NAME As String = "clsCivil3D_Initialization"
    Dim MY_SUBNAME As String
    Dim strError As String

    ''' <summary>
    ''' AddVersion removes any existing entry before adding, so each year has one record in each
    ''' dictionary.
    ''' </summary>
    Private dictC3D As New Dictionary(Of Integer, Civil3DParameters)
    Private dictSSA As New Dictionary(Of Integer, SSAParameters)
    ''' <summary>
    ''' Years in the order they were last added; adding a year again moves it to the end.
    ''' </summary>
    Private listYears As New List(Of Integer)

    ''' <summary>
    ''' After the year is substituted, %APPDATA% is expanded in InitializeCivil3D. Only the
    ''' Imperial profile file is checked.
    ''' </summary>
    Private Const PROFILE_PATH As String = "%APPDATA%\Autodesk\C3D YYYY\enu\Support\Profiles\C3D_Imperial\Profile.aws"

#Region "Class Code"

    ''' <summary>
    ''' Begins with cleared scratch records; no year can be looked up until AddVersion has run.
    ''' </summary>
    Public Sub New()
        ClearVersions()
    End Sub

#Region "Common Code"

    'This routine initializes the structures
    Private Sub ClearVersions()
        ClearC3D()
        ClearSSA()
    End Sub

    ''' <summary>
    ''' Resets the scratch C3D record. VersionYear resets to 2024, not 0, and the Profile fields
    ''' keep their old values.
    ''' </summary>
    Private Sub ClearC3D()
        With myC3D
            .AppDataPath = ""
            .PatchNumber = 0
            .Path = ""
            .VersionYear = 2024
            .isInstalled = False
            .isIntialized = False
            .VersionID = ""
            .ProfileFolder = ""
        End With
    End Sub

    Private Sub ClearSSA()
        With mySSA
            .StormSanitaryDatabase = ""
            .StormSanitaryPath = ""
            .isInstalled = False
            .isIntialized = False
        End With
    End Sub

    'This function adds the version.
    Public Function AddVersion(VersionYear As Integer, iniFilename As String) As Boolean

        ' The loop exits right after Remove, so the list is never iterated after it changes; any
        ' error from the scan is swallowed.
        Try
            'Remove year if alrady there
            For Each iYear In Me.listYears
                If iYear = VersionYear Then
                    Me.listYears.Remove(iYear)
                    Exit For
                End If
            Next
        Catch
        End Try

        Me.listYears.Add(VersionYear)

        'Remove version if already in dictionary---------------------------

        myC3D = GetC3DVersion(VersionYear)
        ' These lookups also reset myC3D and mySSA. Remove on a missing year just returns False,
        ' and without it the Add calls below would throw on a duplicate key.
        If Not IsNothing(myC3D) Then dictC3D.Remove(VersionYear)

        mySSA = GetSSAVersion(VersionYear)
        If Not IsNothing(mySSA) Then dictSSA.Remove(VersionYear)

        ' Both scratch records are cleared before they are rebuilt for the new year.
        ClearVersions()

        'Set Variables-------------------------------------------------------

        Try

            With myC3D

                .VersionYear = VersionYear

                ' With no INI file, no registry lookup runs and Path falls back to C3D_PATH below.
                If File.Exists(iniFilename) Then

                    Using myIni As New clsIniFile

                        ' The key in both INI sections is the year as text, for example "2024".
                        .ProfileFolder = myIni.GetINIString(iniFilename, INI_SECTION_REGISTRY, VersionYear.ToString, "C:\ZENLABEX\StateKit\Downloads")
                        .VersionID = myIni.GetINIString(iniFilename, INI_SECTION_VERSION, VersionYear.ToString, "R24.1")

                    End Using

                    Using myReg As New clsRegistry

                        ' The registry result is treated as a folder, and acad.exe is appended to
                        ' it below unless it is empty.
                        .Path = myReg.GetAutodeskProductPath(.VersionID, .ProfileFolder)
                        .AppDataPath = myReg.GetAutodeskAppdataPath(.VersionID, .ProfileFolder)
                        .PatchNumber = myReg.GetAutodeskPatchVersion(.VersionID, .ProfileFolder, VersionYear)

                    End Using

                End If

                ' Example: with no INI file and year 2024, Path becomes C3D_PATH with YYYY
                ' replaced by 2024.
                If .Path.Length = 0 Then
                    .Path = Replace(C3D_PATH, "YYYY", VersionYear.ToString)
                Else
                    .Path = System.IO.Path.Combine(.Path, "acad.exe")
                End If

                ' Installed means the executable exists; initialized means both per-user C3D
                ' folders exist, as checked by IsCivil3DInitialized.
                .isInstalled = File.Exists(.Path)

                .isIntialized = IsCivil3DInitialized(VersionYear)

                ' All three argument strings are built here, so SetProfile and StartCivil3D do not
                ' need the year again.
                .ProfileImperial = Replace(C3D_IMPERIAL_PROFILE, "YYYY", VersionYear.ToString)
                .ProfileMetric = Replace(C3D_METRIC_PROFILE, "YYYY", VersionYear.ToString)
                .ProfileOther = Replace(C3D_OTHER_PROFILE, "YYYY", VersionYear.ToString)

            End With

            With mySSA

                ' SSA paths come only from the constants; neither the INI file nor the registry is
                ' read for them.
                .StormSanitaryPath = Replace(SSA_PATH, "YYYY", VersionYear.ToString)
                .StormSanitaryDatabase = Replace(SSA_DATABASE, "YYYY", VersionYear.ToString)

                .isInstalled = File.Exists(.StormSanitaryPath)

                .isIntialized = Directory.Exists(.StormSanitaryDatabase)

            End With

            ' The records are stored only after both are complete. An exception anywhere above
            ' returns False and leaves the year out of both dictionaries, though it stays in
            ' listYears.
            dictC3D.Add(VersionYear, myC3D)
            dictSSA.Add(VersionYear, mySSA)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A missing year makes Item throw; the Catch then returns a default structure with Nothing
    ''' paths and False flags, and mySSA stays cleared.
    ''' </summary>
    Public Function GetSSAVersion(VersionYear As Integer) As SSAParameters

        ClearSSA()

        Try
            mySSA = dictSSA.Item(VersionYear)
            Return mySSA
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same lookup for C3D; on a miss the caller gets a default structure with VersionYear 0, while
    ''' myC3D stays cleared with VersionYear 2024.
    ''' </summary>
    Public Function GetC3DVersion(VersionYear As Integer) As Civil3DParameters

        ClearC3D()

        Try
            myC3D = dictC3D.Item(VersionYear)
            Return myC3D
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Changes the year currently loaded in myC3D, so AddVersion or a Get call must come first; the
    ''' choice is kept only in ProfileDefault.
    ''' </summary>
    Public Sub SetProfile(C3DProfile As Civil3DProfile)

        Dim strProfileName As String = ""

        Select Case C3DProfile
            Case Civil3DProfile.Metric
                strProfileName = "Metric"
                myC3D.ProfileDefault = myC3D.ProfileMetric
            Case Civil3DProfile.Other
                strProfileName = Profile_Other
                myC3D.ProfileDefault = myC3D.ProfileOther
            Case Else
                strProfileName = "Imperial"
                myC3D.ProfileDefault = myC3D.ProfileImperial
        End Select

        myLog.WriteLine(vbTab & "-> Civil 3D Profile set to: " & strProfileName)

    End Sub

    Public Sub UpdateGroupPolicy()

        myLog.WriteLine("")
        myLog.WriteLine("-----------------------------------------------------")
        myLog.WriteLine("Updating Windows Group Policy")
        myLog.WriteLine("-----------------------------------------------------")
        myLog.WriteLine("")

        ' Starts gpupdate and returns without waiting for it to finish.
        Process.Start("gpupdate", "/force")

    End Sub

#End Region

#Region "Civil 3D Functions"

    ''' <summary>
    ''' Checks whichever year is currently loaded in myC3D.
    ''' </summary>
    Private Function IsCivil3DInstalled() As Boolean
        Return File.Exists(Me.myC3D.Path)
    End Function

    Public Function IsCivil3DInstalled(VersionYear As Integer) As Boolean

        Try
            ' Loads the year first; for an unknown year the default record's Nothing path makes
            ' File.Exists return False.
            myC3D = GetC3DVersion(VersionYear)
            Return File.Exists(Me.myC3D.Path)
        Catch
            Return False
        End Try

    End Function

    Public Function IsCivil3DRunning() As Boolean

        Dim ProcessList As Process()

        Try
            ' Matches every version, since all versions run under the same process name.
            ProcessList = Process.GetProcessesByName(C3D_EXE_NAME)

            If ProcessList.Length > 0 Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try

    End Function

    Public Function IsCivil3DRunning(VersionYear As Integer) As Boolean

        ' A year counts as running when its digits appear anywhere in a running executable's path,
        ' for example "2024" in the install folder name.
        Dim dirPaths As List(Of String) = GetActiveCivil3DPaths()

        For Each ePath In dirPaths
            If InStr(ePath, VersionYear.ToString) > 0 Then Return True
        Next

        Return False

    End Function

    Private Function GetActiveCivil3DPaths() As List(Of String)

        Dim dirPaths As New List(Of String)

        If Not IsCivil3DRunning() Then Return dirPaths

        Dim pList As Process() = Process.GetProcesses()

        For Each p In pList
            Dim name As String = p.ProcessName

            If name = C3D_EXE_NAME Then
                Try
                    ' Modules(0) is the main module, and its FileName is the full executable path.
                    ' Reading it can throw; the first failure ends the scan and returns the paths
                    ' gathered so far.
                    dirPaths.Add(p.Modules.Item(0).FileName)
                Catch ex As Exception
                    Return dirPaths
                End Try

            End If
        Next

        Return dirPaths

    End Function

    Public Function StartCivil3D(VersionYear As Integer, dwgFilename As String) As Boolean

        ' The requested year is loaded into myC3D before the install check reads it.
        myC3D = GetC3DVersion(VersionYear)

        If Not IsCivil3DInstalled() Then Return False

        Dim strCommand As String

        ' A drawing is passed only if the file exists, and it is quoted so spaces in the path
        ' survive.
        If File.Exists(dwgFilename) Then
            strCommand = myC3D.ProfileImperial & " """ & dwgFilename & """"
        Else
            strCommand = myC3D.ProfileImperial
        End If

        Try
            ' Process.Start does not wait, so True means the launch was requested, not that
            ' startup finished.
            Process.Start(myC3D.Path, strCommand) 'C:\Program Files\Autodesk\AutoCAD 2024\acad.exe
            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Without AllVersions, only processes whose path contains the year loaded in myC3D are killed.
    ''' The first Kill that throws returns False and skips the remaining processes; if nothing is
    ''' running, the result is True.
    ''' </summary>
    Public Function StopCivil3D(Optional AllVersions As Boolean = False) As Boolean

        Dim bCloseVersion As Boolean = False

        If Not IsCivil3DRunning() Then Return True

        Dim pList As Process() = Process.GetProcesses()

        For Each p In pList

            Dim name As String = p.ProcessName

            If name = C3D_EXE_NAME Then

                Dim strProgram As String

                ' A process whose modules cannot be read has no known path, so only AllVersions
                ' closes it.
                Try
                    strProgram = p.Modules.Item(0).FileName
                Catch ex As Exception
                    strProgram = ""
                End Try
                ' Reset for each process so that an earlier match does not carry over.
                bCloseVersion = False

                If AllVersions Then
                    bCloseVersion = True
                ElseIf InStr(strProgram, myC3D.VersionYear.ToString) > 0 Then
                    bCloseVersion = True
                End If

                If bCloseVersion Then

                    Try
                        p.Kill()
                    Catch ex As Exception
                        Return False
                    End Try

                End If

            End If

        Next

        Return True

    End Function

    Public Function DefaultProfileExists() As Boolean
        Return File.Exists(ProfilePath)
    End Function

    ''' <summary>
    ''' Starts the given year with no drawing so that it creates its Imperial Profile.aws, waits for
    ''' the file to appear, kills that year's processes, and logs whether the file now exists.
    ''' </summary>
    Public Sub InitializeCivil3D(VersionYear As Integer)

        myC3D = GetC3DVersion(VersionYear)

        ' DefaultProfileExists checks ProfilePath, so it is set to this year's profile here.
        ProfilePath = Replace(PROFILE_PATH, "YYYY", VersionYear.ToString)

        Using myWinShort As New clsWindowsShortcuts
            ProfilePath = myWinShort.ExpandEnvironmentVariable(ProfilePath)
        End Using

        myDialog.ProgressBarSetup(1, 3, 1)

        'Initialize Civil 3D
        myLog.WriteLine("")
        myLog.WriteLine("----------------------------------------------------")
        myLog.WriteLine("Initializing")
        myLog.WriteLine(vbTab & "-> Civil 3D")
        myLog.WriteLine(vbTab & "-> Profile:")
        myLog.WriteLine(vbTab & vbTab & "=> " & ProfilePath)

        myDialog.ProgressUpdate("Initializing Applications", "Civil 3D")

        ' The launch result is ignored; if the launch failed, the loop simply waits the full 60
        ' seconds.
        Call StartCivil3D(VersionYear, "")

        ' Example: if the profile appears 30 seconds after launch, the first check at 20 seconds
        ' misses it and the second at 40 seconds exits the loop.
        For i As Integer = 1 To 3
            'Wait up to 60 seconds for the profile (20 seconds * 3 x)-----------
            Threading.Thread.Sleep(SLEEP_VALUE)

            'Check that the default profile was created before continuing the program-------------------------
            If DefaultProfileExists() Then
                Exit For
            End If

        Next

        ' Called without AllVersions, so only processes of the year loaded above are closed.
        StopCivil3D()

        ' Checked again after closing, so the log reports whether the profile file exists, not
        ' whether the program started.
        If DefaultProfileExists() Then
            myLog.WriteLine(vbTab & vbTab & "=> Initialization successful")
        Else
            myLog.WriteLine(vbTab & vbTab & "=> Initialization failed")
        End If

        myLog.WriteLine("----------------------------------------------------")
        myLog.WriteLine("")

    End Sub

#End Region

#Region "Civil 3D Profile Functions"

    ''' <summary>
    ''' Example: ProfileName "C3D_Metric" with year 2024 checks APPDATA\Autodesk\C3D
    ''' 2024\enu\Support\Profiles\C3D_Metric\Profile.aws. An unknown year yields VersionYear 0 and
    ''' therefore a "C3D 0" folder.
    ''' </summary>
    Public Function IsProfileInstalled(ProfileName As String, VersionYear As Integer) As Boolean


        myC3D = GetC3DVersion(VersionYear)

        'Find the profile
        Dim strFolder As String = System.IO.Path.Combine(Environ("APPDATA"), "Autodesk\C3D " & myC3D.VersionYear.ToString & "\enu\Support\Profiles\" & ProfileName)
        Dim strProfile = System.IO.Path.Combine(strFolder, "Profile.aws")

        Return File.Exists(strProfile)

    End Function

    ''' <summary>
    ''' A missing folder counts as success; only an exception raised during the delete returns
    ''' False.
    ''' </summary>
    Public Function RemoveProfile(ProfileName As String, VersionYear As Integer) As Boolean
        myC3D = GetC3DVersion(VersionYear)

        'Find the profile
        Dim strFolder As String = System.IO.Path.Combine(Environ("APPDATA"), "Autodesk\C3D " & myC3D.VersionYear.ToString & "\enu\Support\Profiles\" & ProfileName)
        Dim blnResult As Boolean = True

        Try
            If Directory.Exists(strFolder) Then
                Using FileCleanup As New clsFilesAndFolders
                    FileCleanup.DeleteFolder(strFolder)
                End Using
            End If
        Catch
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Uses the year currently loaded in myC3D. And, unlike AndAlso, evaluates both checks, and
    ''' both folders must exist.
    ''' </summary>
    Public Function IsCivil3DInitialized() As Boolean

        Dim strLocalFolder As String = System.IO.Path.Combine(Environ("LOCALAPPDATA"), "Autodesk\C3D " & myC3D.VersionYear.ToString)
        Dim strRoamingFolder As String = System.IO.Path.Combine(Environ("APPDATA"), "Autodesk\C3D " & myC3D.VersionYear.ToString)

        Return Directory.Exists(strLocalFolder) And Directory.Exists(strRoamingFolder)

    End Function

    ''' <summary>
    ''' Same check for an explicit year, without touching myC3D; AddVersion uses this overload to
    ''' set isIntialized.
    ''' </summary>
    Public Function IsCivil3DInitialized(VersionYear As Integer) As Boolean

        Dim strLocalFolder As String = System.IO.Path.Combine(Environ("LOCALAPPDATA"), "Autodesk\C3D " & VersionYear.ToString)
        Dim strRoamingFolder As String = System.IO.Path.Combine(Environ("APPDATA"), "Autodesk\C3D " & VersionYear.ToString)

        Return Directory.Exists(strLocalFolder) And Directory.Exists(strRoamingFolder)

    End Function

    ''' <summary>
    ''' Deletes both per-user folders with everything in them, after which IsCivil3DInitialized
    ''' returns False for that year.
    ''' </summary>
    Public Function RemoveCivil3DUserAppDataFolders(VersionYear As Integer) As Boolean

        Dim strLocalFolder As String = System.IO.Path.Combine(Environ("LOCALAPPDATA"), "Autodesk\C3D " & VersionYear.ToString)
        Dim strRoamingFolder As String = System.IO.Path.Combine(Environ("APPDATA"), "Autodesk\C3D " & VersionYear.ToString)

        Try
            ' A missing folder is skipped, so Roaming is removed even when Local is absent. If
            ' Roaming fails, Local is already gone.
            If Directory.Exists(strLocalFolder) Then Directory.Delete(strLocalFolder, True)
            If Directory.Exists(strRoamingFolder) Then Directory.Delete(strRoamingFolder, True)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

#Region "Storm and Sanitary Functions"

    ''' <summary>
    ''' Unlike InitializeCivil3D, this waits one fixed 20-second period and checks nothing before
    ''' closing the program.
    ''' </summary>
    Public Sub InitializeSSA(VersionYear As Integer)

        ' StopSSA closes the program of the year loaded in myC3D, so this year is loaded first.
        myC3D = GetC3DVersion(VersionYear)

        myDialog.ProgressBarSetup(1, 3, 1)
        myDialog.ProgressUpdate("Initializing Applications", "Storm and Sanitary")

        'Initialize Storm And Sanitary
        myLog.WriteLine("")
        myLog.WriteLine("----------------------------------------------------")
        myLog.WriteLine("Initializing")
        myLog.WriteLine(vbTab & "-> Storm and Sanitary")

        Call StartSSA(VersionYear)

        Threading.Thread.Sleep(SLEEP_VALUE)

        'Close Storm and Sanitary before continuing the program-------------------------
        Call StopSSA()

        myLog.WriteLine("----------------------------------------------------")
        myLog.WriteLine("")

    End Sub

    ''' <summary>
    ''' Stricter than AddVersion's flag: the folder must exist and hold at least one file directly
    ''' inside it, because subfolders alone do not count.
    ''' </summary>
    Public Function IsStormAndSanitaryInitialized(versionYear As Integer) As Boolean

        mySSA = GetSSAVersion(versionYear)

        If Not Directory.Exists(mySSA.StormSanitaryDatabase) Then Return False

        Return (Directory.GetFiles(mySSA.StormSanitaryDatabase).Length > 0)

    End Function

    Public Function IsStormAndSanitaryInstalled(VersionYear As Integer) As Boolean
        mySSA = GetSSAVersion(VersionYear)
        Return File.Exists(mySSA.StormSanitaryPath)
    End Function

    Public Function IsSSARunning() As Boolean

        Dim ProcessList As Process()

        Try
            ProcessList = Process.GetProcessesByName(SSA_EXE_NAME)

            If ProcessList.Length > 0 Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Launches minimized with no arguments; it returns False at once if the executable is missing.
    ''' </summary>
    Public Function StartSSA(VersionYear As Integer) As Boolean

        mySSA = GetSSAVersion(VersionYear)

        Dim strPath As String = mySSA.StormSanitaryPath

        If Not File.Exists(strPath) Then Return False

        Try
            Dim startInfo As New ProcessStartInfo
            startInfo.FileName = strPath
            startInfo.WindowStyle = ProcessWindowStyle.Minimized

            Process.Start(startInfo)

            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same matching as StopCivil3D, including the year taken from myC3D.
    ''' </summary>
    Public Function StopSSA(Optional AllVersions As Boolean = False) As Boolean

        Dim bCloseVersion As Boolean = False

        If Not IsSSARunning() Then Return True

        Dim pList As Process() = Process.GetProcesses()

        For Each p In pList

            Dim name As String = p.ProcessName

            If name = SSA_EXE_NAME Then

                Dim strProgram As String

                ' A process whose modules cannot be read has no known path, so only AllVersions
                ' closes it.
                Try
                    strProgram = p.Modules.Item(0).FileName
                Catch ex As Exception
                    strProgram = ""
                End Try
                bCloseVersion = False

                If AllVersions Then
                    bCloseVersion = True
                ElseIf InStr(strProgram, myC3D.VersionYear.ToString) > 0 Then
                    bCloseVersion = True
                End If

                If bCloseVersion Then

                    Try
                        p.Kill()
                    Catch ex As Exception
                        Return False
                    End Try

                End If

            End If

        Next

        Return True

    End Function

#End Region

#End Region


#Region "Dispose Client Code"

    ' IDisposable
    Private disposedValue As Boolean

    ''' <summary>
    ''' There is nothing to release; the flag only records that Dispose has run.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region


End Class
