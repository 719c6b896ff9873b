' Pairs a localization category with a key, at most once per target. GetLocalizationByAttribute
' passes both to a localization service and falls back to a percent-wrapped name when this
' attribute is absent.
Imports System.ComponentModel

<AttributeUsage(AttributeTargets.All, AllowMultiple:=False)>
Public Class LocalizationAttribute
    Inherits Attribute

    Private ReadOnly _localizationCategory As String
    Private ReadOnly _localizationKey As String

    Public Sub New(localizationCategory As String, localizationKey As String)
        _localizationCategory = localizationCategory
        _localizationKey = localizationKey
    End Sub

    Public Overridable ReadOnly Property LocalizationKey() As String
        Get
            Return _localizationKey
        End Get
    End Property

    Public Overridable ReadOnly Property LocalizationCategory() As String
        Get
            Return _localizationCategory
        End Get
    End Property
End Class
