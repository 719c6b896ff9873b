' Assigns integer codes to seven custom filter clauses by counting upward from the largest value
' of the DevExpress ClauseType enum, and converts those codes to and from menu text and plain
' names. Because every custom code lies above the enum's maximum, other code can tell a custom
' clause from a built-in one with Enum.IsDefined. Each of the three lookup functions builds a new
' dictionary on every call, so no lookup state is kept between calls.
Namespace EvvaLinXpress.Control
    Public NotInheritable Class ClauseTypeEnumHelper
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The largest numeric member of ClauseType, computed once when the class is first used.
        ''' Each custom code below is this value plus a fixed offset from 1 to 7, so if the maximum
        ''' were 30, NotBeginsWith would be 31 and NotHasRole 37.
        ''' </summary>
        Private Shared ReadOnly BaseValue As Integer = CInt(System.Linq.Enumerable.Max(System.Linq.Enumerable.Cast(Of DevExpress.Data.Filtering.Helpers.ClauseType)(System.[Enum].GetValues(GetType(DevExpress.Data.Filtering.Helpers.ClauseType)))))
        Public Shared ReadOnly Property NotBeginsWith As Integer
            Get
                Return BaseValue + 1
            End Get
        End Property
        Public Shared ReadOnly Property IsTrue As Integer
            Get
                Return BaseValue + 2
            End Get
        End Property
        Public Shared ReadOnly Property IsFalse As Integer
            Get
                Return BaseValue + 3
            End Get
        End Property
        Public Shared ReadOnly Property IsAssigned As Integer
            Get
                Return BaseValue + 4
            End Get
        End Property
        Public Shared ReadOnly Property IsNotAssigned As Integer
            Get
                Return BaseValue + 5
            End Get
        End Property
        Public Shared ReadOnly Property HasRole As Integer
            Get
                Return BaseValue + 6
            End Get
        End Property
        Public Shared ReadOnly Property NotHasRole As Integer
            Get
                Return BaseValue + 7
            End Get
        End Property

        ''' <summary>
        ''' Maps a custom code to the text shown in the clause menu, and the distinct offsets keep
        ''' the keys unique. Any code outside the seven, including built-in ClauseType values,
        ''' yields an empty string rather than an error.
        ''' </summary>
        Public Shared Function GetMenuStringByClauseType(ByVal clauseType As Integer) As String
            Dim menuStringMap = New Dictionary(Of Integer, String) From {
                 {NotBeginsWith, "Not begins with"},
                 {IsTrue, EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue)},
                 {IsFalse, EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsFalse)},
                 {IsAssigned, EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsAssigned)},
                 {IsNotAssigned, EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsNotAssigned)},
                 {HasRole, EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole)},
                 {NotHasRole, EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole)}
            }
            If menuStringMap.ContainsKey(clauseType) Then
                Return menuStringMap(clauseType)
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Inverse of GetMenuStringByClauseType, matching the text exactly and case-sensitively. If
        ''' two comparer texts came back equal, building the map would throw, because a Dictionary
        ''' initializer rejects duplicate keys. Unmatched text throws UnknownObjectException with
        ''' the text in its message.
        ''' </summary>
        Public Shared Function GetClauseTypeByMenuString(ByVal st As String) As Integer
            Dim clauseMap = New Dictionary(Of String, Integer) From {
                 {"Not begins with", ClauseTypeEnumHelper.NotBeginsWith},
                 {EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue), ClauseTypeEnumHelper.IsTrue},
                 {EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsFalse), ClauseTypeEnumHelper.IsFalse},
                 {EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsAssigned), ClauseTypeEnumHelper.IsAssigned},
                 {EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.IsNotAssigned), ClauseTypeEnumHelper.IsNotAssigned},
                 {EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.HasRole), ClauseTypeEnumHelper.HasRole},
                 {EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinObjectModelInformation.DataTypeComparersEnum.NotHasRole), ClauseTypeEnumHelper.NotHasRole}
            }
            If clauseMap.ContainsKey(st) Then
                Return clauseMap(st)
            End If
            Throw New UnknownObjectException("'{0}' does not match a custom clause type", st)
        End Function

        ''' <summary>
        ''' Maps a name to a code. The keys are the property names, except for NotBeginsWith, whose
        ''' key is its menu text "Not begins with". Unknown names throw UnknownObjectException.
        ''' </summary>
        Public Shared Function GetClauseTypeFromPropertyName(ByVal st As String) As Integer
            Dim clauseMap = New Dictionary(Of String, Integer) From {
                 {"Not begins with", ClauseTypeEnumHelper.NotBeginsWith},
                 {"IsTrue", ClauseTypeEnumHelper.IsTrue},
                 {"IsFalse", ClauseTypeEnumHelper.IsFalse},
                 {"IsAssigned", ClauseTypeEnumHelper.IsAssigned},
                 {"IsNotAssigned", ClauseTypeEnumHelper.IsNotAssigned},
                 {"HasRole", ClauseTypeEnumHelper.HasRole},
                 {"NotHasRole", ClauseTypeEnumHelper.NotHasRole}
            }
            If clauseMap.ContainsKey(st) Then
                Return clauseMap(st)
            End If
            Throw New UnknownObjectException("'{0}' does not match a custom clause type", st)
        End Function
    End Class

End Namespace
