''' <summary>
''' Represents a user class with an id, a name, a BigInteger permission mask, and per-plugin
''' permissions keyed by Guid. The mask is also exposed as two unsigned 64-bit halves, cut from
''' BigInteger's little-endian byte array. The id and name double as MspObjectId and MspObjectName.
''' Together with the mask, they are the only values the XML methods read and write, so plugin
''' permissions do not survive an XML round trip. Field-map calls go to the base class under
''' "UserClass", and ToString shows the name.
''' </summary>
Public Class ManagedUserClass
 Inherits ManagedObject
 Implements IManagedUserClass

#Region "Properties"
 Public Property UserClassID As Integer Implements IManagedUserClass.UserClassID
 Public Property UserClassName As String Implements IManagedUserClass.UserClassName
 Public Property UserClassPermission As Numerics.BigInteger Implements IManagedUserClass.UserClassPermission
 Public Property UserClassPluginPermission As Dictionary(Of Guid, Long) Implements IManagedUserClass.UserClassPluginPermission
  Get
   Return _UserClassPluginPermssion
  End Get
  Set(value As Dictionary(Of Guid, Long))
   _UserClassPluginPermssion = value
  End Set
 End Property
 Private _UserClassPluginPermssion As Dictionary(Of Guid, Long)
 ''' <summary>
 ''' Returns the high 64 bits of the permission.
 ''' </summary>
 ''' <returns></returns>
 Public ReadOnly Property UserClassPermissionHigh As UInt64 Implements IManagedUserClass.UserClassPermissionHigh
  Get
   Dim Result As UInt64
   ' ToByteArray is little-endian and no longer than needed, so 8 bytes or fewer means there is
   ' nothing in the high part. For example, 2^64 gives eight zero bytes followed by 01, and a high
   ' value of 1.
   If UserClassPermission.ToByteArray.Length < 9 Then Result = 0 : Return Result
   Dim ByteArray(7) As Byte
   Dim index As Integer = 0
   ' Bytes 8 to 15 are copied into the result. A shorter array leaves the remaining bytes zero,
   ' and bytes past 15 (bits above 127) are ignored. For example, 2^63 needs an extra zero sign
   ' byte, so it has 9 bytes and a high value of 0.
   For Each b As Byte In UserClassPermission.ToByteArray
    If index > 15 Then Exit For
    If index > 7 Then
     ByteArray(index - 8) = b
    End If
    index = index + 1
   Next
   Result = BitConverter.ToUInt64(ByteArray, 0)
   Return Result
  End Get
 End Property
 ''' <summary>
 ''' Returns the low 64 bits of the permission.
 ''' </summary>
 ''' <returns></returns>
 Public ReadOnly Property UserClassPermissionLow As UInt64 Implements IManagedUserClass.UserClassPermissionLow
  Get
   Dim Result As UInt64
   Dim ByteArray(7) As Byte
   Dim index As Integer = 0
   ' Up to the first eight bytes are copied, and the rest stay zero. For example, 255 gives the
   ' bytes FF, 00, so Low is 255.
   For Each b As Byte In UserClassPermission.ToByteArray
    If index > 7 Then Exit For
    ByteArray(index) = b
    index = index + 1
   Next
   Result = BitConverter.ToUInt64(ByteArray, 0)
   Return Result
  End Get
 End Property

#Region "IManagedObject"
 Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
  Get
   Return UserClassID
  End Get
  Set(value As Integer)
   UserClassID = value
  End Set
 End Property

 Public Property MspObjectName As String Implements IManagedObject.MspObjectName
  Get
   Return UserClassName
  End Get
  Set(value As String)
   UserClassName = value
  End Set
 End Property
#End Region

#End Region

#Region "Methods"
 Private Const FieldMapBase As String = "UserClass"
#Region "IManagedObject"
 Public Sub RetrieveFromXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.RetrieveFromXml
  Dim XmlNode As Xml.XmlNode = argXmlNode.FirstChild
  Do Until XmlNode Is Nothing
   ' Children may appear in any order, and unknown names are skipped. Any value without a matching
   ' child keeps its current value. UserClassID relies on implicit String-to-Integer conversion,
   ' which throws if the text is not numeric.
   If XmlNode.Name = "UserClassID" Then UserClassID = XmlNode.InnerText
   If XmlNode.Name = "UserClassName" Then UserClassName = XmlNode.InnerText
   ' BigInteger.Parse throws FormatException if the element text is not an integer.
   If XmlNode.Name = "UserClassPermission" Then UserClassPermission = Numerics.BigInteger.Parse(XmlNode.InnerText)
   XmlNode = XmlNode.NextSibling
  Loop
 End Sub

 Public Sub StoreInXml(argXmlNode As Xml.XmlNode) Implements IManagedObject.StoreInXml
  ' These are the same three element names that RetrieveFromXml reads back.
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "UserClassID", UserClassID)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "UserClassName", UserClassName)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, "UserClassPermission", UserClassPermission)
 End Sub

 Public Shadows Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
  Return MyBase.GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
 End Function
#End Region

#Region "IFieldMapOrgainzer"
 Public Shadows Function GetStaticFieldMapNames() As System.Collections.Generic.List(Of String) Implements IManagedObject.GetStaticFieldMapNames
  Return MyBase.GetStaticFieldMapNamesForType(FieldMapBase)
 End Function

 Public Function GetValueFromFieldMap(fieldMap As String, Optional ByVal context As IContext = Nothing, Optional ByVal doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
  Return MyBase.GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
 End Function
#End Region

#Region "Overrides"
 ''' <summary>
 ''' Override of the ToString, used to allow display of a User class.
 ''' </summary>
 ''' <returns></returns>
 Public Overrides Function ToString() As String
  ' This returns Nothing while UserClassName has not been set.
  Return UserClassName
 End Function
#End Region

#End Region

End Class
