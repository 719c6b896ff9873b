' Chassis and motherboard identity for one computer: maker, product, version, serial, UUID, SKU,
' family, type, lock, asset tag, height units, boot states and Mb-prefixed board fields.
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient

Public Interface IManagedComputerInventoryChassis
    Inherits IManagedObject
    ''' <summary>
    ''' Holds items of this same interface type, so one chassis entry can carry a list of further
    ''' chassis entries.
    ''' </summary>
    Property Chassis As IList(Of IManagedComputerInventoryChassis)
    Property ComputerId As Integer
    Property Manufacturer As String
    Property ProductName As String
    Property Version As String
    Property SerialNumber As String
    Property Uuid As String
    Property SkuNumber As String
    Property Family As String
    Property ChassisType As String
    Property ChassisLock As Nullable(Of Integer)
    Property AssetTag As String
    Property HeightUnits As Nullable(Of Integer)
    Property SystemBootState As Nullable(Of Integer)
    Property PowerSupplyBootState As Nullable(Of Integer)
    Property ThermalBootState As Nullable(Of Integer)
    Property MbProduct As String
    Property MbSerialNumber As String
    Property MbVersion As String
    Property MbManufacturer As String
    Property DateUpdated As Nullable(Of DateTime)

End Interface
