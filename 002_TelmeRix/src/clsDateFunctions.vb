' Small date helpers: two comparisons, and a lookup of a file's timestamp cut down to its date,
' which falls back to a fixed minimum date when the file is missing or the lookup fails.
Imports System.IO

Public Class clsDateFunctions : Implements IDisposable

    ''' <summary>
    ''' Returned by GetAlternateDate when the file is missing or its timestamp cannot be read.
    ''' </summary>
    Public Const DATE_MIN As String = "01/01/1900"

    Public Function IsDateNewer(Date1 As DateTime, Date2 As DateTime) As Boolean
        Return Date1 > Date2
    End Function

    Public Function AreDatesEqual(Date1 As DateTime, Date2 As DateTime) As Boolean
        Return Date1 = Date2
    End Function

    Public Function GetAlternateDate(FileName As String) As DateTime

        GetAlternateDate = CDate(DATE_MIN)

        Try
            If File.Exists(FileName) Then
                ' .Date drops the time of day, so callers compare whole days; on an exception the
                ' error is logged and the fallback date is returned.
                GetAlternateDate = FileDateTime(FileName).Date
            End If

        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsDateFunctions", "GetAlternateDate")
        End Try

    End Function

#Region "Dispose Client Code"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' There is nothing to release; the flag only records that Dispose has run.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Private disposedValue As Boolean

#End Region

End Class
