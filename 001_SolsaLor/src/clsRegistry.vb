' Reads, writes, creates and deletes Windows registry keys and values under HKEY_CURRENT_USER and
' HKEY_LOCAL_MACHINE through My.Computer.Registry. It also parses a comma-separated text file into
' a list of value records. The generic methods take a full key name that starts with the hive,
' while the _HKCU and _HKLM variants take a path below that hive and add the prefix themselves.
' Each update calls the matching existence check first, then either creates the key or reports it
' missing, and only then writes. Failures are caught and turned into False, an empty string or the
' exception message, and many are also written to the shared myLog.
Imports Microsoft.Win32

Public Class clsRegistry : Implements IDisposable

    ''' <summary>
    ''' One parsed line of the registry text file. isCurrentUser tells which hive KeyPath lies
    ''' under, KeyPath leaves out the hive name, and GetKeyValueKind derives KeyValueKind from
    ''' KeyValueKindName.
    ''' </summary>
    Public Structure RegInfo
        Public isCurrentUser As Boolean
        Public KeyPath As String
        Public KeyName As String
        Public KeyValueKindName As String
        Public KeyValueKind As RegistryValueKind
        Public KeyValue As String
    End Structure
    ''' <summary>
    ''' ReadRegistryTextFile accepts either the full or the abbreviated form as the first path
    ''' segment. The full forms are also the prefixes that GetValue and SetValue need in a complete
    ''' key name.
    ''' </summary>
    Public Const HK_LOCAL_MACHINE As String = "HKEY_LOCAL_MACHINE"
    Public Const HK_CURRENT_USER As String = "HKEY_CURRENT_USER"
    Public Const HK_LOCAL_MACHINE_ABBV As String = "HKLM"
    Public Const HK_CURRENT_USER_ABBV As String = "HKCU"

    ''' <summary>
    ''' Scratch record reused for every line that is read. RegInfo is a structure, so adding it to
    ''' the list stores a copy, and resetting it for the next line leaves earlier entries unchanged.
    ''' </summary>
    Private myRegInfo As RegInfo
    ''' <summary>
    ''' Holds the list built by the latest ReadRegistryTextFile call and is exposed through RegList.
    ''' </summary>
    Private myRegList As List(Of RegInfo) = Nothing
    ''' <summary>
    ''' Expects a full name such as HKEY_CURRENT_USER\Software\App. GetValue returns Nothing for a
    ''' missing key, so ToString throws and the result is False. A key that exists without the named
    ''' value returns the default "" and gives True, so this tests the key, not the value. A name
    ''' without a valid hive prefix makes GetValue throw, which also gives False.
    ''' </summary>
    Public Function DoesKeyExist(ByVal KeyPath As String, ByVal KeyValueName As String) As Boolean
        Try
            My.Computer.Registry.GetValue(KeyPath, KeyValueName, "").ToString()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns "" both for a missing key, where Nothing makes ToString throw, and for a missing
    ''' value, where the default is used. Other kinds come back as their ToString text, so a DWord
    ''' of 5 reads as "5".
    ''' </summary>
    Public Function GetKeyValue(ByVal KeyPath As String, ByVal KeyValueName As String) As String
        Try
            Return My.Computer.Registry.GetValue(KeyPath, KeyValueName, "").ToString()
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes only when DoesKeyExist finds the key. SetValue infers the kind from the String
    ''' argument, so the value is stored as REG_SZ and replaces any earlier kind.
    ''' </summary>
    Public Function UpdateKeyValue(ByVal KeyPath As String, ByVal KeyValueName As String, ByVal KeyValue As String) As Boolean
        If DoesKeyExist(KeyPath, KeyValueName) Then
            Try
                My.Computer.Registry.SetValue(KeyPath, KeyValueName, KeyValue)
                Return True
            Catch
                Return False
            End Try

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The first SetValue stores the text as REG_SZ, and the second rewrites it as KeyValueType,
    ''' converting the text for that kind. If the second call throws, False is returned, but the
    ''' REG_SZ value from the first call stays in place.
    ''' </summary>
    Public Function UpdateKeyValue(ByVal KeyPath As String, ByVal KeyValueName As String, ByVal KeyValue As String, _
                                   ByVal KeyValueType As RegistryValueKind) As Boolean
        If DoesKeyExist(KeyPath, KeyValueName) Then
            Try
                My.Computer.Registry.SetValue(KeyPath, KeyValueName, KeyValue)
                My.Computer.Registry.SetValue(KeyPath, KeyValueName, KeyValue, KeyValueType)
                Return True
            Catch
                Return False
            End Try

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' KeyPath is relative to HKEY_CURRENT_USER, and the whole subtree below it is deleted.
    ''' DeleteSubKeyTree throws for a missing key, so that message is returned instead of "".
    ''' </summary>
    Public Function RemoveKeyPath_HKCU(ByVal KeyPath As String) As String
        Try
            My.Computer.Registry.CurrentUser.DeleteSubKeyTree(KeyPath)
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "RemoveKeyPath_HKCU")
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' CreateSubKey opens the key if it already exists, so repeating the call still returns "".
    ''' Close releases the handle it returns.
    ''' </summary>
    Public Function CreateSubKey_HKCU(ByVal KeyPath As String) As String
        Try
            My.Computer.Registry.CurrentUser.CreateSubKey(KeyPath).Close()
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "CreateSubKey_HKCU")
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' A missing key is created when CreatePath is True and reported otherwise. A failed create
    ''' returns its message before anything is written.
    ''' </summary>
    Public Function UpdateKeyValue_HKCU(ByVal KeyPath As String, ByVal KeyValueName As String, _
                               ByVal KeyValue As String, ByVal CreatePath As Boolean) As String
        Dim ErrString As String = ""
        ' DoesKeyExist_HKCU fails only when the key itself is missing. A new value under an
        ' existing key is therefore written without anything being created.
        If Not DoesKeyExist_HKCU(KeyPath, KeyValueName) Then
            If CreatePath Then ErrString = CreateSubKey_HKCU(KeyPath) Else ErrString = "Registry key not found: HKCU\" & KeyPath
        End If
        If ErrString.Length > 0 Then
            Return ErrString
        End If

        Try
            ' KeyPath has no hive, so the prefix is added here. For example, Software\App becomes
            ' HKEY_CURRENT_USER\Software\App, and the value is stored as REG_SZ.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & KeyPath, KeyValueName, KeyValue)
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "UpdateKeyValue_HKCU")
            Return ex.Message
        End Try


    End Function

    Public Function UpdateKeyValue_HKCU(ByVal KeyPath As String, ByVal KeyValueName As String, _
                               ByVal KeyValue As String, ByVal KeyValueType As RegistryValueKind, _
                               ByVal CreatePath As Boolean) As String
        Dim ErrString As String = ""
        If Not DoesKeyExist_HKCU(KeyPath, KeyValueName) Then
            If CreatePath Then ErrString = CreateSubKey_HKCU(KeyPath) Else ErrString = "Registry key not found: HKCU\" & KeyPath
        End If
        If ErrString.Length > 0 Then
            Return ErrString
        End If
        Try
            ' The plain write makes sure the value exists as REG_SZ. The key is then opened
            ' writable and the value is rewritten as KeyValueType. If the key is gone by then,
            ' OpenSubKey returns Nothing, SetValue throws, and the message is returned. Using
            ' closes an opened key even when SetValue throws.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & KeyPath, KeyValueName, KeyValue)
            Using rKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(KeyPath, True)
                rKey.SetValue(KeyValueName, KeyValue, KeyValueType)
            End Using
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "UpdateKeyValue_HKCU")
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Same test as DoesKeyExist with the HKCU prefix added: True whenever the key exists, whether
    ''' or not KeyValueName is set on it.
    ''' </summary>
    Public Function DoesKeyExist_HKCU(ByVal KeyPath As String, ByVal KeyValueName As String) As Boolean
        Try
            My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & KeyPath, KeyValueName, "").ToString()
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' On failure this returns "", as GetKeyValue_HKLM does.
    ''' </summary>
    Public Function GetKeyValue_HKCU(ByVal KeyPath As String, ByVal KeyValueName As String) As String
        ' A missing key makes ToString throw and is logged. A missing value returns the default ""
        ' with no log entry.
        Try
            Return My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & KeyPath, KeyValueName, "").ToString()
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "GetKeyValue_HKCU")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Works like RemoveKeyPath_HKCU but under HKEY_LOCAL_MACHINE, where deleting usually needs an
    ''' elevated process. An access failure comes back as its message.
    ''' </summary>
    Public Function RemoveKeyPath_HKLM(ByVal KeyPath As String) As String
        Try
            My.Computer.Registry.LocalMachine.DeleteSubKeyTree(KeyPath)
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "RemoveKeyPath_HKLM")
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Works like CreateSubKey_HKCU under HKEY_LOCAL_MACHINE. Without write rights there, the
    ''' exception message is returned.
    ''' </summary>
    Public Function CreateSubKey_HKLM(ByVal KeyPath As String) As String
        Try
            My.Computer.Registry.LocalMachine.CreateSubKey(KeyPath).Close()
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "CreateSubKey_HKLM")
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the four-argument UpdateKeyValue_HKCU for HKEY_LOCAL_MACHINE: it creates or reports
    ''' a missing key, then writes REG_SZ, and "" means success.
    ''' </summary>
    Public Function UpdateKeyValue_HKLM(ByVal KeyPath As String, ByVal KeyValueName As String, _
                               ByVal KeyValue As String, ByVal CreatePath As Boolean) As String
        Dim ErrString As String = ""
        If Not DoesKeyExist_HKLM(KeyPath, KeyValueName) Then
            If CreatePath Then ErrString = CreateSubKey_HKLM(KeyPath) Else ErrString = "Registry key not found: HKLM\" & KeyPath
        End If
        If ErrString.Length > 0 Then
            Return ErrString
        End If

        Try
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\" & KeyPath, KeyValueName, KeyValue)
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "UpdateKeyValue_HKLM")
            Return ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Mirrors the typed UpdateKeyValue_HKCU: a plain write first, then a rewrite as KeyValueType
    ''' through a writable handle.
    ''' </summary>
    Public Function UpdateKeyValue_HKLM(ByVal KeyPath As String, ByVal KeyValueName As String, _
                               ByVal KeyValue As String, ByVal KeyValueType As RegistryValueKind, _
                                ByVal CreatePath As Boolean) As String
        Dim ErrString As String = ""
        If Not DoesKeyExist_HKLM(KeyPath, KeyValueName) Then
            If CreatePath Then ErrString = CreateSubKey_HKLM(KeyPath) Else ErrString = "Registry key not found: HKLM\" & KeyPath
        End If
        If ErrString.Length > 0 Then
            Return ErrString
        End If

        Try
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\" & KeyPath, KeyValueName, KeyValue)
            Using rkey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(KeyPath, True)
                rkey.SetValue(KeyValueName, KeyValue, KeyValueType)
            End Using
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "UpdateKeyValue_HKLM")
            Return ex.Message
        End Try


    End Function
    ''' <summary>
    ''' True when HKLM\KeyPath exists as a key, regardless of the value.
    ''' </summary>
    Public Function DoesKeyExist_HKLM(ByVal KeyPath As String, ByVal KeyValueName As String) As Boolean
        Try
            My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & KeyPath, KeyValueName, "").ToString()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetKeyValue, this logs a missing key before returning "".
    ''' </summary>
    Public Function GetKeyValue_HKLM(ByVal KeyPath As String, ByVal KeyValueName As String) As String
        Try
            Return My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & KeyPath, KeyValueName, "").ToString()
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "GetKeyValue_HKLM")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Matches case-insensitively after trimming, so " REG_DWORD " gives DWord. Any other name,
    ''' including an empty one, gives Unknown.
    ''' </summary>
    Private Function GetKeyValueKind(ByVal ValueKindName As String) As RegistryValueKind
        Select Case LCase(Trim(ValueKindName))
            Case "reg_sz"
                Return RegistryValueKind.String
            Case "reg_dword"
                Return RegistryValueKind.DWord
            Case "reg_multi_sz"
                Return RegistryValueKind.MultiString
            Case "reg_binary"
                Return RegistryValueKind.Binary
            Case "reg_qword"
                Return RegistryValueKind.QWord
            Case Else
                Return RegistryValueKind.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Each line is read as path,name,kind,value with double quotes removed. Fields past the fourth
    ''' are ignored, so a value containing a comma keeps only the text before it. Example:
    ''' HKLM\Software\App,Ver,REG_SZ,1.0 yields isCurrentUser False, KeyPath Software\App, KeyName
    ''' Ver, kind String and value 1.0. A missing file returns a new empty list and leaves RegList
    ''' as it was.
    ''' </summary>
    Public Function ReadRegistryTextFile(ByVal Filename As String) As List(Of RegInfo)
        Dim myList As New List(Of RegInfo)
        If Not IO.File.Exists(Filename) Then Return myList

        Dim sr As New IO.StreamReader(Filename)
        Dim regline() As String
        Dim keypart() As String
        Dim i, j As Integer
        Dim GoodReg As Boolean = True

        ' Replaced on every read, so RegList afterwards holds only this file's entries.
        myRegList = New List(Of RegInfo)

        Try
            Do Until sr.EndOfStream
                ' Split always yields at least one field, so field 0 is reached and sets
                ' isCurrentUser on every line. That is why isCurrentUser is not reset below.
                regline = Split(Trim(Replace(sr.ReadLine(), Chr(34), "")), ",")
                With myRegInfo
                    .KeyName = ""
                    .KeyPath = ""
                    .KeyValue = ""
                    .KeyValueKindName = ""
                    .KeyValueKind = RegistryValueKind.Unknown
                End With
                For i = 0 To UBound(regline)
                    Select Case i
                        Case 0 'Keypath
                            GoodReg = True
                            Select Case True
                                ' Strips leading backslashes so that \\HKLM\... and \HKLM\...
                                ' parse like HKLM\... The double form has to be tested first,
                                ' because it also starts with a single backslash.
                                Case Left(regline(i), 2) = "\\"
                                    regline(i) = Mid(regline(i), 3)
                                Case Left(regline(i), 1) = "\"
                                    regline(i) = Mid(regline(i), 2)
                            End Select
                            myRegInfo.KeyPath = regline(i)
                            keypart = Split(myRegInfo.KeyPath, "\")
                            Select Case keypart(0)
                                Case HK_LOCAL_MACHINE_ABBV
                                    myRegInfo.isCurrentUser = False
                                Case HK_LOCAL_MACHINE
                                    myRegInfo.isCurrentUser = False
                                Case HK_CURRENT_USER_ABBV
                                    myRegInfo.isCurrentUser = True
                                Case HK_CURRENT_USER
                                    myRegInfo.isCurrentUser = True
                                Case Else
                                    myRegInfo.isCurrentUser = True
                                    GoodReg = False
                            End Select
                            ' Continue For moves on to the next field of the same line, so the
                            ' remaining fields still fill myRegInfo. GoodReg stays False, though,
                            ' so the line is not added.
                            If Not GoodReg Then Continue For
                            ' Rebuilds KeyPath from the segments after the hive and drops the hive
                            ' name, so HKCU\Software\App becomes Software\App.
                            For j = 1 To UBound(keypart)
                                If j = 1 Then
                                    myRegInfo.KeyPath = keypart(j)
                                Else
                                    myRegInfo.KeyPath = myRegInfo.KeyPath & "\" & keypart(j)
                                End If
                            Next

                        Case 1 'KeyName
                            myRegInfo.KeyName = Trim(regline(i))
                        Case 2 'KeyValueKind
                            myRegInfo.KeyValueKindName = Trim(regline(i))
                            myRegInfo.KeyValueKind = GetKeyValueKind(myRegInfo.KeyValueKindName)
                        Case 3 'KeyValue
                            myRegInfo.KeyValue = Trim(regline(i))
                    End Select
                Next i
                ' A blank line leaves KeyPath "" and is skipped, as is a line without a known hive.
                If myRegInfo.KeyPath.Length > 0 And GoodReg Then myRegList.Add(myRegInfo)

            Loop

            ' myList and RegList now refer to the same list object.
            myList = myRegList
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "ReadRegistryTextFile")
            ' After a read failure the caller gets an empty list, while RegList still holds the
            ' lines parsed before the failure.
            myList = New List(Of RegInfo)
        End Try

        sr.Close()
        Return myList
    End Function

    ''' <summary>
    ''' Gives the same list object that ReadRegistryTextFile returned, so changes made through
    ''' either one are shared. It is Nothing until a read or an assignment.
    ''' </summary>
    Public Property RegList As List(Of RegInfo)
        Get
            Return myRegList
        End Get
        Set(value As List(Of RegInfo))
            myRegList = value
        End Set
    End Property
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No resources are held, so disposing only sets the flag.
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
