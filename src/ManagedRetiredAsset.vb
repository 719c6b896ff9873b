' Represents a retired asset record as a set of auto-properties, which can be loaded from the
' child elements of an XML node, written back out through XmlHelper, and looked up by field-map
' name. RetrieveFromXml and StoreInXml use the same element names, so an object can be stored and
' read back field by field. The IManagedObject identity members are built on existing fields:
' MspObjectId reads and writes ComputerId, and MspObjectName reads and writes Name. The three
' field-map functions pass the fixed key "RetiredAsset" to shared helpers, so all of them resolve
' maps for the same type.
Option Explicit On

Imports System.Xml
Imports Interfaces.mspObject

Public Class ManagedRetiredAsset
    Inherits ManagedObject
    Implements IManagedRetiredAsset

#Region "Properties and Variables"
    ''' <summary>
    ''' This key is passed to each of the three field-map helpers below, so changing it changes
    ''' which field maps this class resolves.
    ''' </summary>
    Private Const FieldMapBase As String = "RetiredAsset"


    ''' <summary>
    ''' When RetrieveFromXml finds no matching element, a Date property keeps its current value,
    ''' which on a new object is the Date type's default.
    ''' </summary>
    Public Property AssetDate() As Date Implements IManagedRetiredAsset.AssetDate

    Public Property AssetTag() As String Implements IManagedRetiredAsset.AssetTag

    Public Property BiosFlash() As String Implements IManagedRetiredAsset.BiosFlash

    Public Property BiosMFG() As String Implements IManagedRetiredAsset.BiosMFG

    Public Property BiosName() As String Implements IManagedRetiredAsset.BiosName

    Public Property BiosVer() As String Implements IManagedRetiredAsset.BiosVer

    ''' <summary>
    ''' An Integer property that is never loaded stays at 0, and StoreInXml still passes that 0 to
    ''' the helper.
    ''' </summary>
    Public Property ClientId() As Integer Implements IManagedRetiredAsset.ClientId

    Public Property Comment() As String Implements IManagedRetiredAsset.Comment

    ''' <summary>
    ''' MspObjectId reads and writes this same value, so setting either property changes both.
    ''' </summary>
    Public Property ComputerId() As Integer Implements IManagedRetiredAsset.ComputerId

    Public Property DNSInfo() As String Implements IManagedRetiredAsset.DNSInfo

    ''' <summary>
    ''' ID is kept apart from ComputerId, and the object identity exposed through MspObjectId uses
    ''' ComputerId, not this.
    ''' </summary>
    Public Property ID() As Integer Implements IManagedRetiredAsset.ID

    Public Property LocalAddress() As String Implements IManagedRetiredAsset.LocalAddress

    Public Property LocationId() As Integer Implements IManagedRetiredAsset.LocationId

    Public Property Memory() As String Implements IManagedRetiredAsset.Memory

    Public Property Modems() As String Implements IManagedRetiredAsset.Modems

    Public Property Name() As String Implements IManagedRetiredAsset.Name

    Public Property Nic() As String Implements IManagedRetiredAsset.Nic

    Public Property OS() As String Implements IManagedRetiredAsset.OS

    Public Property Parallel() As String Implements IManagedRetiredAsset.Parallel

    ''' <summary>
    ''' This is a plain String that goes through the same XML load and store paths as every other
    ''' string field.
    ''' </summary>
    Public Property Password() As String Implements IManagedRetiredAsset.Password

    Public Property Processors() As String Implements IManagedRetiredAsset.Processors

    Public Property RetireComments() As String Implements IManagedRetiredAsset.RetireComments

    Public Property RetiredDate() As Date Implements IManagedRetiredAsset.RetiredDate

    Public Property RouterAddress() As String Implements IManagedRetiredAsset.RouterAddress

    Public Property SCSI() As String Implements IManagedRetiredAsset.SCSI

    Public Property Serial() As String Implements IManagedRetiredAsset.Serial

    Public Property Sound() As String Implements IManagedRetiredAsset.Sound

    Public Property Tape() As String Implements IManagedRetiredAsset.Tape

    Public Property USB() As String Implements IManagedRetiredAsset.USB

    Public Property Version() As String Implements IManagedRetiredAsset.Version

    Public Property Video() As String Implements IManagedRetiredAsset.Video

    Public Property WinDir() As String Implements IManagedRetiredAsset.WinDir

    ''' <summary>
    ''' Has no backing field of its own; it reads and writes ComputerId directly.
    ''' </summary>
    Public Property MspObjectId() As Integer Implements IManagedObject.MspObjectId
        Get
            Return ComputerId
        End Get
        Set(value As Integer)
            ComputerId = value
        End Set
    End Property

    ''' <summary>
    ''' The getter never returns Nothing: when Name is Nothing it returns "". The setter assigns
    ''' Name directly, so setting Nothing later reads back as "".
    ''' </summary>
    Public Property MspObjectName() As String Implements IManagedObject.MspObjectName
        Get
            If Name IsNot Nothing Then
                Return Name
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property
#End Region

#Region "Functions"

    ''' <summary>
    ''' Reads only the direct children of argXmlNode, from first to last, and matches each one by
    ''' its exact element name. Children with unknown names are skipped. If the same name appears
    ''' twice, the later value wins. A property with no matching child keeps whatever value it
    ''' already had.
    ''' </summary>
    Public Sub RetrieveFromXml(argXmlNode As XmlNode) Implements IManagedObject.RetrieveFromXml
        ' If the node has no children, FirstChild is Nothing and the loop body never runs, so no
        ' property changes.
        Dim XmlNodeLookup As XmlNode = argXmlNode.FirstChild

        Do Until XmlNodeLookup Is Nothing
            If XmlNodeLookup.Name = "AssetDate" Then
                ' CDate parses using the current culture. Text it cannot read raises
                ' InvalidCastException and ends the load partway, leaving the fields assigned
                ' before this point already changed.
                AssetDate = CDate(XmlNodeLookup.InnerText)
            End If

            If XmlNodeLookup.Name = "AssetTag" Then
                AssetTag = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "BiosFlash" Then
                BiosFlash = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "BiosMFG" Then
                BiosMFG = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "BiosName" Then
                BiosName = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "BiosVer" Then
                BiosVer = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "ClientId" Then
                ' CInt parses the text as a number and rounds it to the nearest even integer, so
                ' "6.5" becomes 6 and "7.5" becomes 8. Empty or non-numeric text raises
                ' InvalidCastException, and a value outside the Integer range raises
                ' OverflowException.
                ClientId = CInt(XmlNodeLookup.InnerText)
            End If

            If XmlNodeLookup.Name = "Comment" Then
                Comment = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "ComputerId" Then
                ' This also sets MspObjectId, because that property reads ComputerId.
                ComputerId = CInt(XmlNodeLookup.InnerText)
            End If

            If XmlNodeLookup.Name = "DNSInfo" Then
                DNSInfo = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "ID" Then
                ID = CInt(XmlNodeLookup.InnerText)
            End If

            If XmlNodeLookup.Name = "LocalAddress" Then
                LocalAddress = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "LocationId" Then
                LocationId = CInt(XmlNodeLookup.InnerText)
            End If

            If XmlNodeLookup.Name = "Memory" Then
                Memory = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Modems" Then
                Modems = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Name" Then
                ' The value stored here is what MspObjectName returns, with Nothing shown as "".
                Name = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Nic" Then
                Nic = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "OS" Then
                OS = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Parallel" Then
                Parallel = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Password" Then
                Password = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Processors" Then
                Processors = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "RetireComments" Then
                RetireComments = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "RetiredDate" Then
                ' Follows the same parsing and failure rules as AssetDate above.
                RetiredDate = CDate(XmlNodeLookup.InnerText)
            End If

            If XmlNodeLookup.Name = "RouterAddress" Then
                RouterAddress = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "SCSI" Then
                SCSI = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Serial" Then
                Serial = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Sound" Then
                Sound = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Tape" Then
                Tape = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "USB" Then
                USB = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Version" Then
                Version = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "Video" Then
                Video = XmlNodeLookup.InnerText
            End If

            If XmlNodeLookup.Name = "WinDir" Then
                WinDir = XmlNodeLookup.InnerText
            End If

            ' The loop must move to the next sibling on every pass; otherwise it would keep
            ' reading the same child and never end.
            XmlNodeLookup = XmlNodeLookup.NextSibling
        Loop

    End Sub

    ''' <summary>
    ''' Writes each property under the same element name that RetrieveFromXml looks for. When a
    ''' property is added, both lists must be updated together, or the value will be lost on reload.
    ''' </summary>
    Public Sub StoreInXml(argXmlNode As XmlNode) Implements IManagedObject.StoreInXml
        ' Dates and integers are passed as typed values. Reading them back works only if the text
        ' the helper writes can be parsed again by CDate and CInt in RetrieveFromXml.
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "AssetDate", AssetDate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "AssetTag", AssetTag)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "BiosFlash", BiosFlash)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "BiosMFG", BiosMFG)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "BiosName", BiosName)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "BiosVer", BiosVer)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ClientId", ClientId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Comment", Comment)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ComputerId", ComputerId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "DNSInfo", DNSInfo)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "ID", ID)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LocalAddress", LocalAddress)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "LocationId", LocationId)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Memory", Memory)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Modems", Modems)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Name", Name)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Nic", Nic)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "OS", OS)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Parallel", Parallel)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Password", Password)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Processors", Processors)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "RetireComments", RetireComments)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "RetiredDate", RetiredDate)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "RouterAddress", RouterAddress)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "SCSI", SCSI)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Serial", Serial)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Sound", Sound)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Tape", Tape)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "USB", USB)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Version", Version)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "Video", Video)
        XmlHelper.ConditionalAddNameProperty(argXmlNode, "WinDir", WinDir)
    End Sub

    ''' <summary>
    ''' Passes the field map, context and comparer override to the helper unchanged and adds only
    ''' this class's key, so resolving the value depends entirely on that helper.
    ''' </summary>
    Public Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object Implements IManagedObject.GetValueFromFieldMap
        Return GetValueFromFieldMapForType(fieldMap, FieldMapBase, context, doComparerOverride)
    End Function

    ''' <summary>
    ''' Returns the helper's list of field-map names for the "RetiredAsset" key; no instance data is
    ''' used.
    ''' </summary>
    Public Function GetStaticFieldMapNames() As List(Of String) Implements IManagedObject.GetStaticFieldMapNames
        Return GetStaticFieldMapNamesForType(FieldMapBase)
    End Function

    ''' <summary>
    ''' Passes Me along with the key, so the helper can read this instance's values while building
    ''' the information it returns.
    ''' </summary>
    Public Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation Implements IManagedObject.GetFieldMapInformation
        Return GetFieldMapInformationForType(fieldMap, dataContext, FieldMapBase, Me)
    End Function
#End Region

End Class
