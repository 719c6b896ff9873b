' Holds a computer's DNS inventory (host name, suffix and ordered search servers) behind
' IManagedComputerInventoryDns and exposes it to the field-map helpers under the "DNS" base name.
' Properties read and write their fields directly. The field-map calls forward to the inherited
' ForType helpers with FieldMapBase, and the persistence members return constants.
Imports Interfaces

Public Class ManagedComputerDns
	Inherits ManagedObject
	Implements IManagedComputerInventoryDns

#Region "Class Data"

	Private _hostname As String = Nothing
	''' <summary>
	''' Stays Nothing until assigned. The list keeps the order the caller gave, since nothing here
	''' sorts it or removes duplicates.
	''' </summary>
	Private _searchServerOrder As List(Of String) = Nothing
	Private _suffix As String = Nothing

	Private Const FieldMapBase As String = "DNS"

#End Region

#Region "Class Properites"

	Public Property Hostname As String Implements IManagedComputerInventoryDns.Hostname
		Get
			Return _hostname
		End Get
		Set
			_hostname = Value
		End Set
	End Property

	''' <summary>
	''' The getter hands out the stored List itself, so a caller that adds or removes servers also
	''' changes this object's order.
	''' </summary>
	Public Property SearchServerOrder As List(Of String) Implements IManagedComputerInventoryDns.SearchServerOrder
		Get
			Return _searchServerOrder
		End Get
		Set
			_searchServerOrder = Value
		End Set
	End Property

	Public Property Suffix As String Implements IManagedComputerInventoryDns.Suffix
		Get
			Return _suffix
		End Get
		Set
			_suffix = Value
		End Set
	End Property


#End Region

#Region "Field Maps"
	Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
		Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
	End Function

	Public Function GetStaticFieldMapNames() As System.Collections.Generic.List(Of String) Implements IManagedObject.GetStaticFieldMapNames
		Return GetStaticFieldMapNamesForType(FieldMapBase)
	End Function

	Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
		Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
	End Function

#End Region

#Region "Manged Object Persistence"
	''' <summary>
	''' Fixed at 0, and setting it has no effect.
	''' </summary>
	Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
		Get
			Return 0
		End Get
		Set(value As Integer)
		End Set
	End Property

	Public Property MspObjectName As String Implements IManagedObject.MspObjectName
		Get
			Return ""
		End Get
		Set(value As String)
		End Set
	End Property

	Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
		'NOP
	End Sub

	Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
		'NOP
	End Sub
#End Region
End Class
