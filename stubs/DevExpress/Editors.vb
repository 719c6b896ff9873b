' Stand-in for the DevExpress.XtraEditors.Repository editor settings (RepositoryItem and the text,
' check, date, spin, combo box and lookup items) and DevExpress.XtraEditors.Controls
' (TextEditStyles, LookUpColumnInfo). Each item makes a plain WinForms editor for a value.
' Written from the callers in src/EvvaLinXpress/Control, not from the real library.
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors.Controls

    Public Enum TextEditStyles
        Standard
        DisableTextEditor
    End Enum

    Public Class LookUpColumnInfo
        Public Sub New(fieldName As String)
            Me.FieldName = fieldName
        End Sub

        Public Property FieldName As String
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Repository

    ''' <summary>Editor settings; makes the editor for a value and reads the edited value back.
    ''' The base edits text.</summary>
    Public MustInherit Class RepositoryItem
        Friend Overridable Function CreateEditor(value As Object) As Control
            Return New TextBox() With {.Text = If(value Is Nothing, "", value.ToString())}
        End Function

        Friend Overridable Function GetEditValue(editor As Control) As Object
            Return editor.Text
        End Function
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem

        Friend Overrides Function CreateEditor(value As Object) As Control
            Return New CheckBox() With {.Checked = TypeOf value Is Boolean AndAlso CBool(value), .AutoSize = True}
        End Function

        Friend Overrides Function GetEditValue(editor As Control) As Object
            Return DirectCast(editor, CheckBox).Checked
        End Function
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItem

        Friend Overrides Function CreateEditor(value As Object) As Control
            Return New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Value = If(TypeOf value Is DateTime, CDate(value), DateTime.Today)}
        End Function

        Friend Overrides Function GetEditValue(editor As Control) As Object
            Return DirectCast(editor, DateTimePicker).Value.Date
        End Function
    End Class

    Public Class RepositoryItemSpinEdit
        Inherits RepositoryItem

        Public Property IsFloatValue As Boolean

        Friend Overrides Function CreateEditor(value As Object) As Control
            Dim spin As New NumericUpDown() With {.Minimum = Decimal.MinValue, .Maximum = Decimal.MaxValue, .DecimalPlaces = If(IsFloatValue, 4, 0)}
            Dim number As Decimal
            If value IsNot Nothing AndAlso Decimal.TryParse(value.ToString(), number) Then spin.Value = number
            Return spin
        End Function

        Friend Overrides Function GetEditValue(editor As Control) As Object
            Return DirectCast(editor, NumericUpDown).Value
        End Function
    End Class

    ''' <summary>A list of items (the item object is the value); typing allowed unless the style
    ''' disables it and the filter control is not told to reset it.</summary>
    Public Class RepositoryItemComboBox
        Inherits RepositoryItem

        Public ReadOnly Property Items As New List(Of Object)
        Public Property TextEditStyle As TextEditStyles
        Public Property ResetTextEditStyleToStandardInFilterControl As Boolean = True

        Friend Overrides Function CreateEditor(value As Object) As Control
            Dim fixedList = TextEditStyle = TextEditStyles.DisableTextEditor AndAlso Not ResetTextEditStyleToStandardInFilterControl
            Dim combo As New ComboBox() With {.DropDownStyle = If(fixedList, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)}
            combo.Items.AddRange(Items.ToArray())
            Dim current = Items.FirstOrDefault(Function(i) value IsNot Nothing AndAlso i.ToString() = value.ToString())
            If current IsNot Nothing Then
                combo.SelectedItem = current
            ElseIf Not fixedList AndAlso value IsNot Nothing Then
                combo.Text = value.ToString()
            End If
            Return combo
        End Function

        Friend Overrides Function GetEditValue(editor As Control) As Object
            Dim combo = DirectCast(editor, ComboBox)
            Return If(combo.SelectedItem, If(combo.Text.Length = 0, Nothing, combo.Text))
        End Function
    End Class

    ''' <summary>The settings of a list bound to DataSource; the control fills them but never
    ''' uses the item as an editor.</summary>
    Public Class RepositoryItemLookUpEdit
        Inherits RepositoryItem

        Public Property DataSource As Object
        Public Property TextEditStyle As TextEditStyles
        Public Property NullText As String
        Public ReadOnly Property Columns As New List(Of LookUpColumnInfo)
        Public Property ValueMember As String
        Public Property DisplayMember As String
    End Class

End Namespace
