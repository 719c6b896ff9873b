' Holds a vendor's id, name, URL, GUID string and optional weight, with the id and name doubling
' as MspObjectId and MspObjectName. StoreInXml and RetrieveFromXml both use NameOf on the
' properties for element names, so renaming a property changes the XML element names on both
' sides. Field-map queries go to the base class with the "Vendor" base name. With Option Strict
' On, XML text must be converted explicitly with CInt.
Option Strict On

Imports System.Xml

Public Class ManagedVendor
 Inherits ManagedObject
 Implements IManagedObject, IManagedVendor


#Region "Properties"
 Public Property VendorId As Integer Implements IManagedVendor.VendorId
  Get
   Return _vendorId
  End Get
  Set(value As Integer)
   _vendorId = value
  End Set
 End Property
 Private _vendorId As Integer = 0

 Public Property VendorName As String Implements IManagedVendor.VendorName
  Get
   Return _vendorName
  End Get
  Set(value As String)
   _vendorName = value
  End Set
 End Property
 Private _vendorName As String = Nothing

 Public Property VendorUrl As String Implements IManagedVendor.VendorUrl
  Get
   Return _vendorUrl
  End Get
  Set(value As String)
   _vendorUrl = value
  End Set
 End Property
 Private _vendorUrl As String = Nothing

 Public Property VendorGuid As String Implements IManagedVendor.VendorGuid
  Get
   Return _vendorGuid
  End Get
  Set(value As String)
   _vendorGuid = value
  End Set
 End Property
 Private _vendorGuid As String = Nothing

 Public Property VendorWeight As Integer? Implements IManagedVendor.VendorWeight
  Get
   Return _vendorWeight
  End Get
  Set(value As Integer?)
   _vendorWeight = value
  End Set
 End Property
 ''' <summary>
 ''' Nothing here means no weight is set. StoreInXml passes the nullable value as it is.
 ''' </summary>
 Private _vendorWeight As Integer? = Nothing


 Public Property MspObjectId As Integer Implements IManagedObject.MspObjectId
  Get
   Return VendorID
  End Get
  Set(value As Integer)
   VendorId = value
  End Set
 End Property

 Public Property MspObjectName As String Implements IManagedObject.MspObjectName
  Get
   Return VendorName
  End Get
  Set(value As String)
   VendorName = value
  End Set
 End Property
#End Region

#Region "Methods"
 Private Const FieldMapBase As String = "Vendor"

 Public Sub StoreInXml(argXmlNode As System.Xml.XmlNode) Implements IManagedObject.StoreInXml
  'Create the Name node
  XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(VendorId), VendorId)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(VendorName), VendorName)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(VendorUrl), VendorUrl)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(VendorGuid), VendorGuid)
  XmlHelper.ConditionalAddNameProperty(argXmlNode, NameOf(VendorWeight), VendorWeight)
 End Sub

 ''' <summary>
 ''' Children may come in any order, and unknown names are ignored. A property with no matching
 ''' child keeps its current value, so reading into a used object can leave earlier values in place.
 ''' </summary>
 Public Sub RetrieveFromXml(ByVal argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml
  Dim xmlChildNode As XmlNode

  ' Evaluate each child node
  xmlChildNode = argXmlNode.FirstChild

  While xmlChildNode IsNot Nothing
   If (xmlChildNode.Name = NameOf(VendorName)) Then
    VendorName = xmlChildNode.InnerText
   End If
   If (xmlChildNode.Name = NameOf(VendorId)) Then
    ' CInt throws InvalidCastException on non-numeric text. Fractions are rounded to even, so
    ' "12.5" gives 12 and "12.6" gives 13.
    VendorId = CInt(xmlChildNode.InnerText)
   End If
   If (xmlChildNode.Name = NameOf(VendorUrl)) Then
    VendorUrl = xmlChildNode.InnerText
   End If
   If (xmlChildNode.Name = NameOf(VendorGuid)) Then
    VendorGuid = xmlChildNode.InnerText
   End If
   If (xmlChildNode.Name = NameOf(VendorWeight)) Then
    ' Only an absent element leaves the weight as Nothing. An element with empty text reaches
    ' CInt, which throws.
    VendorWeight = CInt(xmlChildNode.InnerText)
   End If

   xmlChildNode = xmlChildNode.NextSibling
  End While

 End Sub

 Public Function GetValueFromFieldMap(fieldMap As String, Optional ByVal context As IContext = Nothing, Optional ByVal doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
  Return MyBase.GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
 End Function

 Public Shadows Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
  Return MyBase.GetStaticFieldMapNamesForType(FieldMapBase)
 End Function

 Public Shadows Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
  ' Me is passed so the base class can read values from this instance when it builds the
  ' information.
  Return MyBase.GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
 End Function

#End Region
End Class
