' Describes a possibility aimed at a target type and id, with product, importance, quantity, name,
' text and last-quote details. It raises change notifications through INotifyPropertyChanged.
Imports System.ComponentModel

Public Interface IManagedPossibility
    Inherits IManagedObject, INotifyPropertyChanged

    Property PossibilityId As Integer

    Property TargetType As Integer?
    Property TargetId As Integer?
    Property LastUpdate As DateTime?

    Property ProductId As Integer?
    Property Importance As Integer?
    Property Quantity As Integer?

    Property PossibilityName As String
    Property PossibilityText As String

    Property LastQuoteId As Integer?
    Property LastQuoteDate As DateTime?
    Property LastQuotePrice As Double?
    Property LastQuoteQuantity As Integer?

    Property [Product] As IManagedProduct

End Interface
