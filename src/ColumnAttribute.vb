''' <summary>
''' Attribute that can be used to specify the database column name that
'''  corresponds to a managed object property
''' </summary>
Public NotInheritable Class ColumnAttribute
    Inherits Attribute

    ''' <summary>
    ''' Nothing unless a column name is given where the attribute is applied.
    ''' </summary>
    Public Property ColumnName As String
End Class
