''' <summary>
''' A grid that the caller fills: the user edits cells but adds, deletes and resizes nothing, and
''' row and column headers stay hidden unless the caller shows them.
''' </summary>
Public Class simpleGrid
    Inherits DataGridView
    Public Sub New()
        AllowUserToAddRows = False
        AllowUserToDeleteRows = False
        AllowUserToResizeRows = False
        AllowUserToResizeColumns = False
        RowHeadersVisible = False
        ColumnHeadersVisible = False
    End Sub
End Class

Public Class MyFrameBox
    Inherits GroupBox
End Class

''' <summary>
''' A drop-down list whose items are drawn with MyFormatFlag. SelectedIndex is the code that
''' engineData stores.
''' </summary>
Public Class MyComboBox
    Inherits ComboBox
    Public MyFormatFlag As TextFormatFlags
    Public Sub New()
        DropDownStyle = ComboBoxStyle.DropDownList
        DrawMode = DrawMode.OwnerDrawFixed
    End Sub
    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
        e.DrawBackground()
        If e.Index >= 0 Then
            TextRenderer.DrawText(e.Graphics, Items(e.Index).ToString, e.Font, e.Bounds, e.ForeColor, MyFormatFlag)
        End If
        MyBase.OnDrawItem(e)
    End Sub
End Class

''' <summary>
''' A value box. myValue is the value last loaded, shown with myFormat; SingleValue is the typed
''' number held within myMinValue..myMaxValue, or myValue when the text is no number.
''' </summary>
Public Class MyTextBox
    Inherits TextBox
    Public myFormat As String = ""
    Public myMinValue As Single
    Public myMaxValue As Single
    Public myValue As Single
    Public ReadOnly Property SingleValue() As Single
        Get
            Dim temp As Single
            If Not Single.TryParse(Text, temp) Then Return myValue
            If temp < myMinValue Then temp = myMinValue
            If temp > myMaxValue Then temp = myMaxValue
            Return temp
        End Get
    End Property
End Class
