''' <summary>
''' Fills and reads the list of Civil 3D versions and drives frmMain's progress bar and labels.
''' </summary>
Public Class clsFormDialogs : Implements IDisposable

    Private Shared ReadOnly COLUMN_NAMES() As String = {"Civil 3D Version", "Installed", "Initialized", "Status",
                                                         "Deployed Date", "Deployed Version", "Latest Version"}

    ''' <summary>
    ''' Adds one row from the values name, installed, initialized, status, deployed date, deployed
    ''' version and latest version. The row is enabled when its version is installed; an enabled
    ''' row starts selected, a disabled one is greyed. Its enabled flag is kept in the Tag.
    ''' </summary>
    Public Sub ListView_Item_Add(ByVal Values As List(Of String), ByVal myList As ListView, ByVal myLabel As Label)
        Try
            If myList.Columns.Count = 0 Then
                For Each sName As String In COLUMN_NAMES
                    myList.Columns.Add(New ColHeader(sName, If(sName = "Status", 160, 90), HorizontalAlignment.Left, True))
                Next
            End If
            Dim isEnabled As Boolean = CBool(Values(1))
            Dim myItem As New ListViewItem(Values.ToArray)
            myItem.Tag = isEnabled
            If Not isEnabled Then myItem.ForeColor = SystemColors.GrayText
            myList.Items.Add(myItem)
            myItem.Selected = isEnabled
        Catch ex As Exception
            myLabel.Text = ex.Message
            myLog.WriteError(ex.Message, "clsFormDialogs", "ListView_Item_Add")
        End Try
    End Sub

    ''' <summary>
    ''' One line per row (selected rows only when asked): name, status and enabled flag, comma
    ''' separated.
    ''' </summary>
    Public Function ListView_GetItems(ByVal myList As ListView, ByVal SelectedOnly As Boolean) As List(Of String)
        Dim rList As New List(Of String)
        For Each myItem As ListViewItem In myList.Items
            If myItem.Selected Or Not SelectedOnly Then
                rList.Add(myItem.Text & "," & myItem.SubItems(3).Text & "," & CBool(myItem.Tag).ToString)
            End If
        Next
        Return rList
    End Function

    Public Sub ListView_UnSelectDisabledLine(ByVal myList As ListView)
        For Each myItem As ListViewItem In myList.SelectedItems.Cast(Of ListViewItem).ToList
            If Not CBool(myItem.Tag) Then myItem.Selected = False
        Next
    End Sub

    Public Sub ProgressBarSetup(ByVal MinValue As Integer, ByVal MaxValue As Integer, ByVal StepValue As Integer)
        With frmMain.pBar
            .Minimum = MinValue
            .Maximum = MaxValue
            .Step = StepValue
            .Value = MinValue
        End With
        Application.DoEvents()
    End Sub

    Public Sub ProgressUpdate(ByVal MajorText As String, ByVal MinorText As String)
        frmMain.lblMajor.Text = MajorText
        frmMain.lblMinor.Text = MinorText
        frmMain.pBar.PerformStep()
        Application.DoEvents()
    End Sub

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
