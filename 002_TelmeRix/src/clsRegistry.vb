' Reads, writes, creates and deletes Windows registry keys and values under HKEY_CURRENT_USER and
' HKEY_LOCAL_MACHINE. It also looks up AutoCAD install details under
' HKLM\SOFTWARE\Autodesk\AutoCAD. Unsuffixed methods take a full path that starts with the hive
' name, while the _HKCU and _HKLM variants take a path below the hive and add the prefix
' themselves. The Update methods check for the key first and, when asked, create the subkey before
' writing. Errors become False, a blank string or the exception text, often logged through myLog.
' ReadRegistryTextFile turns a comma-separated file into RegInfo entries, kept in the shared
' myRegList that RegList exposes.
Imports System.IO
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports System.Windows
Imports System.Media
Public Class clsRegistry : Implements IDisposable
    ''' <summary>
    ''' ReadRegistryTextFile accepts these full and short hive names as the first segment of a path;
    ''' any other first segment makes it skip the line.
    ''' </summary>
    Public Const HK_LOCAL_MACHINE As String = "HKEY_LOCAL_MACHINE"
    Public Const HK_CURRENT_USER As String = "HKEY_CURRENT_USER"
    Public Const HK_LOCAL_MACHINE_ABBV As String = "HKLM"
    Public Const HK_CURRENT_USER_ABBV As String = "HKCU"
    ''' <summary>
    ''' Scratch record that ReadRegistryTextFile resets and fills for each line before a copy goes
    ''' into myRegList.
    ''' </summary>
    Private myRegInfo As RegInfo
    ''' <summary>
    ''' Stays Nothing until ReadRegistryTextFile runs or RegList is set.
    ''' </summary>
    Private myRegList As List(Of RegInfo) = Nothing
    ''' <summary>
    ''' One parsed line of the registry text file: KeyPath is below the hive, isCurrentUser tells
    ''' which hive, KeyValue stays text and KeyValueKind comes from the REG_ type name.
    ''' </summary>
    Structure RegInfo
        Dim isCurrentUser As Boolean
        Dim KeyPath As String
        Dim KeyName As String
        Dim KeyValueKindName As String
        Dim KeyValueKind As Microsoft.Win32.RegistryValueKind
        Dim KeyValue As String
    End Structure
    ''' <summary>
    ''' Registry.GetValue returns Nothing when the key is missing, so ToString throws and the result
    ''' is False. A missing value under an existing key returns the blank default and counts as
    ''' True. A path without a known hive name also throws and gives False.
    ''' </summary>
    Public Function DoesKeyExist(ByVal KeyPath As String, ByVal KeyValueName As String) As Boolean
        Try
            My.Computer.Registry.GetValue(KeyPath, KeyValueName, "").ToString()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' KeyPath must start with the hive name, such as HKEY_CURRENT_USER\Software\X; a missing key,
    ''' a missing value or any error gives blank.
    ''' </summary>
    Public Function GetKeyValue(ByVal KeyPath As String, ByVal KeyValueName As String) As String
        Try
            Return My.Computer.Registry.GetValue(KeyPath, KeyValueName, "").ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Writes only when DoesKeyExist finds the key, so this overload never creates one; passing a
    ''' String makes SetValue store a string value.
    ''' </summary>
    Public Function UpdateKeyValue(ByVal KeyPath As String, ByVal KeyValueName As String, ByVal KeyValue As String) As Boolean
        If Not DoesKeyExist(KeyPath, KeyValueName) Then Return False
        Try
            My.Computer.Registry.SetValue(KeyPath, KeyValueName, KeyValue)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same precondition as the three-argument overload; any SetValue error, such as text that
    ''' cannot be stored as KeyValueType, gives False.
    ''' </summary>
    Public Function UpdateKeyValue(ByVal KeyPath As String, ByVal KeyValueName As String, ByVal KeyValue As String, ByVal KeyValueType As Microsoft.Win32.RegistryValueKind) As Boolean
        If Not DoesKeyExist(KeyPath, KeyValueName) Then Return False
        Try
            My.Computer.Registry.SetValue(KeyPath, KeyValueName, KeyValue)
            My.Computer.Registry.SetValue(KeyPath, KeyValueName, KeyValue, KeyValueType)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    'returns blank string if deleted, otherwise returns error message
    Public Function RemoveKeyPath_HKCU(ByVal KeyPath As String) As String
        ' DeleteSubKeyTree removes the key with all its subkeys and throws if the key is absent.
        ' With VerboseLogFile off, the catch returns blank without logging, the same result as a
        ' successful delete.
        Try
            My.Computer.Registry.CurrentUser.DeleteSubKeyTree(KeyPath)
            Return ""
        Catch ex As Exception
            If Not VerboseLogFile Then Return ""
            myLog.WriteError(ex.Message, "clsRegistry", "RemoveKeyPath_HKCU")
            Return ex.Message
        End Try
    End Function
    'returns blank string if created, otherwise returns error message
    Public Function CreateSubKey_HKCU(ByVal KeyPath As String) As String
        Try
            ' CreateSubKey opens an existing key or creates it with any missing parents, so an
            ' existing path also returns blank; the returned handle is closed at once.
            My.Computer.Registry.CurrentUser.CreateSubKey(KeyPath).Close()
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "CreateSubKey_HKCU")
            Return ex.Message
        End Try
    End Function
    'blank string returned if created, otherwise message
    'ignores Key part of HKEY_CURRENT_USER\Key
    Public Function UpdateKeyValue_HKCU(ByVal KeyPath As String, ByVal KeyValueName As String, ByVal KeyValue As String, ByVal CreatePath As Boolean) As String
        ' Blank means no error so far, and a message from CreateSubKey_HKCU ends the method before
        ' any write. And does not short-circuit, so the existence check runs even when CreatePath
        ' is False.
        Dim ErrStr As String = ""
        'attempt create of keypath if neccessary
        If Not DoesKeyExist_HKCU(KeyPath, KeyValueName) And CreatePath Then
            ErrStr = CreateSubKey_HKCU(KeyPath)
        End If
        If ErrStr.Length > 0 Then Return ErrStr
        Try
            ' KeyPath is relative to HKEY_CURRENT_USER, so Software\X becomes
            ' HKEY_CURRENT_USER\Software\X.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & KeyPath, KeyValueName, KeyValue)
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "UpdateKeyValue_HKCU")
            Return ex.Message
        End Try
    End Function
    'blank string returned if created, otherwise message
    'ignores Key part of HKEY_CURRENT_USER\Key
    Public Function UpdateKeyValue_HKCU(ByVal KeyPath As String, ByVal KeyValueName As String, ByVal KeyValue As String, ByVal KeyValueType As Microsoft.Win32.RegistryValueKind, ByVal CreatePath As Boolean) As String
        Dim ErrStr As String = ""
        'attempt create of keypath if neccessary
        If Not DoesKeyExist_HKCU(KeyPath, KeyValueName) And CreatePath Then
            ErrStr = CreateSubKey_HKCU(KeyPath)
        End If
        If ErrStr.Length > 0 Then Return ErrStr
        Try
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\" & KeyPath, KeyValueName, KeyValue)
            ' OpenSubKey with True opens the key writable so SetValue can store KeyValue as
            ' KeyValueType; if the key cannot be opened, MyKey is Nothing and the call throws into
            ' the catch.
            Using MyKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(KeyPath, True)
                MyKey.SetValue(KeyValueName, KeyValue, KeyValueType)
            End Using
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "UpdateKeyValue_HKCU")
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Follows DoesKeyExist after adding the HKEY_CURRENT_USER prefix: True when the key exists,
    ''' even if the value name is absent.
    ''' </summary>
    Public Function DoesKeyExist_HKCU(ByVal KeyPath As String, ByVal KeyValueName As String) As Boolean
        Try
            My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & KeyPath, KeyValueName, "").ToString()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns blank when the key or the value is missing, as GetKeyValue_HKLM does.
    ''' </summary>
    Public Function GetKeyValue_HKCU(ByVal KeyPath As String, ByVal KeyValueName As String) As String
        Try
            Return My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & KeyPath, KeyValueName, "").ToString()
        Catch ex As Exception
            ' Unlike DoesKeyExist_HKCU, a missing key is logged here, since the exception from
            ' ToString on Nothing reaches this catch.
            myLog.WriteError(ex.Message, "clsRegistry", "GetKeyValue_HKCU")
            Return ""
        End Try
    End Function
    'blank string returned if deleted, otherwise message
    Public Function RemoveKeyPath_HKLM(ByVal KeyPath As String) As String
        Try
            ' Writing under HKEY_LOCAL_MACHINE needs an account with write access there; a denied
            ' or missing key returns the exception text.
            My.Computer.Registry.LocalMachine.DeleteSubKeyTree(KeyPath)
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "RemoveKeyPath_HKLM")
            Return ex.Message
        End Try
    End Function
    'blank string returned if created, otherwise message
    Public Function CreateSubKey_HKLM(ByVal KeyPath As String) As String
        Try
            My.Computer.Registry.LocalMachine.CreateSubKey(KeyPath).Close()
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "CreateSubKey_HKLM")
            Return ex.Message
        End Try
    End Function
    'blank string returned if created, otherwise message
    Public Function UpdateKeyValue_HKLM(ByVal KeyPath As String, ByVal KeyValueName As String, ByVal KeyValue As String, ByVal CreatePath As Boolean) As String
        ' DoesKeyExist_HKLM returns a value string, not a Boolean; only a blank result with
        ' CreatePath set leads to CreateSubKey_HKLM.
        Dim ErrStr As String = ""
        'attempt create of keypath if neccessary
        If DoesKeyExist_HKLM(KeyPath, KeyValueName).Length = 0 And CreatePath Then
            ErrStr = CreateSubKey_HKLM(KeyPath)
        End If
        If ErrStr.Length > 0 Then Return ErrStr
        Try
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\" & KeyPath, KeyValueName, KeyValue)
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "UpdateKeyValue_HKLM")
            Return ex.Message
        End Try
    End Function
    'blank string returned if created, otherwise message
    Public Function UpdateKeyValue_HKLM(ByVal KeyPath As String, ByVal KeyValueName As String, ByVal KeyValue As String, ByVal KeyValueType As Microsoft.Win32.RegistryValueKind, ByVal CreatePath As Boolean) As String
        ' Same steps as the four-argument HKLM overload, then the value is written again through a
        ' writable handle with the requested kind.
        Dim ErrStr As String = ""
        'attempt create of keypath if neccessary
        If DoesKeyExist_HKLM(KeyPath, KeyValueName).Length = 0 And CreatePath Then
            ErrStr = CreateSubKey_HKLM(KeyPath)
        End If
        If ErrStr.Length > 0 Then Return ErrStr
        Try
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\" & KeyPath, KeyValueName, KeyValue)
            Using MyKey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(KeyPath, True)
                MyKey.SetValue(KeyValueName, KeyValue, KeyValueType)
            End Using
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "UpdateKeyValue_HKLM")
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns text: the KeyValueName value read from HKEY_LOCAL_MACHINE\SOFTWARE\Autodesk, or
    ''' blank when it is missing or the read fails.
    ''' </summary>
    Public Function DoesKeyExist_HKLM(ByVal KeyPath As String, ByVal KeyValueName As String) As String
        ' get access to the HKEY_Local_Machine hive
        Dim MyRegKey As RegistryKey = Registry.LocalMachine
        ' open the Autodesk subkey
        Try
            MyRegKey.OpenSubKey("SOFTWARE\Autodesk")?.Close()
            Dim sAutodeskBasePath As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Autodesk\"
            Return My.Computer.Registry.GetValue(sAutodeskBasePath, KeyValueName, "").ToString()
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' A failure returns blank.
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
    ''' Reads AcadLocation from HKLM\SOFTWARE\Autodesk\AutoCAD\ReleaseNumber\InternalVersionName.
    ''' The handle opened here is only closed again, and ?. skips Close when OpenSubKey returns
    ''' Nothing. A missing key makes GetValue return Nothing, and the catch turns that into blank.
    ''' </summary>
    Public Function GetAutodeskProductPath(ByVal ReleaseNumber As String, ByVal InternalVersionName As String) As String
        Dim sReturn As String = ""
        Dim MyRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Autodesk\AutoCAD\" & ReleaseNumber & "\" & InternalVersionName)

        Try
            Dim sKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Autodesk\AutoCAD\" & ReleaseNumber & "\" & InternalVersionName
            sReturn = My.Computer.Registry.GetValue(sKey, "AcadLocation", "").ToString()
        Catch ex As Exception
            sReturn = ""
        End Try
        MyRegKey?.Close()

        Return sReturn
    End Function

    ''' <summary>
    ''' Same lookup as GetAutodeskProductPath, reading AllUsersRootFolder instead.
    ''' </summary>
    Public Function GetAutodeskAppdataPath(ByVal ReleaseNumber As String, ByVal InternalVersionName As String) As String
        Dim sReturn As String = ""
        Dim MyRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Autodesk\AutoCAD\" & ReleaseNumber & "\" & InternalVersionName)

        Try
            Dim sKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Autodesk\AutoCAD\" & ReleaseNumber & "\" & InternalVersionName
            sReturn = My.Computer.Registry.GetValue(sKey, "AllUsersRootFolder", "").ToString()
        Catch ex As Exception
            sReturn = ""
        End Try
        MyRegKey?.Close()

        Return sReturn

    End Function

    ''' <summary>
    ''' Reads SPNum under the release key, then the part of InternalVersionName before its first
    ''' colon, then ProductInfo\Autodesk Civil 3D and VersionYear; anything missing gives blank.
    ''' </summary>
    Public Function GetAutodeskPatchVersion(ByVal ReleaseNumber As String, ByVal InternalVersionName As String, ByVal VersionYear As Integer) As String
        Dim sReturn As String = ""
        ' InStr is 1-based and returns 0 when there is no colon, which gives blank; for AB:CD, Idx
        ' is 3 and Left takes the two characters AB.
        Dim Idx As Integer = InStr(InternalVersionName, ":", CompareMethod.Text)
        If Idx < 1 Then Return sReturn
        Dim InternalVersionSuffix As String = Left(InternalVersionName, Idx - 1)
        Dim MyRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Autodesk\AutoCAD\" & ReleaseNumber & "\" & InternalVersionSuffix)

        Try
            Dim sKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Autodesk\AutoCAD\" & ReleaseNumber & "\" & InternalVersionSuffix & "\ProductInfo" _
                 & "\Autodesk Civil 3D " & VersionYear.ToString
            sReturn = My.Computer.Registry.GetValue(sKey, "SPNum", "").ToString()
        Catch ex As Exception
            sReturn = ""
        End Try
        MyRegKey?.Close()

        Return sReturn

    End Function
    ''' <summary>
    ''' Trims and lower-cases the name before matching, so Reg_DWORD with surrounding spaces gives
    ''' DWord; any other name, including blank, gives Unknown.
    ''' </summary>
    Private Function GetKeyValueKind(ByVal ValueKindName As String) As Microsoft.Win32.RegistryValueKind
        Select Case LCase(Trim(ValueKindName))
            Case "reg_sz"
                Return Microsoft.Win32.RegistryValueKind.String
            Case "reg_dword"
                Return Microsoft.Win32.RegistryValueKind.DWord
            Case "reg_multi_sz"
                Return Microsoft.Win32.RegistryValueKind.MultiString
            Case "reg_binary"
                Return Microsoft.Win32.RegistryValueKind.Binary
            Case "reg_qword"
                Return Microsoft.Win32.RegistryValueKind.QWord
            Case Else
                Return Microsoft.Win32.RegistryValueKind.Unknown
        End Select
    End Function
    ''' <summary>
    ''' Each line is read as path,name,type,value after every double quote is removed and the text
    ''' is split on commas, so fields cannot hold commas and fields past the fourth are ignored. A
    ''' missing file returns an empty list and leaves myRegList untouched. On a read error an empty
    ''' list is returned, while myRegList keeps the entries read so far.
    ''' </summary>
    Public Function ReadRegistryTextFile(ByVal Filename As String) As List(Of RegInfo)
        Dim RegList As New List(Of RegInfo)
        If Not File.Exists(Filename) Then Return RegList
        Dim myReader As New StreamReader(Filename)
        Dim sCSV() As String
        Dim Idx As Integer
        Dim sSubs() As String
        Dim S As Integer
        Dim DoProcess As Boolean = True
        myRegList = New List(Of RegInfo)
        Try
            Do While Not myReader.EndOfStream
                ' Example: \\HKCU\Software\X,Name,REG_SZ,Val yields isCurrentUser True, KeyPath
                ' Software\X, KeyName Name, KeyValueKind String and KeyValue Val.
                sCSV = Split(Trim(Replace(myReader.ReadLine, Chr(34), "")), ",")
                With myRegInfo
                    ' Fields are cleared for each line so a short line does not keep values from
                    ' the previous one; isCurrentUser is always set again by the path field.
                    .KeyName = ""
                    .KeyPath = ""
                    .KeyValue = ""
                    .KeyValueKindName = ""
                    .KeyValueKind = Microsoft.Win32.RegistryValueKind.Unknown
                End With
                For Idx = 0 To UBound(sCSV)
                    Select Case Idx
                        Case 0 'key path
                            DoProcess = True
                            Select Case True
                                Case Left(sCSV(Idx), 2) = "\\"
                                    sCSV(Idx) = Mid(sCSV(Idx), 3)
                                Case Left(sCSV(Idx), 1) = "\"
                                    sCSV(Idx) = Mid(sCSV(Idx), 2)
                            End Select
                            myRegInfo.KeyPath = sCSV(Idx)
                            sSubs = Split(myRegInfo.KeyPath, "\")
                            ' An unknown first segment clears DoProcess, so the line is not added.
                            Select Case sSubs(0)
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
                                    DoProcess = False
                            End Select
                            ' Continue For moves to the next field of the same line, not the next
                            ' line; later fields are still read, but the line is dropped at the
                            ' end.
                            If Not DoProcess Then Continue For
                            ' Rejoins the segments after the hive and drops the hive name; for a
                            ' path of only the hive the loop does not run, and KeyPath keeps the
                            ' hive text.
                            For S = 1 To UBound(sSubs)
                                If S = 1 Then
                                    myRegInfo.KeyPath = sSubs(S)
                                Else
                                    myRegInfo.KeyPath = myRegInfo.KeyPath & "\" & sSubs(S)
                                End If
                            Next
                        Case 1 'key name
                            myRegInfo.KeyName = Trim(sCSV(Idx))
                        Case 2
                            myRegInfo.KeyValueKindName = Trim(sCSV(Idx))
                            myRegInfo.KeyValueKind = GetKeyValueKind(myRegInfo.KeyValueKindName)
                        Case 3
                            myRegInfo.KeyValue = Trim(sCSV(Idx))
                        Case Else

                    End Select
                Next
                ' A blank line leaves KeyPath empty and is skipped, as is a line without a known
                ' hive. RegInfo is a structure, so Add stores a copy and later changes to myRegInfo
                ' do not alter it.
                If myRegInfo.KeyPath.Length > 0 And DoProcess Then myRegList.Add(myRegInfo)
            Loop
            RegList = myRegList
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "ReadRegistryTextFile")
            RegList = New List(Of RegInfo)
        End Try
        ' The catch does not rethrow, so this close runs on both the success and the error path.
        myReader.Close()
        Return RegList
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' Returns the shared myRegList itself, so a caller that changes the list changes the one held
    ''' here.
    ''' </summary>
    Public Property RegList As List(Of RegInfo)
        Get
            Return myRegList
        End Get
        Set(ByVal value As List(Of RegInfo))
            myRegList = value
        End Set
    End Property

    Private disposedValue As Boolean ' To detect redundant calls
    Public Sub New()

    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No handles stay open between calls, so disposing only records the flag.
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
