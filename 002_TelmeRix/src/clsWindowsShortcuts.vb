''' <summary>
''' Wraps Windows shortcut handling. It holds no unmanaged resources; Dispose only sets a flag.
''' </summary>
Public Class clsWindowsShortcuts
    Implements IDisposable

    ' ===============================================================================
    ' Class clsWindowsShortcuts
    '
    ' Handle shortcut files in Windows environment
    '
    ' ===============================================================================
    Private disposedValue As Boolean ' To detect redundant calls

    'Start Function Block -----------------------------------------------------------
    ' Name: ExpandEnvironmentVariable
    '
    ' Purpose: Given a windows environment variable, convert it to full text
    '
    ' Passed: strvalue  This string may contain a Windows environment variable
    '
    ' Returns: New String, with windows variable expanded.
    '
    ' Environment variable passed must be surrounded by % symbols.  For example, the test 
    ' string "%TEMP%\MyFile.txt" is legal and will translate the value for the TEMP 
    ' environment variable.
    '
    ' If the environment variable can not be expanded, the original value is returned
    ' End Block ----------------------------------------------------------------------
    Public Function ExpandEnvironmentVariable(strValue As String) As String
        ' The input is the default result, so any failure below returns the string unchanged.
        ExpandEnvironmentVariable = strValue

        ' Only process windows variables if % symbol is present
        ' --------------------------------------------------------
        If InStr(strValue, "%") > 0 Then
            Try

                ' Yes, reconstruct the string with the windows variable
                ' ------------------------------------------------------------------
                Dim str As String() = Split(strValue, "%")
                ' Only the first %NAME% pair is expanded. "%TEMP%\MyFile.txt" splits into "",
                ' "TEMP" and "\MyFile.txt". A single % leaves no third part, so the exception is
                ' caught and the input is returned.
                ExpandEnvironmentVariable = str(0) & Environ(str(1)) & str(2)

                If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "Replaced Windows variable %" & str(1) & "% with " & Environ(str(1)))

            Catch ex As Exception
                myLog.WriteError(ex.Message, "clsWindowsShortcuts", "ExpandEnvironmentVariable")
            End Try
        End If
    End Function


    ''' <summary>
    ''' Returns the OneDrive Desktop subfolder if it exists, otherwise the OneDrive root. Returns an
    ''' empty string when no OneDrive variable is set.
    ''' </summary>
    Public Function OneDriveDesktop() As String
        Dim ReturnValue As String = OneDrivePath()
        ' OneDrivePath gives an empty string for an undefined variable, so Length is safe here.
        If ReturnValue.Length > 0 Then
            Dim PathOnly As String = System.IO.Path.Combine(ReturnValue, "Desktop")
            If IO.Directory.Exists(PathOnly) Then
                ReturnValue = PathOnly
            End If
        End If
        Return ReturnValue
    End Function

    Public Function OneDrivePath() As String
        ' This is the environment Variables
        Dim sReturn As String = ""

        Try
            ' Environ gives Nothing for an undefined variable.
            sReturn = If(Environ("OneDrive"), "")
        Catch ex As Exception
            sReturn = ""
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Returns an empty string on success and the exception message on failure. ".lnk" is appended
    ''' to ShortCutName, and ShortCutPath should have no trailing backslash. Args must not be
    ''' Nothing.
    ''' </summary>
    Public Function CreateShortCut(TargetName As String, ShortCutPath As String, ShortCutName As String, Args As String) As String
        Try
            Dim oShell = CreateObject("WScript.Shell")
            Dim oLink = oShell.CreateShortcut(ShortCutPath & "\" & ShortCutName & ".lnk")

            ' Target
            '----------------------------------------
            oLink.TargetPath = TargetName

            ' A window style of 1 opens the target in a normal window.
            oLink.WindowStyle = 1

            '  If any arguments needed
            '----------------------------------------
            If Args.Length > 0 Then
                oLink.Arguments = Args
            End If

            ' Save the Link
            oLink.Save()

            ' Successful creation
            '----------------------------------------
            Return ""

        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsWindowsShortcuts", "CreateShortCut")
            Return ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Returns an empty string on success or when the source does not exist; nothing is copied in
    ''' that case. Otherwise it returns the last copy error.
    ''' </summary>
    Public Function CopyShortcutToDesktop(SourceShortCutPath As String, Optional ToPersonalDesktop As Boolean = True, Optional DeleteExistingIcons As Boolean = True) As String

        Dim sShortCutName As String = System.IO.Path.GetFileName(SourceShortCutPath)

        Dim sDestinationPath As String

        ' Start with no error message
        '---------------------------------------------------------------------
        Dim sReturn As String = ""


        ' Remove existing shortcuts if requested (default)
        '---------------------------------------------------------------------
        If DeleteExistingIcons Then
            ' The remover adds ".lnk" itself, so it gets the name without it.
            Me.DesktopShortcutRemove(IO.Path.GetFileNameWithoutExtension(SourceShortCutPath))
        End If

        '
        ' Attempt to copy to personal folder first.
        ' ------------------------------------------
        If ToPersonalDesktop Then
            ' An existing shortcut at the destination is overwritten.
            sDestinationPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), sShortCutName)
        Else
            sDestinationPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), sShortCutName)
        End If

        ' Only copy when the source shortcut exists
        ' ----------------------------------------------------------
        If IO.File.Exists(SourceShortCutPath) Then

            ' Copy, overwriting as necessary
            ' ----------------------------------------------------------
            Try
                IO.File.Copy(SourceShortCutPath, sDestinationPath, True)

            Catch ex As Exception
                sReturn = ex.Message

                '
                ' try once more, copying to personal folder, may be Windows denied access
                ' ------------------------------------------
                If Not ToPersonalDesktop Then
                    ' The retry to the personal desktop is only made when the common desktop was
                    ' the target.
                    sDestinationPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), sShortCutName)

                    ' Copy, overwriting as necessary
                    ' ----------------------------------------------------------
                    ' NOTE: Oddly, when access is denied, it actually is done.  So this catch all
                    ' is not needed but for some reason sReturn still has an error message.
                    ' We will verify file exists after copy.  But first, overwrite the sReturn variable.
                    Try
                        IO.File.Copy(SourceShortCutPath, sDestinationPath, True)
                    Catch exRetry As Exception
                        sReturn = exRetry.Message
                    End Try
                End If

                ' The file existing after the attempt counts as success and clears the error.
                If IO.File.Exists(sDestinationPath) Then
                    sReturn = ""
                End If

            End Try
        End If


        ' Done
        ' ------------------------------------
        Return sReturn

    End Function


    Public Enum DesktopShortcutType
        dstNone
        dstPersonal
        dstCommon
        dstBoth
    End Enum

    ''' <summary>
    ''' Expects the name without ".lnk". Returns False only when a delete throws. dstNone deletes
    ''' nothing and returns True.
    ''' </summary>
    Public Function DesktopShortcutRemove(ShortCutName As String, Optional ShortcutType As DesktopShortcutType = DesktopShortcutType.dstBoth) As Boolean
        ' -----------------------------------------------------------------
        ' Expects only the Shortcut NAME, NOT full path
        ' Windows suffix is automatically appended
        ' -----------------------------------------------------------------

        ' Form the fullpath
        ' -------------------------------------
        Dim PersonalFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        Dim PersonalDesktop As String = IO.Path.Combine(PersonalFolder, ShortCutName & ".lnk")
        Dim CommonFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
        Dim CommonDesktop As String = IO.Path.Combine(CommonFolder, ShortCutName & ".lnk")

        ' Delete
        ' -------------------------------------
        Try
            Select Case ShortcutType
                Case DesktopShortcutType.dstBoth
                    ' dstBoth deletes the shortcut from each desktop that has it.
                    If IO.File.Exists(PersonalDesktop) Then IO.File.Delete(PersonalDesktop)
                    If IO.File.Exists(CommonDesktop) Then IO.File.Delete(CommonDesktop)

                Case DesktopShortcutType.dstCommon
                    If IO.File.Exists(CommonDesktop) Then IO.File.Delete(CommonDesktop)

                Case DesktopShortcutType.dstPersonal
                    If IO.File.Exists(PersonalDesktop) Then IO.File.Delete(PersonalDesktop)
            End Select

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True if the shortcut is on either the personal or the common desktop.
    ''' </summary>
    Public Function DesktopShortcutExists(ShortCutName As String) As Boolean
        ' -----------------------------------------------------------------
        ' Expects only the Shortcut NAME, NOT full path
        ' Windows suffix is automatically appended
        ' -----------------------------------------------------------------

        ' Form the fullpath
        ' -------------------------------------
        Dim PersonalFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        Dim PersonalDesktop As String = IO.Path.Combine(PersonalFolder, ShortCutName & ".lnk")
        Dim CommonFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
        Dim CommonDesktop As String = IO.Path.Combine(CommonFolder, ShortCutName & ".lnk")

        If IO.File.Exists(PersonalDesktop) Then
            Return True
        ElseIf IO.File.Exists(CommonDesktop) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Only the disposed flag is kept. There is nothing to release when disposing.
    ''' </summary>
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

End Class
