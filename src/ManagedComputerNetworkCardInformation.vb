''' <summary>
''' Wraps one computer's list of network cards and derives nullable counts from it: cards with an IP
''' address, distinct MAC addresses, and wifi and ethernet adapters matched by adapter type. Each
''' count returns Nothing while NetworkCards is Nothing, so a count stays unknown, rather than zero,
''' until a caller assigns the list. The properties carry ContextAccessFunctions attributes naming
''' the "Computers" context call "GetAllInventoryNetworkCards". The object's id and name come from
''' the owning computer. Field-map lookups go to the base class under the "NetworkCards" base name,
''' and the XML methods do nothing.
''' </summary>
Public Class ManagedComputerNetworkCardInformation
 Inherits ManagedObject
 Implements IManagedComputerNetworkCardInformation, IManagedObject

#Region "Properties"
 <UsageInformation(UsageInformationAttribute.Usage.Invisible)>
 Public Property OwnerComputer() As ManagedComputer
  Get
   Return _OwnerComputer
  End Get
  Set(Value As ManagedComputer)
   _OwnerComputer = Value
  End Set
 End Property
 Private _OwnerComputer As ManagedComputer

 ''' <summary>
 ''' Leaving NetworkCards as Nothing makes every count report Nothing until the list is set. The mc
 ''' argument must not be Nothing, because MspObjectId and MspObjectName read from it.
 ''' </summary>
 Sub New(mc As ManagedComputer)
  NetworkCards = Nothing
  Me.OwnerComputer = mc
 End Sub

 <ContextAccessFunctions("Computers", "GetAllInventoryNetworkCards", ContextAccessFunctions.ContextCallData.ManagedObjectId, "NetworkCards")>
 Public ReadOnly Property NetworkActiveCount As Integer? Implements IManagedComputerNetworkCardInformation.NetworkActiveCount
  Get

   If NetworkCards Is Nothing Then
    Return Nothing
   End If

   Dim activeCount As Integer = 0
   Using ncEnum = NetworkCards.GetEnumerator()
    While ncEnum.MoveNext()
     ' VB string comparison treats Nothing as equal to "", so a card whose address is Nothing is
     ' not counted either. For example, addresses of a real value, "" and Nothing give a count of
     ' 1.
     If (ncEnum.Current.IPAddress <> "") Then
      activeCount = activeCount + 1
     End If
    End While
   End Using

   Return activeCount
  End Get
 End Property

 <UsageInformation(UsageInformationAttribute.Usage.Invisible)>
 <ContextAccessFunctions("Computers", "GetAllInventoryNetworkCards", ContextAccessFunctions.ContextCallData.ManagedObjectId, "")>
 Public Property NetworkCards As IList(Of IManagedComputerNetworkCard) Implements IManagedComputerNetworkCardInformation.NetworkCards
  Get
   Return _NetworkCards
  End Get
  Set(ByVal value As IList(Of IManagedComputerNetworkCard))
   _NetworkCards = value
  End Set
 End Property
 Private _NetworkCards As IList(Of IManagedComputerNetworkCard)

 <ContextAccessFunctions("Computers", "GetAllInventoryNetworkCards", ContextAccessFunctions.ContextCallData.ManagedObjectId, "NetworkCards")>
 Public ReadOnly Property NetworkCount As Integer? Implements IManagedComputerNetworkCardInformation.NetworkCount
  Get
   If NetworkCards Is Nothing Then
    Return Nothing
   End If

   ' The Hashtable is used as a set of MAC strings, so cards that share a MAC count once. For
   ' example, MACs A, A, B and "" give 2.
   Dim macList As New Hashtable
   Using ncEnum = NetworkCards.GetEnumerator()
    While ncEnum.MoveNext()
     Dim thisCard As IManagedComputerNetworkCard = ncEnum.Current()
     ' The Contains check is needed because Hashtable.Add throws ArgumentException when a key is
     ' already present. Null or empty MACs are never added.
     If Not String.IsNullOrEmpty(thisCard.MAC) AndAlso Not macList.Contains(thisCard.MAC) Then
      macList.Add(thisCard.MAC, thisCard.MAC)
     End If
    End While
   End Using

   Return macList.Count
  End Get
 End Property

 <ContextAccessFunctions("Computers", "GetAllInventoryNetworkCards", ContextAccessFunctions.ContextCallData.ManagedObjectId, "NetworkCards")>
 Public ReadOnly Property NetworkWifiCount As Integer? Implements IManagedComputerNetworkCardInformation.NetworkWifiCount
  Get
   If NetworkCards Is Nothing Then
    Return Nothing
   End If

   Dim wifiCount As Integer = 0
   Using ncEnum = NetworkCards.GetEnumerator()
    While ncEnum.MoveNext()
     ' This is an exact string match on AdapterType. A card with any other type counts toward
     ' neither the wifi count nor the wired count, so the two together can be less than the number
     ' of cards.
     If (ncEnum.Current.AdapterType = "Wifi Adapter") Then
      wifiCount = wifiCount + 1
     End If
    End While
   End Using

   Return wifiCount
  End Get
 End Property

 <ContextAccessFunctions("Computers", "GetAllInventoryNetworkCards", ContextAccessFunctions.ContextCallData.ManagedObjectId, "NetworkCards")>
 Public ReadOnly Property NetworkWiredCount As Integer? Implements IManagedComputerNetworkCardInformation.NetworkWiredCount
  Get
   If NetworkCards Is Nothing Then
    Return Nothing
   End If

   Dim wiredCount As Integer = 0
   Using ncEnum = NetworkCards.GetEnumerator()
    While ncEnum.MoveNext()
     ' This uses the same exact-match rule as the wifi count, with "Ethernet Adapter" as the only
     ' value that counts.
     If (ncEnum.Current.AdapterType = "Ethernet Adapter") Then
      wiredCount = wiredCount + 1
     End If
    End While
   End Using

   Return wiredCount
  End Get
 End Property
#End Region

#Region "Methods"
 ''' <summary>
 ''' This base name is passed to every base-class field-map helper, so this type's field maps are
 ''' resolved under "NetworkCards".
 ''' </summary>
 Private Const FieldMapBase As String = "NetworkCards"

 Public Function GetValueFromFieldMap(fieldMap As String,
                                     Optional ByVal context As IContext = Nothing,
                                     Optional ByVal doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
  Return MyBase.GetValueFromFieldMapForType(fieldMap, ManagedComputerNetworkCardInformation.FieldMapBase, context, doComparerOverride)
 End Function

 Public Shadows Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
  Return MyBase.GetStaticFieldMapNamesForType(ManagedComputerNetworkCardInformation.FieldMapBase)
 End Function

 Public Shadows Function GetFieldMapInformation(fieldMap As String,
                                                dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
  Return MyBase.GetFieldMapInformationForType(fieldMap, dataContext,
                                              ManagedComputerNetworkCardInformation.FieldMapBase,
                                              Me)
 End Function

#Region "MspObject Methods"

 Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
  Get
   ' The setter discards its value, so the id always comes from the owning computer. It throws
   ' NullReferenceException if OwnerComputer is Nothing.
   Return Me.OwnerComputer.ComputerId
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
 ''' Because nothing is read or written here, the card list does not survive an XML round trip and
 ''' must be reloaded through the context.
 ''' </summary>
 Public Sub RetrieveFromXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
  'Do nothing
 End Sub

 Public Sub StoreInXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.StoreInXml
  'Do nothing.
 End Sub

#End Region
#End Region
End Class
