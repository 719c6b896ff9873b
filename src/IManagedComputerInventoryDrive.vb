' One drive of a computer: ids, letter, Integer Size and Free, file system, model, SMART status,
' volume name, backup flag, and Missing, SSD and Internal switches.
Imports System
Imports System.Data.SqlClient

Public Interface IManagedComputerInventoryDrive
    Inherits IManagedObject
    Property DriveID As Integer
    Property ComputerID As Integer
    Property Letter As String
    Property Size As Integer
    Property Free As Integer
    Property FileSystem As String
    Property Model As String
    Property SmartStatus As String
    Property Missing As Boolean
    Property Last_Date As DateTime
    Property VolumeName As String
    Property BackupFlag As Integer
    Property SSD As Boolean
    Property Internal As Boolean

End Interface
