' Looks up attributes on an enum value by reflection: it finds the field named by value.ToString()
' and reads the first matching attribute. A value that names no field, such as an undefined
' number, makes GetField return Nothing and the call then fails.
Imports System.ComponentModel


Public Module AttributeHelpers
    Public Function GetDisplayTextAttribute(Of T)(value As T) As String
        Dim attribute As DisplayTextAttribute() = TryCast(value.[GetType]().GetField(value.ToString()).GetCustomAttributes(GetType(DisplayTextAttribute), True), DisplayTextAttribute())
        ' A missing attribute yields "" rather than Nothing.
        If attribute Is Nothing OrElse attribute.Length = 0 Then
            Return ""
        End If
        Return attribute(0).DisplayText
    End Function

    Public Function GetDescriptionAttribute(Of T)(value As T) As String
        Dim attribute As DescriptionAttribute() = TryCast(value.[GetType]().GetField(value.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), True), DescriptionAttribute())
        If attribute Is Nothing OrElse attribute.Length = 0 Then
            Return ""
        End If
        Return attribute(0).Description
    End Function

    ''' <summary>
    ''' Without a LocalizationAttribute, returns the member name wrapped in percent signs, e.g.
    ''' "%Open%". Otherwise it passes the attribute's category and key to the service.
    ''' </summary>
    Public Function GetLocalizationByAttribute(Of T)(value As T, ByRef localizationService As EvvaLin.Interfaces.Localization.ILocalizationService) As String
        Dim attribute As LocalizationAttribute() = TryCast(value.GetType().GetField(value.ToString()).GetCustomAttributes(GetType(LocalizationAttribute), True), LocalizationAttribute())
        If attribute Is Nothing OrElse attribute.Length = 0 Then
            Return String.Format("%{0}%", value.ToString())
        End If

        Return localizationService.GetString(attribute(0).LocalizationCategory, attribute(0).LocalizationKey, True)
    End Function
End Module
