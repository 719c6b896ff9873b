' A computer's device list, each entry with PNP id, type, driver details, manufacturer and update
' date, plus a read-only, nullable monitor count.
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient

Public Interface IManagedComputerDeviceInformation
    Inherits IManagedObject
    Property Devices As IList(Of IManagedComptuerDevice)
    ReadOnly Property MonitorCount As Integer?
End Interface


Public Interface IManagedComptuerDevice
    Inherits IManagedObject
    Property PNPDeviceId As String
    Property Name As String
    Property DeviceType As String
    Property DriverVersion As String
    ''' <summary>
    ''' DriverDate and DateUpdated are plain DateTimes, so each device always carries a value for
    ''' them.
    ''' </summary>
    Property DriverDate As DateTime
    Property DriverName As String
    Property DriverFile As String
    Property Manufacturer As String
    Property DateUpdated As DateTime
End Interface
