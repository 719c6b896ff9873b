''' <summary>
''' Wraps a managed computer's inventory data for field-map lookup and builds summary figures from
''' it. ManagedComputerDriveInformation and ManagedComputerMemorySlotInformation keep a
''' back-reference to their owning ManagedComputer and compute counts, sizes and speeds from a list
''' that is assigned after construction; each figure returns Nothing until that list exists. The
''' service, memory slot, printer and process classes only hold values. All six pass a per-class
''' FieldMapBase string to the inherited field-map helpers. The XML hooks are empty, so none of
''' these objects persist themselves.
''' </summary>
Public Class ManagedComputerDriveInformation
    Inherits ManagedObject
    Implements IManagedComputerDriveInformation

    ''' <summary>
    ''' Stays Nothing until Drives is first assigned, and every figure below returns Nothing while
    ''' it is Nothing; an assigned but empty list gives 0 or False instead.
    ''' </summary>
    Private _drives As List(Of IManagedComputerInventoryDrive)
    ''' <summary>
    ''' Supplies OSSystemDrive for telling system from data drives, and ComputerId and Name for
    ''' MspObjectId and MspObjectName, so those members need it to be set.
    ''' </summary>
    Private _OwnerComputer As ManagedComputer

    <UsageInformation(UsageInformationAttribute.Usage.Invisible)>
    Public Property OwnerComputer As ManagedComputer
        Get
            Return _OwnerComputer
        End Get
        Set(value As ManagedComputer)
            _OwnerComputer = value
        End Set
    End Property

    ''' <summary>
    ''' Only the owner is stored here, so Drives, and every figure derived from it, starts as
    ''' Nothing until a caller assigns the drive list.
    ''' </summary>
    Public Sub New(mc As ManagedComputer)
        OwnerComputer = mc
    End Sub

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property Count As Integer? Implements IManagedComputerDriveInformation.Count
        Get
            ' Nothing here means no drive list has been loaded, which callers can tell apart from
            ' a loaded list that has no present drives (0).
            If (Drives Is Nothing) Then
                Return Nothing
            End If
            Dim total As Integer = 0
            For Each drive In Drives
                ' Drives flagged Missing are skipped, so for three drives with one missing the
                ' result is 2; Count plus MissingCount always equals the number of list entries.
                If Not drive.Missing Then
                    total += 1
                End If
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' The amount of hard drive space that can be used for storing data.
    ''' We exclude the operating system boot drive, and any external drives.
    ''' </summary>
    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property DataSize As Long? Implements IManagedComputerDriveInformation.DataSize
        Get
            If (Drives Is Nothing) Then
                Return Nothing
            End If
            Dim total As Long = 0
            For Each drive In Drives
                If Not drive.Missing Then
                    ' Only the first character of each side is compared, so drive "D:" against an
                    ' OSSystemDrive of "C:\" gives "D" <> "C" and the drive counts as data
                    ' storage. If OSSystemDrive is empty, Left returns an empty string, no first
                    ' letter equals it, and every present internal drive is counted here.
                    If (drive.Letter.Substring(0, 1) <> Left(OwnerComputer.OSSystemDrive, 1)) Then
                        If (drive.Internal) Then
                            total += drive.Size
                        End If
                    End If
                End If
            Next
            ' Example: present internal C: of 500 (the system drive), present internal D: of 1000
            ' and present external E: of 2000 give a DataSize of 1000, a SystemSize of 500, an
            ' InternalSize of 1500 and an ExternalSize of 2000.
            Return total
        End Get
    End Property

    <UsageInformation(UsageInformationAttribute.Usage.Invisible)>
    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public Property Drives() As IList(Of IManagedComputerInventoryDrive) Implements IManagedComputerDriveInformation.Drives
        Get
            Return _drives
        End Get
        Set(value As IList(Of IManagedComputerInventoryDrive))
            ' The incoming list is copied, so later changes to the caller's list do not reach this
            ' object. Passing Nothing makes the List constructor throw, which means Drives is
            ' Nothing only before its first assignment.
            _drives = New List(Of IManagedComputerInventoryDrive)(value)
        End Set
    End Property

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property ExternalCount As Integer? Implements IManagedComputerDriveInformation.ExternalCount
        Get
            If (Drives Is Nothing) Then
                Return Nothing
            End If
            Dim total As Integer = 0
            For Each drive In Drives
                ' External means not Internal and not Missing, so one drive is counted either here
                ' or in InternalCount, but never both; missing drives appear in neither.
                If (Not drive.Internal And Not drive.Missing) Then
                    total += 1
                End If
            Next
            Return total
        End Get
    End Property


    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property ExternalSize As Long? Implements IManagedComputerDriveInformation.ExternalSize
        Get
            If (Drives Is Nothing) Then
                Return Nothing
            End If
            Dim total As Long = 0
            For Each drive In Drives
                ' Sums only the drives that ExternalCount counts, so an external drive flagged
                ' Missing adds neither to the count nor to the size.
                If (Not drive.Internal And Not drive.Missing) Then
                    total += drive.Size
                End If
            Next
            Return total
        End Get
    End Property

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property InternalCount As Integer? Implements IManagedComputerDriveInformation.InternalCount
        Get
            If (Drives Is Nothing) Then
                Return Nothing
            End If
            Dim total As Integer = 0
            For Each drive In Drives
                ' Internal drives are counted whether or not they hold the system drive letter,
                ' unlike the DataSize and SystemSize splits.
                If (drive.Internal And Not drive.Missing) Then
                    total += 1
                End If
            Next
            Return total
        End Get
    End Property

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property InternalSize As Long? Implements IManagedComputerDriveInformation.InternalSize
        Get
            If (Drives Is Nothing) Then
                Return Nothing
            End If
            Dim total As Long = 0
            For Each drive In Drives
                ' The letter test in DataSize and SystemSize splits this same set of present
                ' internal drives in two, so InternalSize always equals DataSize plus SystemSize.
                If (drive.Internal And Not drive.Missing) Then
                    total += drive.Size
                End If
            Next
            Return total
        End Get
    End Property

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property MissingCount As Integer? Implements IManagedComputerDriveInformation.MissingCount
        Get
            If (Drives Is Nothing) Then
                Return Nothing
            End If
            Dim total As Integer = 0
            For Each drive In Drives
                ' Missing drives are counted whether internal or external, since only the Missing
                ' flag is tested.
                If (drive.Missing) Then
                    total += 1
                End If
            Next
            Return total
        End Get
    End Property

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property OpticalCount As Integer? Implements IManagedComputerDriveInformation.OpticalCount
        Get
            If (Drives Is Nothing) Then
                Return Nothing
            End If
            Dim total As Integer = 0
            For Each drive In Drives
                ' Only drives that are not flagged Missing are considered here, as in the
                ' other figures except MissingCount.
                If Not drive.Missing Then
                    ' Only these two FileSystem values mark a present drive as optical; Internal
                    ' is not checked, so an external optical drive is counted too.
                    If ((drive.FileSystem = "CDFS") OrElse (drive.FileSystem = "DVDFS")) Then
                        total += 1
                    End If
                End If
            Next
            Return total
        End Get
    End Property

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property SystemSize As Long? Implements IManagedComputerDriveInformation.SystemSize
        Get
            If (Drives Is Nothing) Then
                Return Nothing
            End If
            Dim total As Long = 0
            For Each drive In Drives
                If Not drive.Missing Then
                    ' This is the reverse of the DataSize letter test. Every present internal
                    ' drive whose first letter matches is added, so if more than one entry shares
                    ' that letter, all of their sizes are summed.
                    If drive.Letter.Substring(0, 1) = Left(OwnerComputer.OSSystemDrive, 1) Then
                        If (drive.Internal) Then
                            total += drive.Size
                        End If
                    End If
                End If
            Next
            Return total
        End Get
    End Property

    <ContextAccessFunctions(
     "Computers",
     "GetAllInventoryDrives", ContextAccessFunctions.ContextCallData.ManagedObjectId, "Drives"
    )>
    Public ReadOnly Property IsSystemDriveSSD As Boolean? Implements IManagedComputerDriveInformation.IsSystemDriveSSD
        Get
            ' Returns True at the first present drive that matches the system letter and is
            ' flagged SSD. False therefore covers two cases: a non-SSD system drive, or no present
            ' drive that matches the system letter.
            If Drives Is Nothing Then Return Nothing
            For Each drive In Drives
                If Not drive.Missing Then
                    If drive.Letter.Substring(0, 1) = Left(OwnerComputer.OSSystemDrive, 1) Then
                        If (drive.SSD) Then
                            Return True
                        End If
                    End If
                End If
            Next
            Return False
        End Get
    End Property


#Region " Implement IManagedObject "

    Public Function GetValueFromFieldMap(
        ByVal fieldMap As String,
        Optional ByVal context As IContext = Nothing,
        Optional ByVal doComparerOverride As Boolean = False
    ) As Object Implements IManagedObject.GetValueFromFieldMap

        ' Passes this class's FieldMapBase to the inherited helper along with the caller's
        ' arguments. The three field-map members in every class here follow this same pattern and
        ' differ only in that constant.
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames

        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, ByVal dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation

        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

    ''' <summary>
    ''' This string is the only per-class input the three inherited field-map helpers receive, so
    ''' changing it changes which field-map names this type works with.
    ''' </summary>
    Private Const FieldMapBase As String = "Drives"

#End Region
#Region " Implement IContextAware "
    ''' <summary>
    ''' The getter reads the owner's ComputerId and the setter discards its value, so assignments
    ''' have no effect; reading it with no owner set throws a NullReferenceException.
    ''' </summary>
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            Return OwnerComputer.ComputerId
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return OwnerComputer.Name
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Left empty, so nothing is read from or written to XML, and drive data reaches this object
    ''' only through the Drives setter.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
    End Sub
#End Region

End Class

''' <summary>
''' Holds the values of one service entry as auto-properties with no owner link, which is why its
''' MspObjectId and MspObjectName return fixed values.
''' </summary>
Public Class ManagedComputerService
    Inherits ManagedObject
    Implements IManagedComputerInventoryService

    Public Property DateUpdated As Date? Implements IManagedComputerInventoryService.DateUpdated
    Public Property Display As String Implements IManagedComputerInventoryService.Display
    Public Property Driver As Integer Implements IManagedComputerInventoryService.Driver
    Public Property Name As String Implements IManagedComputerInventoryService.Name
    Public Property PathName As String Implements IManagedComputerInventoryService.PathName
    Public Property ServiceType As String Implements IManagedComputerInventoryService.ServiceType
    Public Property Startup As String Implements IManagedComputerInventoryService.Startup
    Public Property State As String Implements IManagedComputerInventoryService.State
    Public Property UserName As String Implements IManagedComputerInventoryService.UserName

#Region " Implement IManagedObject "

    Public Function GetValueFromFieldMap(
        ByVal fieldMap As String,
        Optional ByVal context As IContext = Nothing,
        Optional ByVal doComparerOverride As Boolean = False
    ) As Object Implements IManagedObject.GetValueFromFieldMap

        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames

        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, ByVal dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation

        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

    Private Const FieldMapBase As String = "Service"

#End Region
#Region " Implement IContextAware "
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            ' Fixed at 0, with an empty name below, because this class keeps no owner to take an
            ' identity from; assignments to either property are discarded.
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
    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
    End Sub
#End Region

End Class

''' <summary>
''' Holds one memory slot's values. ComputerId is stored here, but MspObjectId does not use it and
''' still returns 0.
''' </summary>
Public Class ManagedComputerMemorySlot
    Inherits ManagedObject
    Implements IManagedComputerInventoryMemorySlot

    Public Property AssetTag As String Implements IManagedComputerInventoryMemorySlot.AssetTag
    Public Property Bank As String Implements IManagedComputerInventoryMemorySlot.Bank
    Public Property ComputerId As Integer Implements IManagedComputerInventoryMemorySlot.ComputerId
    Public Property DataWidth As Integer? Implements IManagedComputerInventoryMemorySlot.DataWidth
    Public Property DateUpdated As Date? Implements IManagedComputerInventoryMemorySlot.DateUpdated
    Public Property FormFactor As Integer? Implements IManagedComputerInventoryMemorySlot.FormFactor
    Public Property Manufacturer As String Implements IManagedComputerInventoryMemorySlot.Manufacturer
    Public Property MemoryType As Integer? Implements IManagedComputerInventoryMemorySlot.MemoryType
    Public Property Name As String Implements IManagedComputerInventoryMemorySlot.Name
    Public Property PartNumber As String Implements IManagedComputerInventoryMemorySlot.PartNumber
    Public Property SerialNumber As String Implements IManagedComputerInventoryMemorySlot.SerialNumber
    ''' <summary>
    ''' Nullable: MemorySlotsUsed counts only the slots whose Size is greater than 0, so a Nothing
    ''' or zero size marks the slot as empty.
    ''' </summary>
    Public Property Size As Integer? Implements IManagedComputerInventoryMemorySlot.Size
    Public Property SlotHande As Integer Implements IManagedComputerInventoryMemorySlot.SlotHande
    ''' <summary>
    ''' Nullable: the speed figures in ManagedComputerMemorySlotInformation skip Nothing values,
    ''' because a comparison with Nothing is treated as False by If.
    ''' </summary>
    Public Property Speed As Integer? Implements IManagedComputerInventoryMemorySlot.Speed
    Public Property TotalWidth As Integer? Implements IManagedComputerInventoryMemorySlot.TotalWidth

#Region " Implement IManagedObject "

    Public Function GetValueFromFieldMap(
        ByVal fieldMap As String,
        Optional ByVal context As IContext = Nothing,
        Optional ByVal doComparerOverride As Boolean = False
    ) As Object Implements IManagedObject.GetValueFromFieldMap

        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames

        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, ByVal dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation

        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

    Private Const FieldMapBase As String = "MemorySlot"

#End Region
#Region " Implement IContextAware "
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
    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
    End Sub
#End Region

End Class

''' <summary>
''' Holds one printer entry's values with no owner link; PaperTypes is not initialised and stays
''' Nothing until it is assigned.
''' </summary>
Public Class ManagedComputerPrinter
    Inherits ManagedObject
    Implements IManagedComputerInventoryPrinter

    Public Property Attributes As Long? Implements IManagedComputerInventoryPrinter.Attributes
    Public Property Name As String Implements IManagedComputerInventoryPrinter.Name
    Public Property PaperTypes As List(Of String) Implements IManagedComputerInventoryPrinter.PaperTypes
    Public Property PortName As String Implements IManagedComputerInventoryPrinter.PortName
    Public Property Resolution As String Implements IManagedComputerInventoryPrinter.Resolution
    Public Property ShareName As String Implements IManagedComputerInventoryPrinter.ShareName

#Region " Implement IManagedObject "

    Public Function GetValueFromFieldMap(
        ByVal fieldMap As String,
        Optional ByVal context As IContext = Nothing,
        Optional ByVal doComparerOverride As Boolean = False
    ) As Object Implements IManagedObject.GetValueFromFieldMap

        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames

        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, ByVal dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation

        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

    Private Const FieldMapBase As String = "Printer"

#End Region
#Region " Implement IContextAware "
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
    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
    End Sub
#End Region

End Class

''' <summary>
''' Holds one process entry's values with no owner link; Modules is not initialised and stays
''' Nothing until it is assigned.
''' </summary>
Public Class ManagedComputerProcess
    Inherits ManagedObject
    Implements IManagedComputerInventoryProcess

    Public Property Args As String Implements IManagedComputerInventoryProcess.Args
    Public Property CpuTime As Integer? Implements IManagedComputerInventoryProcess.CpuTime
    Public Property MemSize As Long? Implements IManagedComputerInventoryProcess.MemSize
    Public Property Modules As List(Of String) Implements IManagedComputerInventoryProcess.Modules
    Public Property Name As String Implements IManagedComputerInventoryProcess.Name
    Public Property Priority As Integer? Implements IManagedComputerInventoryProcess.Priority
    Public Property ProcId As Integer? Implements IManagedComputerInventoryProcess.ProcId
    Public Property ProcPath As String Implements IManagedComputerInventoryProcess.ProcPath

#Region " Implement IManagedObject "

    Public Function GetValueFromFieldMap(
        ByVal fieldMap As String,
        Optional ByVal context As IContext = Nothing,
        Optional ByVal doComparerOverride As Boolean = False
    ) As Object Implements IManagedObject.GetValueFromFieldMap

        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames

        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, ByVal dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation

        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

    Private Const FieldMapBase As String = "Process"

#End Region
#Region " Implement IContextAware "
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
    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
    End Sub
#End Region

End Class

''' <summary>
''' Builds memory slot figures for one owning computer from a slot list that is assigned after
''' construction, and takes its identity from that owner.
''' </summary>
Public Class ManagedComputerMemorySlotInformation
    Inherits ManagedObject
    Implements IManagedComputerMemorySlotInformation

    Private _OwnerComputer As ManagedComputer

    Public Sub New(mc As ManagedComputer)
        ' Sets the slot list to Nothing explicitly, so each figure below returns Nothing until a
        ' list is assigned.
        MemorySlots = Nothing
        OwnerComputer = mc
    End Sub

    <UsageInformation(UsageInformationAttribute.Usage.Invisible)>
    Public Property OwnerComputer As ManagedComputer
        Get
            Return _OwnerComputer
        End Get
        Set(value As ManagedComputer)
            _OwnerComputer = value
        End Set
    End Property

    <UsageInformation(UsageInformationAttribute.Usage.Invisible)>
    <ContextAccessFunctions(
      "Computers",
      "GetAllInventoryMemorySlots", ContextAccessFunctions.ContextCallData.ManagedObjectId, ""
    )>
    Public Property MemorySlots As IList(Of IManagedComputerInventoryMemorySlot) Implements IManagedComputerMemorySlotInformation.MemorySlots

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryMemorySlots", ContextAccessFunctions.ContextCallData.ManagedObjectId, "MemorySlots"
    )>
    Public ReadOnly Property MemorySlotsUsed As Integer? Implements IManagedComputerMemorySlotInformation.MemorySlotsUsed
        Get
            If (MemorySlots Is Nothing) Then
                Return Nothing
            End If
            Dim total As Integer = 0
            For Each slot In MemorySlots
                ' A Nothing Size compares as Nothing, which If treats as False. Sizes {8192, 0,
                ' Nothing, 8192} therefore give 2.
                If slot.Size > 0 Then
                    total += 1
                End If
            Next
            Return total
        End Get
    End Property

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryMemorySlots", ContextAccessFunctions.ContextCallData.ManagedObjectId, "MemorySlots"
    )>
    Public ReadOnly Property MemorySpeedMax As Long? Implements IManagedComputerMemorySlotInformation.MemorySpeedMax
        Get
            If (MemorySlots Is Nothing) Then
                Return Nothing
            End If
            ' Seeded at -1, so an empty list, or one where every Speed is Nothing, returns -1
            ' rather than Nothing. Speeds {2400, Nothing, 3200} give 3200.
            Dim maxSpeed As Long = -1
            For Each slot In MemorySlots
                If slot.Speed > maxSpeed Then
                    maxSpeed = slot.Speed
                End If
            Next
            Return maxSpeed
        End Get
    End Property

    <ContextAccessFunctions(
       "Computers",
       "GetAllInventoryMemorySlots", ContextAccessFunctions.ContextCallData.ManagedObjectId, "MemorySlots"
    )>
    Public ReadOnly Property MemorySpeedMin As Long? Implements IManagedComputerMemorySlotInformation.MemorySpeedMin
        Get
            If (MemorySlots Is Nothing) Then
                Return Nothing
            End If
            Dim minSpeed As Long = -1
            For Each slot In MemorySlots
                ' Only positive speeds take part, and the first one replaces the -1 seed. Speeds
                ' {0, 2666, 2400} give 2400; a list with no positive speed returns -1.
                If slot.Speed > 0 Then
                    If minSpeed = -1 Then
                        minSpeed = slot.Speed
                    Else
                        If (slot.Speed < minSpeed) Then
                            minSpeed = slot.Speed
                        End If
                    End If
                End If
            Next
            Return minSpeed
        End Get
    End Property

#Region " Implement IManagedObject "

    Public Function GetValueFromFieldMap(
        ByVal fieldMap As String,
        Optional ByVal context As IContext = Nothing,
        Optional ByVal doComparerOverride As Boolean = False
    ) As Object Implements IManagedObject.GetValueFromFieldMap

        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames

        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    Public Function GetFieldMapInformation(fieldMap As String, ByVal dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation

        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function

    Private Const FieldMapBase As String = "MemorySlots"

#End Region
#Region " Implement IContextAware "
    Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
        Get
            ' Reads the owner's ComputerId and discards any assigned value, so an owner must be
            ' set before this is read.
            Return OwnerComputer.ComputerId
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public Property MspObjectName As String Implements IManagedObject.MspObjectName
        Get
            Return OwnerComputer.Name
        End Get
        Set(value As String)
        End Set
    End Property

    Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
    End Sub

    Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
    End Sub
#End Region

End Class
