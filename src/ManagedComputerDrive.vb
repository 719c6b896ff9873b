' Holds one inventoried drive of a managed computer and exposes it to the field-map system. Its
' properties carry the owning ComputerID and DriveID, capacity and free space, file system, model,
' SMART status, volume name, presence and type flags. The three field-map functions pass each
' lookup to inherited ManagedObject helpers with the fixed base "Drive". The MSP id and name
' members keep no state, and the XML members do nothing.
Imports Interfaces
Imports Interfaces.ManagedStructure

#Region "Managed Computer Implementation"

Public Class ManagedComputerDrive
    Inherits ManagedObject
    Implements IManagedComputerInventoryDrive

    Public Property ComputerID As Integer Implements IManagedComputerInventoryDrive.ComputerID
    Public Property DriveID As Integer Implements IManagedComputerInventoryDrive.DriveID

    Public Property Letter As String Implements IManagedComputerInventoryDrive.Letter
    Public Property Size As Integer Implements IManagedComputerInventoryDrive.Size
    Public Property Free As Integer Implements IManagedComputerInventoryDrive.Free
    Public Property FileSystem As String Implements IManagedComputerInventoryDrive.FileSystem
    Public Property Model As String Implements IManagedComputerInventoryDrive.Model
    Public Property SmartStatus As String Implements IManagedComputerInventoryDrive.SmartStatus

    Public Property Missing As Boolean Implements IManagedComputerInventoryDrive.Missing
    Public Property Last_Date As Date Implements IManagedComputerInventoryDrive.Last_Date
    Public Property VolumeName As String Implements IManagedComputerInventoryDrive.VolumeName
    Public Property BackupFlag As Integer Implements IManagedComputerInventoryDrive.BackupFlag


    <Display("IsSSD")>
    Public Property SSD As Boolean Implements IManagedComputerInventoryDrive.SSD
    Public Property Internal As Boolean Implements IManagedComputerInventoryDrive.Internal

#Region "Interface Functions"

    ''' <summary>
    ''' Prefix handed to every inherited field-map helper, so all three interface functions resolve
    ''' names against the Drive map; changing it points this class at another map.
    ''' </summary>
    Const FieldMapBase As String = "Drive"

    Public Overloads Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object _
           Implements IManagedObject.GetValueFromFieldMap

        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

#End Region

#Region "Unimplemented Interface Properties"

    ''' <summary>
    ''' The getter returns 0 and the setter discards its value, so nothing assigned here is kept.
    ''' </summary>
    Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return 0
        End Get
        Set(value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Reads give an empty string and assignments are discarded, the same way as MspObjectId.
    ''' </summary>
    Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

#End Region

    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml

    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml

    End Sub

End Class

#End Region
