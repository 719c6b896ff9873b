' Describes one object model entry: a key, a display text, a data type and string details such as
' lookup, field access, related table, description and validity. Two shared helpers sit beside it.
' One turns a comparer into a display phrase, and the other says which comparers stand alone.
' Instances sort by display text through CompareTo, and Clone gives an independent copy, so lists
' of entries can be ordered and duplicated freely.
Imports System.Collections.Generic

Public Class EvvaLinObjectModelInformation
    Implements IComparable
    Implements ICloneable

#Region "STRUCT TO PARENT OBJECT MODEL INFORMATION"
#Region "SUPPORT ENUMS"
    ''' <summary>
    ''' Values are implicit, so TypeBoolean is 0 and UnkownType is 8; inserting a member renumbers
    ''' every member after it.
    ''' </summary>
    Public Enum DataTypeEnum
        TypeBoolean
        TypeNumber
        TypeText
        TypeVersion
        TypeDate
        TypeAssigned
        TypeEquality
        TypeRole
        UnkownType
    End Enum

    ''' <summary>
    ''' Implicit values run from IsTrue = 0 to NotHasRole = 15. GetDataTypeComparersText needs an
    ''' entry for each member, or looking one up throws KeyNotFoundException.
    ''' </summary>
    Public Enum DataTypeComparersEnum
        IsTrue
        IsFalse
        Equals
        GreaterThan
        GreaterThanEqual
        LessThan
        LessThanEqual
        TextLike
        NotEqual
        NotTextLike
        Contains
        NotContains
        IsAssigned
        IsNotAssigned
        HasRole
        NotHasRole
    End Enum

    ''' <summary>
    ''' Nothing until the first call to GetDataTypeComparersText builds it; after that it is reused
    ''' for every later call.
    ''' </summary>
    Private Shared _loopkupDictionary As Dictionary(Of DataTypeComparersEnum, String) = Nothing

    ''' <summary>
    ''' Builds the lookup once, then indexes it; for example, GreaterThanEqual returns "Is greater
    ''' than or equal to". A value without an entry, such as an integer cast outside the enum,
    ''' throws KeyNotFoundException.
    ''' </summary>
    Public Shared Function GetDataTypeComparersText(dtc As DataTypeComparersEnum) As String
        If _loopkupDictionary Is Nothing Then
            _loopkupDictionary = New Dictionary(Of DataTypeComparersEnum, String)
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue, "Is true")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsFalse, "Is false")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.Equals, "Equals")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThan, "Is greater than")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.GreaterThanEqual, "Is greater than or equal to")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThan, "Is less than")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.LessThanEqual, "Is less than or equal to")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.TextLike, "Text is like")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotEqual, "Does not equal")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotTextLike, "Is not like")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.Contains, "Contains")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotContains, "Does not contain")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsAssigned, "Assigned")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsNotAssigned, "Is not assigned")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole, "Has role")
            _loopkupDictionary.Add(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole, "Does not have role")
        End If

        Return _loopkupDictionary(dtc)
    End Function

    ''' <summary>
    ''' True for exactly IsTrue, IsFalse, IsAssigned and IsNotAssigned; every other value, HasRole
    ''' included, gives False.
    ''' </summary>
    Public Shared Function IsComparerUnary(ByVal dtc As DataTypeComparersEnum) As Boolean
        Select Case dtc
            Case DataTypeComparersEnum.IsTrue,
                DataTypeComparersEnum.IsFalse,
                DataTypeComparersEnum.IsAssigned,
                DataTypeComparersEnum.IsNotAssigned
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' CompareTo orders instances by this text, not by ObjectModelKey.
    ''' </summary>
    Public Property ObjectModelText As String


    Public Property ObjectModelKey As String

    Public Property CollectionNodes As String

    Public Property DataType As DataTypeEnum

    Public Property DataLookup As String

    Public Property FieldAccess As String

    Public Property RelatedTable As String

    Public Property Description As String

    Public Property Validity As String

    ''' <summary>
    ''' Leaves all strings as Nothing and DataType at 0, which is TypeBoolean; Clone starts from
    ''' this and then fills in every property.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Uses omn for both ObjectModelKey and ObjectModelText, so passing "A" makes both read "A";
    ''' use the nine-argument overload when they must differ.
    ''' </summary>
    Public Sub New(omn As String, cn As String, dt As DataTypeEnum, l As String, fa As String, rt As String, d As String, v As String)
        ObjectModelKey = omn
        ObjectModelText = omn
        CollectionNodes = cn
        DataType = dt
        DataLookup = l
        FieldAccess = fa
        RelatedTable = rt
        Description = d
        Validity = v
    End Sub
#End Region
#Region "Comparable & Cloneable Implementation"
    ''' <summary>
    ''' Same as the eight-argument overload except that ObjectModelText comes from text, so the key
    ''' and the display text can differ.
    ''' </summary>
    Public Sub New(omn As String, text As String, cn As String, dt As DataTypeEnum, l As String, fa As String, rt As String, d As String, v As String)
        ObjectModelKey = omn
        ObjectModelText = text
        CollectionNodes = cn
        DataType = dt
        DataLookup = l
        FieldAccess = fa
        RelatedTable = rt
        Description = d
        Validity = v
    End Sub

    ''' <summary>
    ''' obj must be an EvvaLinObjectModelInformation, or DirectCast throws InvalidCastException. The
    ''' result is String.CompareTo on the display texts, which is culture-sensitive: it is negative
    ''' when this text sorts first, zero when the texts are equal and positive otherwise.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim comparedObject = DirectCast(obj, EvvaLinObjectModelInformation)
        Return ObjectModelText.CompareTo(comparedObject.ObjectModelText)
    End Function

#End Region

    ''' <summary>
    ''' Copies all nine properties into a fresh instance; they are strings and an enum, so the copy
    ''' shares no mutable state with the source.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim temp As New EvvaLinObjectModelInformation
        temp.ObjectModelText = ObjectModelText
        temp.ObjectModelKey = ObjectModelKey
        temp.CollectionNodes = CollectionNodes
        temp.DataType = DataType
        temp.DataLookup = DataLookup
        temp.FieldAccess = FieldAccess
        temp.RelatedTable = RelatedTable
        temp.Description = Description
        temp.Validity = Validity
        Return temp
    End Function
#End Region
End Class
