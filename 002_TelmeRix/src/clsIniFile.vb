Imports System.IO

''' <summary>
''' Reads ini files the way Windows' GetPrivateProfileString does, in managed code: section and key
''' names match without regard to case, the first match wins, the value is trimmed and one pair of
''' enclosing quotes is removed. A missing file, section or key gives the default.
''' </summary>
Public Class clsIniFile : Implements IDisposable

    Public Function GetINIString(ByVal iniFilename As String, ByVal Section As String, ByVal KeyName As String, ByVal DefaultValue As String) As String
        If Not File.Exists(iniFilename) Then Return DefaultValue
        Dim inSection As Boolean = False
        For Each sLine As String In File.ReadAllLines(iniFilename)
            sLine = Trim(sLine)
            If sLine.StartsWith("[") Then
                If inSection Then Exit For
                Dim iEnd As Integer = sLine.IndexOf("]"c)
                inSection = iEnd > 0 AndAlso String.Equals(Trim(sLine.Substring(1, iEnd - 1)), Section, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection And Not sLine.StartsWith(";") Then
                Dim iEqual As Integer = sLine.IndexOf("="c)
                If iEqual > 0 AndAlso String.Equals(Trim(sLine.Substring(0, iEqual)), KeyName, StringComparison.OrdinalIgnoreCase) Then
                    Dim sValue As String = Trim(sLine.Substring(iEqual + 1))
                    If sValue.Length > 1 AndAlso (sValue.StartsWith("""") And sValue.EndsWith("""") Or sValue.StartsWith("'") And sValue.EndsWith("'")) Then
                        sValue = sValue.Substring(1, sValue.Length - 2)
                    End If
                    Return sValue
                End If
            End If
        Next
        Return DefaultValue
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
