' Holds one detected role as a plain data object within the managed-object framework. The three
' field-map methods pass the constant "DetectedRole" to base-class helpers, which do all the
' lookup work for this type. MspObjectId and MspObjectName are aliases over RoleId and RoleName,
' so generic framework code and role-specific code read and write the same two backing fields. The
' remaining role properties are simple stored values.
Imports System.Xml

Public Class ManagedDetectedRole
    Inherits ManagedObject
    Implements IManagedObject, IManagedDetectedRole

#Region "Member Variables"
    ''' <summary>
    ''' This is the type key passed to each of the three base field-map helpers below. Changing it
    ''' changes which field-map entries this class resolves.
    ''' </summary>
    Private Const FieldMapBase As String = "DetectedRole"
#End Region

#Region "Field Map Information"
    ''' <summary>
    ''' The field map, context and comparer flag are passed through unchanged with the type key
    ''' added. The result comes entirely from the base helper.
    ''' </summary>
    Public Overloads Function GetValueFromFieldMap(ByVal fieldMap As String, _
                                                   Optional ByVal context As IContext = Nothing, _
                                                   Optional ByVal doComparerOverride As Boolean = False) As Object _
        Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Overloads Function GetStaticFieldMapNames() As System.Collections.Generic.List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        ' Returns whatever list the base helper builds for the "DetectedRole" key.
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Overloads Function GetFieldMapInformation(ByVal fieldMap As String, ByVal dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        ' Passes Me as well as the key, so the helper receives this instance along with the field
        ' map and context.
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function
#End Region

#Region "Base Object Details"

    ''' <summary>
    ''' Standard ID field for the object
    ''' </summary>
    Public Property MspObjectId() As Integer Implements IManagedObject.MspObjectId
        Get
            ' Goes through RoleId, so both properties share _RoleId. Setting MspObjectId to 5
            ' makes RoleId read 5, and the reverse also holds.
            Return RoleId
        End Get
        Set(value As Integer)
            RoleId = value
        End Set
    End Property

    ''' <summary>
    ''' Standard Name field for the object
    ''' </summary>
    Public Property MspObjectName() As String Implements IManagedObject.MspObjectName
        Get
            ' Aliases RoleName in the same way, so a name written through either property is read
            ' back by the other.
            Return RoleName
        End Get
        Set(value As String)
            RoleName = value
        End Set
    End Property

    ''' <summary>
    ''' Expected to populate object members using information pulled from the provided Node argument
    ''' </summary>
    Public Sub RetrieveFromXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml
    End Sub

    ''' <summary>
    ''' Expected to store object members as a series of attributes under the provided node
    ''' </summary>
    Public Sub StoreInXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.StoreInXml
    End Sub
#End Region

    ''' <summary>
    ''' Defaults to 0 until a value is assigned through RoleId or MspObjectId.
    ''' </summary>
    Private _RoleId As Integer
    Public Property RoleId() As Integer Implements IManagedDetectedRole.RoleId
        Get
            Return _RoleId
        End Get
        Set(value As Integer)
            _RoleId = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until assigned, so MspObjectName also returns Nothing for a new instance.
    ''' </summary>
    Private _RoleName As String
    Public Property RoleName() As String Implements IManagedDetectedRole.RoleName
        Get
            Return _RoleName
        End Get
        Set(value As String)
            _RoleName = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a plain string with no format check, like the other string fields below, and
    ''' Nothing until set.
    ''' </summary>
    Private _RoleGuid As String
    Public Property RoleGuid() As String Implements IManagedDetectedRole.RoleGuid
        Get
            Return _RoleGuid
        End Get
        Set(value As String)
            _RoleGuid = value
        End Set
    End Property

    Private _RoleDescription As String
    Public Property RoleDescription() As String Implements IManagedDetectedRole.RoleDescription
        Get
            Return _RoleDescription
        End Get
        Set(value As String)
            _RoleDescription = value
        End Set
    End Property

    Private _RoleType As String
    Public Property RoleType() As String Implements IManagedDetectedRole.RoleType
        Get
            Return _RoleType
        End Get
        Set(value As String)
            _RoleType = value
        End Set
    End Property

    Private _RoleSubType As String
    Public Property RoleSubType() As String Implements IManagedDetectedRole.RoleSubType
        Get
            Return _RoleSubType
        End Get
        Set(value As String)
            _RoleSubType = value
        End Set
    End Property

    ''' <summary>
    ''' Kept exactly as assigned, with no validation or transformation, as is ProductKey.
    ''' </summary>
    Private _SerialKey As String
    Public Property SerialKey() As String Implements IManagedDetectedRole.SerialKey
        Get
            Return _SerialKey
        End Get
        Set(value As String)
            _SerialKey = value
        End Set
    End Property

    Private _ProductKey As String
    Public Property ProductKey() As String Implements IManagedDetectedRole.ProductKey
        Get
            Return _ProductKey
        End Get
        Set(value As String)
            _ProductKey = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False until explicitly set.
    ''' </summary>
    Private _IsManuallyAssigned As Boolean
    Public Property IsManuallyAssigned() As Boolean Implements IManagedDetectedRole.IsManuallyAssigned
        Get
            Return _IsManuallyAssigned
        End Get
        Set(value As Boolean)
            _IsManuallyAssigned = value
        End Set
    End Property

End Class
