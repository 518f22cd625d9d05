''' <summary>
''' A list view column header whose text, width and alignment are set in one constructor call, plus
''' a public Boolean flag that the constructor also sets.
''' </summary>
Public Class ColHeader
    Inherits ColumnHeader

    Public ascending As Boolean

    Sub New(text As String, width As Integer, align As HorizontalAlignment, asc As Boolean)
        Me.Text = text
        Me.Width = width
        Me.TextAlign = align
        Me.ascending = asc
    End Sub

End Class
