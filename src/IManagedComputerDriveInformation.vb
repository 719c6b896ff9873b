' Holds a computer's drives plus read-only, nullable totals. These include overall, internal and
' external counts and sizes, missing and optical counts, a data size and a system size, and
' whether the system drive is an SSD.
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient

Public Interface IManagedComputerDriveInformation
    Inherits IManagedObject
    Property Drives As IList(Of IManagedComputerInventoryDrive)
    ReadOnly Property Count As Integer?
    ReadOnly Property DataSize As Long?
    ReadOnly Property ExternalCount As Integer?
    ReadOnly Property ExternalSize As Long?
    ReadOnly Property InternalCount As Integer?
    ReadOnly Property InternalSize As Long?
    ReadOnly Property MissingCount As Integer?
    ReadOnly Property OpticalCount As Integer?
    ReadOnly Property SystemSize As Long?
    ReadOnly Property IsSystemDriveSSD As Boolean?

End Interface
