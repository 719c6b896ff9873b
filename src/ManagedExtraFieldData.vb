' Carries one custom field's identifier, GUID, name and value as plain properties. It answers
' field-map queries by handing each request to the shared base helpers, scoped by the
' "ExtraFieldData" prefix. Its managed-object identity always reads 0 with an empty name, and its
' XML methods do nothing, so these values are only set or read through the properties themselves.
Option Explicit On

''' <summary>
''' Represents ExtraFieldData object and its values/behaviors
''' </summary>
Public Class ManagedExtraFieldData
    Inherits ManagedObject
    Implements IManagedExtraFieldData


#Region "Properties"

    Public Property ExtraFieldGuid As String Implements IManagedExtraFieldData.ExtraFieldGuid

    Public Property ExtraFieldId As Integer Implements IManagedExtraFieldData.ExtraFieldId

    ''' <summary>
    ''' Represents the name of the ExtraField value
    ''' </summary>
    Public Property ExtraFieldName As String Implements IManagedExtraFieldData.ExtraFieldName

    ''' <summary>
    ''' Represents value details for the asset other fields (custom fields).
    ''' </summary>
    Public Property ExtraFieldValue As String Implements IManagedExtraFieldData.ExtraFieldValue

#End Region

#Region " Explicitly Implemented functions "

#Region "IFieldMap Functions"

    Private Const FieldMapBase As String = "ExtraFieldData"

    ''' <summary>
    ''' Passes the caller's context and comparer flag through unchanged, adding only the
    ''' "ExtraFieldData" prefix.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

    ''' <summary>
    ''' Always reads 0 and ignores assignments, so code that keys on MspObjectId sees every instance
    ''' as the same object.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return 0
        End Get
        Set
        End Set
    End Property

    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return ""
        End Get
        Set
        End Set
    End Property

    ''' <summary>
    ''' Both XML methods have empty bodies: reading leaves every property as it was, and storing
    ''' adds nothing to the node.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
    End Sub

#End Region

End Class
