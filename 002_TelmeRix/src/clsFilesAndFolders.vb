' Gives a Windows Forms program helpers for paths, folder trees and file attributes. It classifies
' a path, copies a tree from a template and renames entries as it goes, and removes files or empty
' folders by location, name, type or a list file. Both CopyFolder overloads recurse into
' subfolders and return a signed count, where a negative value means some part failed. The delete
' routines clear read-only flags first. Messages go to myLog and myDialog, and the VerboseLogFile
' flag controls detail. The only instance state is the dispose flag, so calls need no set order.
Imports System.Windows.Forms
Imports System.IO

Public Class clsFilesAndFolders
    Implements IDisposable
    ''' <summary>
    ''' Result of IsFileOrFolder. IsUnknown covers both a path that does not exist and one that
    ''' cannot be checked.
    ''' </summary>
    Public Enum FileFolderType
        IsUnknown
        IsFile
        IsFolder
    End Enum
    ''' <summary>
    ''' Result of GetPathType, decided from the path's leading characters only and never from
    ''' whether the target exists.
    ''' </summary>
    Public Enum PathType
        Unknown
        HTTP
        FTP
        LAN_DRIVE
        LAN_UNC
        LOCAL_DRIVE
    End Enum
    Public Sub New()
    End Sub
    Public Function GetPathType(ByVal pathName As String) As PathType
        Try
            Select Case True
                ' Characters 2 and 3 must be ":\", so any drive letter qualifies here. Only "c" or
                ' "C" counts as local, and every other letter is treated as a mapped network
                ' drive.
                Case Mid(pathName, 2, 2) = ":\"
                    If LCase(Left(pathName, 1)) = "c" Then
                        Return PathType.LOCAL_DRIVE
                    Else
                        Return PathType.LAN_DRIVE
                    End If
                Case Left(pathName, 2) = "\\"
                    Return PathType.LAN_UNC
                ' Or evaluates both sides, which does no harm here because Left accepts lengths
                ' longer than the string.
                Case LCase(Left(pathName, 5)) = "http:" Or LCase(Left(pathName, 6)) = "https:"
                    Return PathType.HTTP
                Case LCase(Left(pathName, 4)) = "ftp:"
                    Return PathType.FTP
                Case Else
                    Return PathType.Unknown
            End Select
        Catch ex As Exception
            Return PathType.Unknown
        End Try
    End Function
    ''' <summary>
    ''' The file test runs first, so a path that names a file never reaches the directory test.
    ''' </summary>
    Public Function IsFileOrFolder(ByVal pathName As String) As FileFolderType
        Select Case True
            Case File.Exists(pathName)
                Return FileFolderType.IsFile
            Case Directory.Exists(pathName)
                Return FileFolderType.IsFolder
            Case Else
                Return FileFolderType.IsUnknown
        End Select
    End Function
    ''' <summary>
    ''' Trims the path, turns forward slashes into backslashes, and replaces *, &gt;, &lt; and ?
    ''' with "-", so " a/b?c " becomes "a\b-c". Colons, pipes and quotes are left as they are.
    ''' </summary>
    Public Function FormatPath(ByVal inPath As String) As String
        Return inPath.Trim().Replace("/", "\").Replace("*", "-").Replace(">", "-").Replace("<", "-").Replace("?", "-")
    End Function
    ''' <summary>
    ''' Refuses a target folder that already exists, creates it, then calls the renaming CopyFolder
    ''' overload. Passing templateFolderName as the old name and newFolderName as the new one means
    ''' copied entries named after the template take the new name. Failures are shown in a message
    ''' box rather than thrown.
    ''' </summary>
    Public Function CreateFolderFromTemplate(templatePath As String, ByVal outputPath As String, ByVal templateFolderName As String, ByVal newFolderName As String) As Boolean
        Dim blnStatus As Boolean = False
        Try
            Dim inPath As String = Path.Combine(templatePath, templateFolderName)
            Dim outPath As String = Path.Combine(outputPath, newFolderName)
            ' Stops before copying, so an existing folder with the new name is never merged into
            ' or overwritten.
            If Directory.Exists(outPath) Then
                MsgBox("Output folder already exists: " & outPath, vbExclamation, Application.ProductName)
                Return False
            End If
            Directory.CreateDirectory(outPath)
            If Not Directory.Exists(outPath) Then
                MsgBox("Output folder was not created: " & outPath, vbExclamation, Application.ProductName)
                Return False
            End If
            ' True when CopyFolder reports a positive count; a template holding no files or a
            ' failed copy (a negative count) yields False.
            blnStatus = (CopyFolder(inPath, outPath, templateFolderName, newFolderName) > 0)
        Catch ex As Exception
            MsgBox("CopyFolderFromTemplate Execption: " & ex.Message)
        End Try
        Return blnStatus
    End Function
    ''' <summary>
    ''' Copies one folder level with overwrite and clears read-only on each copy. When oldName and
    ''' newName differ, it renames files and folders whose names contain oldName. Deeper levels go
    ''' through the two-argument call, which resolves to the other overload because oldName and
    ''' newName are required here. Those levels are therefore copied without renaming or read-only
    ''' clearing. Returns the number of files copied, or a negative value when anything failed.
    ''' </summary>
    Public Function CopyFolder(inPath As String, ByVal outPath As String, ByVal oldName As String, ByVal newName As String, Optional ByVal MakeWritable As Boolean = True) As Integer
        Dim errMsg As String = ""
        Dim inFile As Integer
        Dim inFolder As Integer
        Dim m As Integer
        Dim n As Integer
        Dim subFiles() As String
        Dim subFolders() As String
        Dim iCopy As Integer = 0
        Dim iSub As Integer = 0
        Dim fullName As String
        Dim baseName As String
        Dim newFile As String
        Dim newFolder As String
        Dim doRename As Boolean

        Try
            ' A missing source only records the message here. The output folder below is still
            ' created before the -1 return.
            If Not Directory.Exists(inPath) Then
                errMsg = "CopyFolder: Input folder does not exist - " & inPath
                myLog.WriteError(errMsg, "", "")
            End If

            'Create output folder if necessary
            If Not Directory.Exists(outPath) Then
                Directory.CreateDirectory(outPath)
                If Not Directory.Exists(outPath) Then
                    errMsg = "CopyFolder: Cannot create output folder - " & outPath
                    myLog.WriteError(errMsg, "", "")
                End If
            End If
            ' Either path error ends the call with -1 before any file is touched.
            If errMsg.Length > 0 Then
                myDialog.ProgressUpdate("Path Error => ", errMsg)
                Return -1
            End If

            ' String.Equals compares case-sensitively, so "Tmpl" and "tmpl" count as different
            ' names and renaming takes place.
            doRename = Not (oldName.Equals(newName))
            subFiles = Directory.GetFiles(inPath)
            subFolders = Directory.GetDirectories(inPath)

            ' Copy all of the files
            m = LBound(subFiles)
            n = UBound(subFiles)
            For inFile = m To n
                fullName = GetFolderFromPath(subFiles(inFile)) 'calling GetBaseName() causes this to not copy the correct .vbs file
                File.Copy(subFiles(inFile), Path.Combine(outPath, fullName), True)
                iCopy += 1
                If MakeWritable Then Call SetFileReadOnly(Path.Combine(outPath, fullName), False) 'make the copy writeable

                ' Renames after copying. The match is tested on the base name, but Replace acts on
                ' the whole file name. With oldName "Tmpl" and newName "Job", "Tmpl_run.vbs"
                ' becomes "Job_run.vbs". If the new name already exists, File.Move throws and the
                ' Catch turns the count negative.
                If doRename Then
                    baseName = GetBaseName(subFiles(inFile))
                    If baseName.Contains(oldName) Then
                        fullName = Path.Combine(outPath, GetFolderFromPath(subFiles(inFile)))
                        newFile = Path.Combine(outPath, GetFolderFromPath(subFiles(inFile)).Replace(oldName, newName))
                        File.Move(fullName, newFile)
                    End If
                End If
            Next

            'Copy sub-folders recursively
            m = LBound(subFolders)
            n = UBound(subFolders)
            For inFolder = m To n
                ' Creates the subfolder under its source name, then moves it to the renamed path.
                ' The recursive copy goes into whichever name remains.
                fullName = GetFolderFromPath(subFolders(inFolder))
                newFile = Path.Combine(outPath, fullName)
                Directory.CreateDirectory(newFile)
                If doRename Then
                    If fullName.Contains(oldName) Then
                        fullName = fullName.Replace(oldName, newName)
                        newFolder = Path.Combine(outPath, fullName)
                        Directory.Move(newFile, newFolder) 'folder ren
                    End If
                End If
                iSub = CopyFolder(subFolders(inFolder), Path.Combine(outPath, fullName)) 'call this function recursively
                ' The size counts every copy, and a failed subtree makes the total negative, so 2
                ' copies here and a subfolder returning -3 give -5.
                iCopy = If(iSub < 0 Or iCopy < 0, -(Math.Abs(iCopy) + Math.Abs(iSub)), iCopy + iSub) 'pass back a positive value to find successes; accumlate negative values to find failures
            Next
        Catch ex As Exception
            errMsg = "CopyFolder Exception: " & ex.Message
            myLog.WriteError(errMsg, "", "")
            'Return negative value to find failures
            iCopy = -Math.Abs(iCopy)
        End Try

        Return iCopy
    End Function
    ''' <summary>
    ''' Copies a tree without renaming. Files already at the target are overwritten only when
    ''' OverwriteFiles is True, and skipped files are not counted. The method has three separate Try
    ''' blocks, so a failure in one phase does not stop the next. The result is the total of files
    ''' copied, or its negative when any phase or subtree failed.
    ''' </summary>
    Public Function CopyFolder(inPath As String, ByVal outPath As String, Optional ByVal CreateFolder As Boolean = True, Optional ByVal OverwriteFiles As Boolean = True) As Integer
        Dim errMsg As String = ""
        Dim inFolder As Integer 'file and folder index
        Dim m As Integer
        Dim n As Integer
        Dim subFiles() As String
        Dim subFolders() As String
        Dim iCopy As Integer = 0
        Dim iSub As Integer = 0
        Dim fullFileName As String
        Dim targetFile As String
        Dim targetFolderName As String
        Dim bDoIt As Boolean = False

        Try

            If Not Directory.Exists(inPath) Then
                errMsg = "CopyFolder: Input folder does not exist - " & inPath
                myLog.WriteError(errMsg, "", "")
            End If
            ' With CreateFolder False, nothing is created here. The first file copied below still
            ' creates the target folder, so CreateFolder only matters for a source with no files.
            If Not Directory.Exists(outPath) And CreateFolder Then
                Directory.CreateDirectory(outPath)
                myLog.WriteLine("Creating folder " & outPath)
            End If
            If errMsg.Length > 0 Then
                myDialog.ProgressUpdate("Path Error => ", errMsg)
                Return -1
            End If
        Catch ex As Exception
            errMsg = "CopyFolder Exception (Create Folder): " & ex.Message
            myLog.WriteError(errMsg, "", "")
            'Return negative value to find failures
            iCopy = iCopy * -1
        End Try

        ' These calls sit outside every Try, so an unreadable source throws to the caller.
        subFiles = Directory.GetFiles(inPath)
        subFolders = Directory.GetDirectories(inPath)

        Try
            ' Copy all of the files
            If VerboseLogFile Then
                myLog.WriteLine("")
                myLog.WriteLine(vbTab & "Source: " & inPath)
                myLog.WriteLine(vbTab & vbTab & "File count: " & Directory.GetFiles(inPath).Count.ToString)
            End If
            If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "Copying Files")
            m = LBound(subFiles)
            n = UBound(subFiles)
            For inFolder = m To n
                fullFileName = GetFolderFromPath(subFiles(inFolder)) 'calling GetBaseName() causes this to not copy the correct .vbs file
                targetFile = Path.Combine(outPath, fullFileName)
                ' This is always outPath itself, because targetFile is outPath combined with a
                ' bare file name.
                targetFolderName = Path.GetDirectoryName(targetFile)
                If inFolder = m Then
                    If VerboseLogFile Then
                        If Directory.Exists(targetFolderName) Then
                            myLog.WriteLine(vbTab & vbTab & "==> Target folder exists")
                        Else
                            myLog.WriteLine(vbTab & vbTab & "==> Creating target folder")
                            Directory.CreateDirectory(targetFolderName)
                        End If
                    Else
                        If Not Directory.Exists(targetFolderName) Then Directory.CreateDirectory(targetFolderName)
                    End If
                End If
                If VerboseLogFile Then
                    myLog.WriteLine(vbTab & vbTab & "-> From: " & subFiles(inFolder))
                    myLog.WriteLine(vbTab & vbTab & "-> To: " & targetFile)
                End If
                ' The first two cases cover every outcome, so a file is copied when the target is
                ' absent or when OverwriteFiles is True.
                Select Case True
                    Case Not File.Exists(targetFile) : bDoIt = True 'OK to copy not existing file
                    Case File.Exists(targetFile) And OverwriteFiles : bDoIt = True 'OK to overwrite existing file
                    Case File.Exists(targetFile) And Not OverwriteFiles : bDoIt = False 'do not overwrite existing file
                    Case Else : bDoIt = OverwriteFiles 'not found condition
                End Select
                If bDoIt Then
                    File.Copy(subFiles(inFolder), targetFile, OverwriteFiles)
                    iCopy += 1 'count the number of copied files
                End If
            Next
            If VerboseLogFile Then
                myLog.WriteLine(vbTab & "Target: " & outPath)
                myLog.WriteLine(vbTab & vbTab & "File count: " & Directory.GetFiles(outPath).Count.ToString)
                myLog.WriteLine("")
            End If
        Catch ex As Exception
            ' The count is negated, for example 4 copies become -4. The error is only logged when
            ' VerboseLogFile is set.
            errMsg = "CopyFolder Exception (copy files): " & ex.Message
            If VerboseLogFile Then myLog.WriteError(errMsg, "", "")
            'Return negative value to find failures
            iCopy = iCopy * -1
        End Try

        Try
            'Copy sub-folders recursively
            m = LBound(subFolders)
            n = UBound(subFolders)
            For inFolder = m To n
                fullFileName = GetFolderFromPath(subFolders(inFolder))
                ' Each subfolder is created before the recursive call, and both flags are passed
                ' down so the whole tree follows the same rules.
                Directory.CreateDirectory(Path.Combine(outPath, fullFileName))
                iSub = CopyFolder(subFolders(inFolder), Path.Combine(outPath, fullFileName), CreateFolder, OverwriteFiles) 'call this function recursively
                iCopy = If(iSub < 0 Or iCopy < 0, -(Math.Abs(iCopy) + Math.Abs(iSub)), iCopy + iSub) 'pass back a positive value to find successes; accumlate negative values to find failures
            Next
        Catch ex As Exception
            errMsg = "CopyFolder Exception (create sub folders): " & ex.Message
            myLog.WriteError(errMsg, "", "")
            'Return negative value to find failures
            iCopy = -Math.Abs(iCopy)
        End Try

        Return iCopy
    End Function
    ''' <summary>
    ''' Removes every file in the tree, depth first, clearing each read-only flag first. No
    ''' directory is deleted, so inPath and its subfolders remain, emptied. Returns False when
    ''' inPath is missing or on the first exception. Failures reported by the recursive calls do not
    ''' change the True result.
    ''' </summary>
    Public Function DeleteFolder(ByVal inPath As String) As Boolean
        Dim subFile As Integer
        Dim subFolder As Integer
        Dim status As Boolean
        Dim m As Integer
        Dim n As Integer
        Dim subFiles() As String
        Dim subFolders() As String
        Dim fullName As String

        Try
            ' Delete all files
            If Not Directory.Exists(inPath) Then Return False
            subFiles = Directory.GetFiles(inPath)
            subFolders = Directory.GetDirectories(inPath)


            m = LBound(subFiles)
            n = UBound(subFiles)
            For subFile = m To n
                fullName = GetFolderFromPath(subFiles(subFile)) 'calling GetBaseName() causes this to not copy
                ' This setter throws for a file it cannot reach, and the Catch below then ends the
                ' whole walk with False.
                Call SetFileReadAccess(subFiles(subFile), False)
                File.Delete(subFiles(subFile))
            Next

            'Delete sub-folders recursively
            m = LBound(subFolders)
            n = UBound(subFolders)
            For subFolder = m To n
                fullName = GetFolderFromPath(subFolders(subFolder)) 'calling GetBaseName() causes this to not copy
                Call SetFolderReadAccess(subFolders(subFolder), False)
                status = DeleteFolder(subFolders(subFolder)) 'call this function recursively
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Collects every directory below inPath and deletes them from last to first. A directory is
    ''' listed before its own subdirectories, so children are reached before their parents.
    ''' Directory.Delete without recursion fails on a folder that still holds files, and that error
    ''' is swallowed, so only empty branches go. inPath itself is kept, and the result is True
    ''' whenever inPath exists.
    ''' </summary>
    Public Function DeleteFolders(ByVal inPath As String) As Boolean
        Dim iStatus As Boolean = False
        If Not Directory.Exists(inPath) Then Return iStatus
        Dim folders As New List(Of String)(Directory.EnumerateDirectories(inPath, "*", SearchOption.AllDirectories))
        Dim allFolders() As String = folders.ToArray
        Dim m As Integer = LBound(allFolders)
        Dim n As Integer = UBound(allFolders)
        Dim i As Integer
        For i = n To m Step -1
            If Directory.Exists(allFolders(i)) Then
                Try
                    Directory.Delete(allFolders(i))
                Catch
                End Try
            End If
        Next
        iStatus = True
        Return iStatus
    End Function
    ''' <summary>
    ''' Deletes empty directories below inPath whose path contains SearchString, ignoring case. An
    ''' empty SearchString deletes every empty directory below inPath. StartParentPath, when given,
    ''' takes no part in the match for paths that begin with it. The whole path is searched, so the
    ''' descendants of a matching folder match too. The reverse order removes them first, which lets
    ''' the matching folder empty out and be removed.
    ''' </summary>
    Public Function DeleteFoldersContainingString(ByVal inPath As String, SearchString As String, Optional StartParentPath As String = "") As Boolean
        If Not Directory.Exists(inPath) Then Return False
        If SearchString.Length = 0 Then Return DeleteFolders(inPath)
        Dim folders As New List(Of String)(Directory.EnumerateDirectories(inPath, "*", SearchOption.AllDirectories))
        Dim inFolder As Integer
        Dim iStartParent As Integer = StartParentPath.Length
        Dim okDelete As Boolean = False

        Dim allFolders() As String = folders.ToArray
        Dim m As Integer = LBound(allFolders)
        Dim n As Integer = UBound(allFolders)
        For inFolder = n To m Step -1
            If Directory.Exists(allFolders(inFolder)) Then
                If iStartParent = 0 Then
                    If InStr(allFolders(inFolder), SearchString, CompareMethod.Text) > 0 Then
                        okDelete = True
                    Else
                        okDelete = False
                    End If
                Else
                    ' With StartParentPath "C:\Kits\old" (11 characters) and SearchString "old",
                    ' the search starts at character 12. "C:\Kits\old\new" then does not match,
                    ' but "C:\Kits\old\old2" does.
                    If StrComp(Left(allFolders(inFolder), iStartParent), StartParentPath, CompareMethod.Text) = 0 Then
                        If InStr(iStartParent + 1, allFolders(inFolder), SearchString, CompareMethod.Text) > 0 Then
                            okDelete = True
                        Else
                            okDelete = False
                        End If
                    ElseIf InStr(allFolders(inFolder), SearchString, CompareMethod.Text) > 0 Then
                        okDelete = True
                    Else
                        okDelete = False
                    End If
                End If
                If okDelete Then
                    Try
                        ' Without recursion this throws for a directory that still holds files,
                        ' and the error is ignored.
                        Directory.Delete(allFolders(inFolder))
                    Catch
                    End Try
                End If
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Deletes every file in the tree, clearing read-only on each one first and ignoring files that
    ''' fail. Directories are left in place. Clearing read-only on the top folder happens outside
    ''' any Try, so it can throw.
    ''' </summary>
    Public Function DeleteFilesFromFolder(ByVal inPath As String) As Boolean
        Dim iStatus As Boolean = False
        If Not Directory.Exists(inPath) Then Return iStatus
        Dim files As List(Of String)
        Dim inFile As String

        Call SetFolderReadOnly(inPath, False)
        files = New List(Of String)(Directory.EnumerateFiles(inPath, "*.*", SearchOption.AllDirectories))
        For Each inFile In files
            If File.Exists(inFile) Then
                Try
                    Call SetFileReadOnly(inFile, False)
                    File.Delete(inFile)
                Catch
                End Try
            End If
        Next
        iStatus = True
        Return iStatus
    End Function
    ''' <summary>
    ''' Same as DeleteFilesFromFolder, but the search pattern is "*" followed by FileType. A
    ''' FileType of ".log" gives "*.log", and an empty FileType matches every file.
    ''' </summary>
    Public Function DeleteFilesFromFolderByType(ByVal inPath As String, FileType As String) As Boolean
        Dim iStatus As Boolean = False
        If Not Directory.Exists(inPath) Then Return iStatus
        Dim files As List(Of String)
        Dim inFile As String

        Call SetFolderReadOnly(inPath, False)
        files = New List(Of String)(Directory.EnumerateFiles(inPath, "*" & FileType, SearchOption.AllDirectories))
        For Each inFile In files
            If File.Exists(inFile) Then
                Try
                    Call SetFileReadOnly(inFile, False)
                    File.Delete(inFile)
                Catch
                End Try
            End If
        Next
        iStatus = True
        Return iStatus
    End Function
    ''' <summary>
    ''' Reads one entry per line and handles each as a registry key under HKEY_CURRENT_USER, a
    ''' wildcard file pattern, a single file or a whole directory. Returns "" when the list is
    ''' missing or fully processed. The first error stops processing and its message is returned,
    ''' leaving later lines untouched.
    ''' </summary>
    Public Function DeleteFilesFromListFile(ByVal ListFilename As String) As String
        If Not File.Exists(ListFilename) Then
            myLog.WriteLine("")
            myLog.WriteLine("No delete list file found")
            myLog.WriteLine("")
            Return ""
        End If
        myLog.WriteLine("")
        myLog.WriteLine("#########################################################################")
        myLog.WriteLine("Deleting files listed in: " & ListFilename)
        Dim bIsRegistry As Boolean = False
        Dim bHasWildcard As Boolean = False
        Dim strReg As String = ""
        Dim folderName As String
        Dim outFile As String
        ' The list is read from memory, so a return or an error part way leaves no file open.
        Dim sReader = New StreamReader(New MemoryStream(File.ReadAllBytes(ListFilename)))
        Dim readLine As String
        While (Not sReader.EndOfStream)
            readLine = sReader.ReadLine()
            If VerboseLogFile Then myLog.WriteLine(vbTab & readLine)
            ' Expands only the first %NAME% pair, so "%TEMP%\x.tmp" splits into "", "TEMP" and
            ' "\x.tmp". A line with a single % has no third token, and the resulting exception's
            ' message is returned. Text after a third % is not kept.
            If InStr(readLine, "%") > 0 Then
                Try
                    Dim tokens() As String = Split(readLine, "%")
                    readLine = tokens(0) & Environ(tokens(1)) & tokens(2)
                    If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "Replaced Windows variable %" & tokens(1) & "% with" & Environ(tokens(1)))
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If
            ' The prefix test is case-sensitive. After "HKEY_CURRENT_USER\" (18 characters) is
            ' removed, the rest starts at character 19 and is passed on as a key path. The second
            ' form also strips two leading backslashes.
            If StrComp(Left(readLine, 18), "HKEY_CURRENT_USER\", CompareMethod.Binary) = 0 Then
                readLine = Mid(readLine, 19)
                bIsRegistry = True
            ElseIf StrComp(Left(readLine, 20), "\\HKEY_CURRENT_USER\", CompareMethod.Binary) = 0 Then
                readLine = Mid(readLine, 21)
                bIsRegistry = True
            Else
                bIsRegistry = False
            End If
            If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "File entry is a Registry Key? -> " & bIsRegistry.ToString)
            If InStr(readLine, "*") > 0 Then
                bHasWildcard = True
            Else
                bHasWildcard = False
            End If
            If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "File entry Contains a Wildcard? -> " & bHasWildcard.ToString)
            If bIsRegistry Then
                If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "Removing registry key")
                Using _Reg As New clsRegistry
                    ' A non-empty string from RemoveKeyPath_HKCU is treated as the error message
                    ' and ends processing.
                    strReg = _Reg.RemoveKeyPath_HKCU(readLine)
                End Using
                If strReg.Length > 0 Then
                    myLog.WriteError(strReg, "clsFilesAndFolders", "DeleteFilesFromListFile")
                    Return strReg
                End If
                ' Registry lines skip the file handling below, so a key path is never also tested
                ' as a file.
                Continue While
            End If
            Select Case True
                ' The wildcard case is tested first, so a pattern is never checked as a literal
                ' file name. Only the final segment may hold the wildcard. "C:\Logs\*.tmp"
                ' searches folder "C:\Logs" with the pattern "*.tmp".
                Case bHasWildcard
                    'string includes wildcard character, use Directory.GetFiles
                    folderName = Path.GetDirectoryName(readLine)
                    outFile = Path.GetFileName(readLine)
                    ' This call sits outside the Try, so a missing folder throws to the caller
                    ' instead of returning a message.
                    Dim lstFiles As List(Of String) = Directory.GetFiles(folderName, outFile).ToList
                    Try
                        For Each outFile In lstFiles
                            If File.Exists(outFile) Then
                                myLog.WriteLine(vbTab & vbTab & "Removing files from wildcard list")
                                myLog.WriteLine(vbTab & vbTab & vbTab & outFile)
                                File.Delete(outFile)
                            End If
                        Next
                    Catch ex As Exception
                        myLog.WriteError(ex.Message, "clsFilesAndFolders", "DeleteFilesFromListFile")
                        Return ex.Message
                    End Try
                Case File.Exists(readLine)
                    'file exists, then delete it
                    Try
                        If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "Removing file")
                        File.Delete(readLine)
                    Catch ex As Exception
                        myLog.WriteError(ex.Message, "clsFilesAndFolders", "DeleteFilesFromListFile")
                        Return ex.Message
                    End Try
                ' Deletes the directory together with everything inside it. A line that matches
                ' none of the cases is skipped silently.
                Case Directory.Exists(readLine)
                    Try
                        If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & "File entry is a Folder")
                        If VerboseLogFile Then myLog.WriteLine(vbTab & vbTab & vbTab & "Removing all files from folder")
                        Directory.Delete(readLine, True)
                    Catch ex As Exception
                        myLog.WriteError(ex.Message, "clsFilesAndFolders", "DeleteFilesFromListFile")
                        Return ex.Message
                    End Try
            End Select
        End While
        sReader.Close()
        myLog.WriteLine("File deletion completed")
        myLog.WriteLine("#########################################################################")
        myLog.WriteLine("")
        Return ""
    End Function
    Public Function GetFolderFromPath(ByVal inPath As String) As String
        Dim Temp() As String

        GetFolderFromPath = ""
        Try
            Temp = inPath.Split("\"c, "/"c)
            ' Returns the last segment, split at a backslash or at the slash that folder listings
            ' give under Mono, file name with extension; "C:\Kits\run.vbs" gives "run.vbs", a
            ' trailing backslash gives "", and failures give "".
            GetFolderFromPath = Temp(UBound(Temp))
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Returns the file name without folder or extension, so "C:\Kits\run.vbs" gives "run". A name
    ''' that Path rejects gives "".
    ''' </summary>
    Public Function GetBaseName(ByVal inFileName As String) As String
        GetBaseName = ""
        Try
            GetBaseName = Path.GetFileNameWithoutExtension(inFileName)
        Catch ex As Exception
            GetBaseName = ""
        End Try
    End Function
    ''' <summary>
    ''' The result includes the dot, so "run.vbs" gives ".vbs". A name without an extension gives
    ''' "".
    ''' </summary>
    Public Function GetExtension(ByVal inFileName As String) As String
        GetExtension = ""
        Try
            GetExtension = Path.GetExtension(inFileName)
        Catch ex As Exception
            GetExtension = ""
        End Try
    End Function
    ''' <summary>
    ''' Builds each level from left to right; "D:\A\B" creates "D:\A" then "D:\A\B". A network path
    ''' starts below its share, "\\server\share". There is no Try, so a CreateDirectory failure
    ''' throws to the caller.
    ''' </summary>
    Public Function CreatePath(ByVal inPath As String) As Boolean
        If (Directory.Exists(inPath)) Then Return True
        Dim iStart As Integer
        Dim iStop As Integer
        Dim iPath As Integer
        Dim testPath As String
        Dim Temp() As String = Split(inPath, "\")

        ' "D:\A\B" splits into {"D:", "A", "B"}, so the loop starts at index 1 with "D:" as the
        ' prefix. "\\srv\share\A" splits into {"", "", "srv", "share", "A"}, so it starts at index
        ' 4 with "\\srv\share" as the prefix.
        iStart = LBound(Temp) + If(Left(inPath, 2) = "\\", 4, 1)
        iStop = UBound(Temp)
        testPath = String.Join("\", Temp, 0, iStart)
        For iPath = iStart To iStop
            testPath = testPath & "\" & Temp(iPath)
            ' Levels that already exist are skipped. The final Directory.Exists reports whether
            ' the whole path now exists.
            If Not File.Exists(testPath) AndAlso Not Directory.Exists(testPath) Then
                Directory.CreateDirectory(testPath)
            End If
        Next iPath
        Return Directory.Exists(inPath)
    End Function
    ''' <summary>
    ''' True only when dateOld is later than dateNew. Equal dates give False.
    ''' </summary>
    Public Function IsDateNewer(ByVal dateOld As Date, ByVal dateNew As Date) As Boolean
        Return (DateTime.Compare(dateOld, dateNew) > 0)
    End Function
    ''' <summary>
    ''' Changes only the ReadOnly bit and keeps the other attributes. There is no existence check
    ''' and no Try, so a missing folder throws to the caller.
    ''' </summary>
    Public Sub SetFolderReadAccess(ByVal FolderName As String, ByVal SetReadOnly As Boolean)
        Dim DirInfo As New IO.DirectoryInfo(FolderName)
        If SetReadOnly Then
            DirInfo.Attributes = DirInfo.Attributes Or IO.FileAttributes.ReadOnly
        Else
            DirInfo.Attributes = DirInfo.Attributes And Not IO.FileAttributes.ReadOnly
        End If
    End Sub
    ''' <summary>
    ''' Sets the flag through FileInfo.IsReadOnly, which throws for a missing file. DeleteFolder
    ''' depends on its own Catch for that case.
    ''' </summary>
    Public Sub SetFileReadAccess(ByVal FileName As String, ByVal SetReadOnly As Boolean)
        Dim FInfo As New IO.FileInfo(FileName)
        FInfo.IsReadOnly = SetReadOnly
    End Sub
    ''' <summary>
    ''' A missing file is a no-op, and every error is swallowed. Only the ReadOnly bit changes, so
    ''' flags such as Hidden are kept.
    ''' </summary>
    Public Sub SetFileReadOnly(ByVal iFile As String, Optional ByVal AsReadOnly As Boolean = True)
        'set single file to read only
        Try
            If File.Exists(iFile) Then
                Dim inFile As New IO.FileInfo(iFile)
                If AsReadOnly Then
                    inFile.Attributes = inFile.Attributes Or FileAttributes.ReadOnly
                Else
                    inFile.Attributes = inFile.Attributes And (Not FileAttributes.ReadOnly)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns quietly for a missing folder. Other errors are not caught and reach the caller.
    ''' </summary>
    Public Sub SetFolderReadOnly(ByVal Foldername As String, Optional ByVal AsReadOnly As Boolean = True)
        'set the folder to read only
        If Not Directory.Exists(Foldername) Then Exit Sub
        Dim DirInfo As New System.IO.DirectoryInfo(Foldername)
        If AsReadOnly Then
            DirInfo.Attributes = DirInfo.Attributes Or System.IO.FileAttributes.ReadOnly
        Else
            DirInfo.Attributes = DirInfo.Attributes And Not System.IO.FileAttributes.ReadOnly
        End If
    End Sub
    ''' <summary>
    ''' Masks the attributes with ReadOnly, so the result is True only when that single bit is set.
    ''' </summary>
    Public Function IsFolderReadOnly(ByVal Foldername As String) As Boolean
        Dim DirInfo As New System.IO.DirectoryInfo(Foldername)
        Return ((DirInfo.Attributes And FileAttributes.ReadOnly) > 0)
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose call. The class holds nothing else to release.
    ''' </summary>
    Private disposedValue As Boolean 'To detect redundant calls IDisposable

    ''' <summary>
    ''' Both branches are empty, so disposing only sets the flag and Using blocks around this class
    ''' release nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
