' Holds one software definition: text descriptions, identifiers, catalog data, operating-system
' bit masks and three sets of download-and-run data (install, optional upgrade, removal) plus an
' install search. ConvertToXml writes every field as a child of one root element, storing the
' three sets of basics only as encrypted text. RevertFromXmlDocument resets the defaults and then
' reads whichever child elements it recognises, accepting both plain and encrypted forms of the
' basics. BuildHashIdentifier digests the identifiers, the encrypted basics and the search XML,
' and VerifyLegitimateDefinition checks CatalogValidation as an RSA signature over that digest.
Imports System.Xml
Imports System.Security.Cryptography

Public Class SoftwareDefinition
    Implements ICloneable

#Region "Helper Routine"

    ''' <summary>
    ''' Creates an element named nodeName holding nodeValue as text and appends it to parentNode.
    ''' doc must be the document that owns parentNode, because XmlDocument refuses to append a node
    ''' created by another document. InnerText escapes markup characters, so any value is stored as
    ''' plain text.
    ''' </summary>
    Public Shared Sub AddNodeAndData(nodeName As String, nodeValue As String, parentNode As XmlElement, doc As XmlDocument)
        Dim e As XmlElement = Nothing

        e = doc.CreateElement(nodeName)
        e.InnerText = nodeValue
        parentNode.AppendChild(e)
    End Sub

#End Region

#Region "XML Node Definitions"

    ''' <summary>
    ''' Element names shared by ConvertToXml and RevertFromXmlDocument. The reader ignores names it
    ''' does not know, so renaming a constant leaves that field at its default when a file written
    ''' under the old name is loaded.
    ''' </summary>
    Public Const DEFINITION_NAME As String = "DefinitionName"
    Public Const DEFINITION_DESCRIPTION As String = "DefinitionDescription"
    Public Const DEFINITION_MANUFACTURER As String = "DefinitionManufacturer"
    Public Const DEFINITION_PRODUCT As String = "DefinitionProduct"
    Public Const DEFINITION_GUID As String = "DefinitionGuid"

    Public Const EVVALIN_PRODUCT_KEY As String = "EvvalinProductKey"
    Public Const SOFTWARE_VERSION As String = "SoftwareVersion"

    Public Const INSTALL_SCRIPT As String = "InstallScript"
    Public Const UPDATE_SCRIPT As String = "UpdateScript"
    Public Const REMOVAL_SCRIPT As String = "RemovalScript"

    Public Const INSTALL_SEARCH As String = "InstallSearch"
    ''' <summary>
    ''' These plain forms are read by RevertFromXmlDocument, but ConvertToXml writes only the
    ''' encrypted forms below.
    ''' </summary>
    Public Const UPDATE_BASICS As String = "UpdateBasics"
    Public Const REMOVAL_BASICS As String = "RemovalBasics"

    Public Const INSTALL_BASICS As String = "InstallBasics"

    Public Const CATALOG_GUID As String = "CatalogGuid"
    Public Const CATALOG_NAME As String = "CatalogName"
    Public Const CATALOG_VALIDATION As String = "CatalogValidation"
    Public Const LANGUAGE_CODE As String = "LanguageCode"

    Public Const READINESS As String = "Readiness"

    Public Const OS_BITS As String = "OsBits"
    Public Const OS_TYPES As String = "OsTypes"
    Public Const OS_CLASSES As String = "OsClasses"

    ''' <summary>
    ''' These elements hold the text from DefinitionBasics.GetEncryptedText, and
    ''' SetFromEncryptedText reads them back.
    ''' </summary>
    Public Const INSTALL_BASICS_ENC As String = "InstallBasicsEnc"
    Public Const UPDATE_BASICS_ENC As String = "UpdateBasicsEnc"
    Public Const REMOVAL_BASICS_ENC As String = "RemovalBasicsEnc"

    Public Const IS_OPERATING_SYSTEM_PATCH As String = "OsPatch"

#End Region

#Region "Potential Immutable Constants"

    ''' <summary>
    ''' ResetDefinition assigns this as CatalogGuid, so a loaded file without a CatalogGuid element
    ''' keeps it. It is also one of the inputs to BuildHashIdentifier.
    ''' </summary>
    Public Const NO_CATALOG_GUID As String = "ecae95be-30a8-11e5-bd4e-3553010c3b01"

#End Region

#Region "Low Priority Constants"

    ''' <summary>
    ''' Written and parsed with the invariant culture in ConvertToXml and RevertFromXmlDocument.
    ''' </summary>
    Public Const DEFINITION_CVSS As String = "CVSS"

#End Region

    ''' <summary>
    ''' Values held by DefinitionReadiness and named by DescribeType. Loading does not check the
    ''' range, so any integer in the file is accepted.
    ''' </summary>
    Public Const DEFINITION_TYPE_TEST As Integer = 0
    Public Const DEFINITION_TYPE_QA_ONLY As Integer = 1
    Public Const DEFINITION_TYPE_PRODUCTION As Integer = 2

    ''' <summary>
    ''' Each family is a separate bit mask, so &amp;H1 means something different in each of the
    ''' three masks. Within a family the values are distinct powers of two and combine with Or. For
    ''' example, 32-bit only is 1, and both sizes are 1 Or 2 = 3.
    ''' </summary>
    Public Const FLAG_OS_BIT_SIZE_32 As Integer = &H1
    Public Const FLAG_OS_BIT_SIZE_64 As Integer = &H2

    Public Const FLAG_OS_TYPE_WORKSTATION As Integer = &H1
    Public Const FLAG_OS_TYPE_SERVER As Integer = &H2

    ''' <summary>
    ''' The six classes use bits 0 to 5, so all of them together are &amp;H3F = 63, which is the
    ''' default for _ApplicableOperatingSystemClasses.
    ''' </summary>
    Public Const FLAG_OS_CLASS_XP_2003 As Integer = &H1
    Public Const FLAG_OS_CLASS_VISTA_2008 As Integer = &H2
    Public Const FLAG_OS_CLASS_SEVEN_2008R2 As Integer = &H4
    Public Const FLAG_OS_CLASS_EIGHT_2012 As Integer = &H8
    Public Const FLAG_OS_CLASS_EIGHT_ONE_2012_R2 As Integer = &H10
    Public Const FLAG_OS_CLASS_TEN As Integer = &H20

    ' The same bits by name, as ValidateApplicableOperatingSystems passes them to IsOs*Allowed.
    Public Enum OperatingSystemBitSizes As Integer
        x32 = FLAG_OS_BIT_SIZE_32
        x64 = FLAG_OS_BIT_SIZE_64
    End Enum

    ''' <summary>
    ''' The values equal the FLAG_OS_TYPE_* constants, so a member converted to Integer can be
    ''' passed straight to IsOsTypeAllowed.
    ''' </summary>
    Public Enum OperatingSystemTypes As Integer
        WindowsWorkstation = FLAG_OS_TYPE_WORKSTATION
        Server = FLAG_OS_TYPE_SERVER
    End Enum

    ''' <summary>
    ''' The values equal the FLAG_OS_CLASS_* constants, so a member converted to Integer can be
    ''' tested with IsOsClassAllowed.
    ''' </summary>
    Public Enum OperatingSystemVersionClasses As Integer
        WindowsXPServer2003 = FLAG_OS_CLASS_XP_2003
        WindowsVistaServer2008 = FLAG_OS_CLASS_VISTA_2008
        Windows7Server2008R2 = FLAG_OS_CLASS_SEVEN_2008R2
        Windows8Server2012 = FLAG_OS_CLASS_EIGHT_2012
        Windows81Server2012R2 = FLAG_OS_CLASS_EIGHT_ONE_2012_R2
        Windows10Server2016 = FLAG_OS_CLASS_TEN
    End Enum

    Private _DefinitionName As String
    Private _DefinitionDescription As String
    Private _DefinitionManufacturer As String
    Private _DefinitionProduct As String
    Private _DefinitionGuid As Guid
    Private _EvvalinProductKey As Guid
    Private _SoftwareVersion As SuperVersion
    Private _CatalogGuid As Guid
    ''' <summary>
    ''' ResetDefinition does not touch this field or the fields up to _IsOperatingSystemPatch, so
    ''' they keep their initial values only on a new instance.
    ''' </summary>
    Private _CatalogName As String = ""
    Private _CatalogValidation As String
    ''' <summary>
    ''' "ALL" is the starting language code and is assigned only here.
    ''' </summary>
    Private _LanguageCode As String = "ALL"
    Private _DefinitionReadiness As Integer = DEFINITION_TYPE_TEST
    ''' <summary>
    ''' Every bit starts set, so a new definition applies everywhere: bits 3, types 3 and classes
    ''' 63.
    ''' </summary>
    Private _ApplicableOperatingSystemBits As Integer = FLAG_OS_BIT_SIZE_32 Or FLAG_OS_BIT_SIZE_64
    Private _ApplicableOperatingSystemTypes As Integer = FLAG_OS_TYPE_WORKSTATION Or FLAG_OS_TYPE_SERVER
    Private _ApplicableOperatingSystemClasses As Integer = FLAG_OS_CLASS_XP_2003 Or
                                                           FLAG_OS_CLASS_VISTA_2008 Or
                                                           FLAG_OS_CLASS_SEVEN_2008R2 Or
                                                           FLAG_OS_CLASS_EIGHT_2012 Or
                                                           FLAG_OS_CLASS_EIGHT_ONE_2012_R2 Or
                                                           FLAG_OS_CLASS_TEN
    Private _IsOperatingSystemPatch As Boolean

    Private _CVSS As Double
    ''' <summary>
    ''' Created once. ResetDefinition reconfigures this object in place rather than replacing it.
    ''' </summary>
    Private _InstallSearchCheck As InstallSearch = New InstallSearch()
    Private _InstallBasics As DefinitionBasics = New DefinitionBasics()

    ''' <summary>
    ''' Nothing means there is no upgrade data. ConvertToXml and BuildHashIdentifier skip it, Clone
    ''' keeps it as Nothing, and RevertFromXmlDocument creates it only when the file has an upgrade
    ''' element.
    ''' </summary>
    Private _UpgradeBasics As DefinitionBasics = Nothing

    Private _RemovalBasics As DefinitionBasics = New DefinitionBasics()

    ''' <summary>
    ''' Neither FileName nor SaveNeeded is written by ConvertToXml. Clone copies both.
    ''' </summary>
    Private _FileName As String = String.Empty
    ''' <summary>
    ''' Read here only by UIDisplayName.
    ''' </summary>
    Private _SaveNeeded As Boolean = False

    Public Property DefinitionName() As String
        Get
            Return _DefinitionName
        End Get
        Set(ByVal value As String)
            _DefinitionName = value
        End Set
    End Property

    Public Property DefinitionDescription() As String
        Get
            Return _DefinitionDescription
        End Get
        Set(ByVal value As String)
            _DefinitionDescription = value
        End Set
    End Property

    Public Property DefinitionManufacturer() As String
        Get
            Return _DefinitionManufacturer
        End Get
        Set(ByVal value As String)
            _DefinitionManufacturer = value
        End Set
    End Property

    Public Property DefinitionProduct() As String
        Get
            Return _DefinitionProduct
        End Get
        Set(ByVal value As String)
            _DefinitionProduct = value
        End Set
    End Property

    Public Property DefinitionGuid() As Guid
        Get
            Return _DefinitionGuid
        End Get
        Set(ByVal value As Guid)
            _DefinitionGuid = value
        End Set
    End Property

    Public Property EvvalinProductKey() As Guid
        Get
            Return _EvvalinProductKey
        End Get
        Set(ByVal value As Guid)
            _EvvalinProductKey = value
        End Set
    End Property

    Public Property SoftwareVersion() As SuperVersion
        Get
            Return _SoftwareVersion
        End Get
        Set(ByVal value As SuperVersion)
            _SoftwareVersion = value
        End Set
    End Property

    Public Property CatalogGuid() As Guid
        Get
            Return _CatalogGuid
        End Get
        Set(ByVal Value As Guid)
            _CatalogGuid = Value
        End Set
    End Property

    Public Property CatalogName() As String
        Get
            Return _CatalogName
        End Get
        Set(ByVal Value As String)
            _CatalogName = Value
        End Set
    End Property

    Public Property CatalogValidation As String
        Get
            Return _CatalogValidation
        End Get
        Set(value As String)
            _CatalogValidation = value
        End Set
    End Property

    Public Property LanguageCode As String
        Get
            Return _LanguageCode
        End Get
        Set(value As String)
            _LanguageCode = value
        End Set
    End Property

    Public Property DefinitionReadiness As Integer
        Get
            Return _DefinitionReadiness
        End Get
        Set(value As Integer)
            _DefinitionReadiness = value
        End Set
    End Property

    Public Property ApplicableOperatingSystemBits As Integer
        Get
            Return _ApplicableOperatingSystemBits
        End Get
        Set(value As Integer)
            _ApplicableOperatingSystemBits = value
        End Set
    End Property

    Public Property ApplicableOperatingSystemTypes As Integer
        Get
            Return _ApplicableOperatingSystemTypes
        End Get
        Set(value As Integer)
            _ApplicableOperatingSystemTypes = value
        End Set
    End Property

    Public Property ApplicableOperatingSystemClasses As Integer
        Get
            Return _ApplicableOperatingSystemClasses
        End Get
        Set(value As Integer)
            _ApplicableOperatingSystemClasses = value
        End Set
    End Property

    Public Property IsOperatingSystemPatch As Boolean
        Get
            Return _IsOperatingSystemPatch
        End Get
        Set(value As Boolean)
            _IsOperatingSystemPatch = value
        End Set
    End Property

    Public Property CVSS As Double
        Get
            Return _CVSS
        End Get
        Set(value As Double)
            _CVSS = value
        End Set
    End Property

    Public Property InstallSearchCheck As InstallSearch
        Get
            Return _InstallSearchCheck
        End Get
        Set(ByVal value As InstallSearch)
            _InstallSearchCheck = value
        End Set
    End Property

    Public Property InstallBasics As DefinitionBasics
        Get
            Return _InstallBasics
        End Get
        Set(value As DefinitionBasics)
            _InstallBasics = value
        End Set
    End Property

    Public Property UpgradeBasics As DefinitionBasics
        Get
            Return _UpgradeBasics
        End Get
        Set(ByVal value As DefinitionBasics)
            _UpgradeBasics = value
        End Set
    End Property

    Public Property RemovalBasics As DefinitionBasics
        Get
            Return _RemovalBasics
        End Get
        Set(value As DefinitionBasics)
            _RemovalBasics = value
        End Set
    End Property

    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property

    Public Property SaveNeeded As Boolean
        Get
            Return _SaveNeeded
        End Get
        Set(value As Boolean)
            _SaveNeeded = value
        End Set
    End Property

    ''' <summary>
    ''' Appends " *" while SaveNeeded is True. For example, "Reader" becomes "Reader *".
    ''' </summary>
    Public ReadOnly Property UIDisplayName As String
        Get
            If SaveNeeded Then
                Return DefinitionName & " *"
            Else
                Return DefinitionName
            End If
        End Get
    End Property

    ''' <summary>
    ''' The field initializers run before this body, so InstallSearchCheck and the install and
    ''' removal basics already exist when ResetDefinition calls methods on them.
    ''' </summary>
    Public Sub New()
        ResetDefinition()
    End Sub

    ''' <summary>
    ''' Restores the descriptive fields, the identifiers, the version, CVSS, the catalog GUID and
    ''' the basics. CatalogName, CatalogValidation, LanguageCode, readiness, the OS masks and the
    ''' patch flag are left as they are. When an instance is reused through RevertFromXmlDocument,
    ''' those fields keep their earlier values unless the new document supplies them.
    ''' </summary>
    Public Sub ResetDefinition()
        DefinitionName = ""
        DefinitionDescription = ""
        DefinitionManufacturer = ""

        DefinitionProduct = ""

        ' Each reset draws fresh random GUIDs, so two resets give different identities until a
        ' loaded file overwrites them.
        DefinitionGuid = Guid.NewGuid()
        EvvalinProductKey = Guid.NewGuid()

        SoftwareVersion = New SuperVersion("0.0")

        CVSS = 0.0

        CatalogGuid = New Guid(NO_CATALOG_GUID)

        ' Puts the search into the same state RevertFromXmlDocument uses for an empty
        ' InstallSearch element.
        InstallSearchCheck.SetAsAndSearch()

        InstallBasics.Reset()
        ' The install and removal objects are reset in place, so references held elsewhere still
        ' point at this definition's live objects. The upgrade object is dropped.
        UpgradeBasics = Nothing
        RemovalBasics.Reset()
    End Sub

    ''' <summary>
    ''' Builds a fresh document with root EvvaLinSoftwareDefinition. It adds one child per field,
    ''' then the encrypted basics, then the install search, and returns the markup without an XML
    ''' declaration. The reader matches elements by name, so the order here is not required for
    ''' loading.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim doc As XmlDocument = New XmlDocument()
        Dim e As XmlElement = Nothing
        Dim b As XmlElement = Nothing

        e = doc.CreateElement("EvvaLinSoftwareDefinition")
        doc.AppendChild(e)

        AddNodeAndData(DEFINITION_NAME, DefinitionName, e, doc)
        AddNodeAndData(DEFINITION_DESCRIPTION, DefinitionDescription, e, doc)
        AddNodeAndData(DEFINITION_MANUFACTURER, DefinitionManufacturer, e, doc)

        AddNodeAndData(DEFINITION_PRODUCT, DefinitionProduct, e, doc)

        ' Guid.ToString gives the hyphenated form, which New Guid in RevertFromXmlDocument parses
        ' back.
        AddNodeAndData(DEFINITION_GUID, DefinitionGuid.ToString(), e, doc)
        AddNodeAndData(EVVALIN_PRODUCT_KEY, EvvalinProductKey.ToString(), e, doc)

        AddNodeAndData(SOFTWARE_VERSION, SoftwareVersion.ToString(), e, doc)

        AddNodeAndData(CATALOG_GUID, CatalogGuid.ToString(), e, doc)
        AddNodeAndData(CATALOG_NAME, CatalogName, e, doc)
        AddNodeAndData(CATALOG_VALIDATION, CatalogValidation, e, doc)

        AddNodeAndData(LANGUAGE_CODE, LanguageCode, e, doc)

        AddNodeAndData(READINESS, DefinitionReadiness.ToString(), e, doc)
        ' Invariant culture both ways, so a file reads back under any decimal separator.
        AddNodeAndData(DEFINITION_CVSS, CVSS.ToString(Globalization.CultureInfo.InvariantCulture), e, doc)

        ' The masks are stored as decimal integers, so all classes are written as "63".
        AddNodeAndData(OS_BITS, ApplicableOperatingSystemBits.ToString(), e, doc)
        AddNodeAndData(OS_TYPES, ApplicableOperatingSystemTypes.ToString(), e, doc)
        AddNodeAndData(OS_CLASSES, ApplicableOperatingSystemClasses.ToString(), e, doc)

        ' Boolean.ToString writes "True" or "False", which CBool reads back.
        AddNodeAndData(IS_OPERATING_SYSTEM_PATCH, IsOperatingSystemPatch.ToString(), e, doc)

#Region "Encrypted XML Data"

        ' The basics are stored only as encrypted text. The plain INSTALL_BASICS form is never
        ' written.
        b = doc.CreateElement(INSTALL_BASICS_ENC)
        e.AppendChild(b)
        b.InnerText = InstallBasics.GetEncryptedText()

        ' When there is no upgrade data the element is omitted, so reloading the file leaves
        ' UpgradeBasics as Nothing.
        If UpgradeBasics IsNot Nothing Then
            b = doc.CreateElement(UPDATE_BASICS_ENC)
            e.AppendChild(b)
            b.InnerText = UpgradeBasics.GetEncryptedText()
        End If

        b = doc.CreateElement(REMOVAL_BASICS_ENC)
        e.AppendChild(b)
        b.InnerText = RemovalBasics.GetEncryptedText()

#End Region

        ' RevertFromXmlDocument passes only this element's first child to RevertFromXmlNode, so
        ' StoreInXml and RevertFromXmlNode must agree on that layout.
        b = doc.CreateElement(INSTALL_SEARCH)
        e.AppendChild(b)
        InstallSearchCheck.StoreInXml(b, doc)

        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Resets the object, then walks the root's direct children and matches each by name. The
    ''' root's own name is not checked, and unknown children are skipped. If an element appears
    ''' twice, the later one wins. That includes a plain and an encrypted basics element for the
    ''' same phase, because both readers reset first. A malformed GUID, number or Boolean throws
    ''' partway through, leaving the fields read before it already assigned.
    ''' </summary>
    Public Sub RevertFromXmlDocument(xmlDoc As XmlDocument)
        Dim nd As XmlNode = Nothing

        nd = xmlDoc.DocumentElement.FirstChild
        ResetDefinition()

        While nd IsNot Nothing
            Select Case nd.Name
                Case DEFINITION_NAME
                    DefinitionName = nd.InnerText
                Case DEFINITION_DESCRIPTION
                    DefinitionDescription = nd.InnerText
                Case DEFINITION_MANUFACTURER
                    DefinitionManufacturer = nd.InnerText
                Case DEFINITION_PRODUCT
                    DefinitionProduct = nd.InnerText
                Case DEFINITION_GUID
                    DefinitionGuid = New Guid(nd.InnerText)
                Case EVVALIN_PRODUCT_KEY
                    EvvalinProductKey = New Guid(nd.InnerText)
                Case SOFTWARE_VERSION
                    SoftwareVersion = New SuperVersion(nd.InnerText)

                Case INSTALL_SEARCH
                    ' An empty InstallSearch element gives the same default search as
                    ' ResetDefinition.
                    If nd.HasChildNodes Then
                        InstallSearchCheck.RevertFromXmlNode(nd.FirstChild)
                    Else
                        InstallSearchCheck.SetAsAndSearch()
                    End If

                Case INSTALL_BASICS
                    InstallBasics.RetrieveFromXmlNode(nd)

                Case UPDATE_BASICS
                    ' The upgrade object is created only when the file carries upgrade data, in
                    ' either plain or encrypted form.
                    If UpgradeBasics Is Nothing Then
                        UpgradeBasics = New DefinitionBasics()
                    End If
                    UpgradeBasics.RetrieveFromXmlNode(nd)
                Case REMOVAL_BASICS
                    RemovalBasics.RetrieveFromXmlNode(nd)

                Case CATALOG_GUID
                    CatalogGuid = New Guid(nd.InnerText)
                Case CATALOG_NAME
                    CatalogName = nd.InnerText

                Case CATALOG_VALIDATION
                    CatalogValidation = nd.InnerText
                Case LANGUAGE_CODE
                    LanguageCode = nd.InnerText

                Case READINESS
                    ' CInt throws InvalidCastException for text that is not numeric. The value is
                    ' not checked against the readiness constants.
                    DefinitionReadiness = CInt(nd.InnerText)

                Case INSTALL_BASICS_ENC
                    InstallBasics.SetFromEncryptedText(nd.InnerText)
                Case UPDATE_BASICS_ENC
                    If UpgradeBasics Is Nothing Then
                        UpgradeBasics = New DefinitionBasics()
                    End If
                    UpgradeBasics.SetFromEncryptedText(nd.InnerText)
                Case REMOVAL_BASICS_ENC
                    RemovalBasics.SetFromEncryptedText(nd.InnerText)

                Case DEFINITION_CVSS
                    ' Uses the invariant culture to match ConvertToXml, so "7.5" parses correctly
                    ' even under a comma-decimal locale.
                    CVSS = Double.Parse(nd.InnerText, Globalization.CultureInfo.InvariantCulture)

                Case OS_BITS
                    ApplicableOperatingSystemBits = CInt(nd.InnerText)
                Case OS_TYPES
                    ApplicableOperatingSystemTypes = CInt(nd.InnerText)
                Case OS_CLASSES
                    ApplicableOperatingSystemClasses = CInt(nd.InnerText)

                Case IS_OPERATING_SYSTEM_PATCH
                    ' CBool accepts "True" or "False" in any case, as well as numeric text, where
                    ' "0" is False. Any other text throws.
                    IsOperatingSystemPatch = CBool(nd.InnerText)

            End Select

            nd = nd.NextSibling
        End While
    End Sub

    ''' <summary>
    ''' Copies every field, including both GUIDs, so the clone has the same identity and the same
    ''' hash identifier. It replaces the constructor's fresh GUIDs and reset objects. The search,
    ''' the basics and their instructions are replaced with clones, so editing them on the copy
    ''' leaves this instance unchanged.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim p As New SoftwareDefinition

        p.DefinitionName = DefinitionName
        p.DefinitionDescription = DefinitionDescription
        p.DefinitionManufacturer = DefinitionManufacturer

        p.DefinitionProduct = DefinitionProduct

        p.DefinitionGuid = DefinitionGuid
        p.EvvalinProductKey = EvvalinProductKey

        p.SoftwareVersion = SoftwareVersion

        p.CatalogGuid = CatalogGuid
        p.CatalogValidation = CatalogValidation
        p.CatalogName = CatalogName
        p.LanguageCode = LanguageCode

        p.FileName = FileName
        p.SaveNeeded = SaveNeeded

        p.DefinitionReadiness = DefinitionReadiness

        p.CVSS = CVSS

        p.ApplicableOperatingSystemBits = ApplicableOperatingSystemBits
        p.ApplicableOperatingSystemTypes = ApplicableOperatingSystemTypes
        p.ApplicableOperatingSystemClasses = ApplicableOperatingSystemClasses
        p.IsOperatingSystemPatch = IsOperatingSystemPatch

        p.InstallSearchCheck = DirectCast(InstallSearchCheck.Clone(), InstallSearch)

        p.InstallBasics = DirectCast(InstallBasics.Clone(), DefinitionBasics)
        ' Keeps "no upgrade data" as Nothing instead of creating an empty object, which would add
        ' an element when the clone is saved.
        If UpgradeBasics Is Nothing Then
            p.UpgradeBasics = Nothing
        Else
            p.UpgradeBasics = DirectCast(UpgradeBasics.Clone(), DefinitionBasics)
        End If

        p.RemovalBasics = DirectCast(RemovalBasics.Clone(), DefinitionBasics)

        Return p
    End Function

    ''' <summary>
    ''' Concatenates both GUIDs, the encrypted install, upgrade (if any) and removal basics, and the
    ''' search XML, in that fixed order, then hashes the UTF-8 bytes. Name, description, readiness,
    ''' CVSS and OS masks are not inputs, so changing them leaves the identifier unchanged. The
    ''' result is only stable if GetEncryptedText returns the same text for the same data on every
    ''' call.
    ''' </summary>
    Public Function BuildHashIdentifier() As String
        Dim sb As Text.StringBuilder = New Text.StringBuilder()

        sb.Append(DefinitionGuid.ToString())

        sb.Append(CatalogGuid.ToString())

        sb.Append(InstallBasics.GetEncryptedText())
        If UpgradeBasics IsNot Nothing Then
            sb.Append(UpgradeBasics.GetEncryptedText())
        End If
        sb.Append(RemovalBasics.GetEncryptedText())

        sb.Append(InstallSearchCheck.ConvertToXml())

        Dim ha As EvvaLinHash = New EvvaLinHash()
        ha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(sb.ToString()))

        Return ha.DigestHex()
    End Function

    ''' <summary>
    ''' Returns True only when CatalogValidation, decoded from Base64, is a valid RSA signature
    ''' under the embedded public key over the ASCII bytes of BuildHashIdentifier's result, using
    ''' SHA-1. A signature that does not match returns False. An exception is rethrown, so a
    ''' CatalogValidation of Nothing or text that is not Base64 makes Convert.FromBase64String throw
    ''' instead of returning False.
    ''' </summary>
    Public Function VerifyLegitimateDefinition() As Boolean
        Dim publicSig As String = "<RSAKeyValue><Modulus>zReGt/VEDTp7qCd+amFiLxSn5+H7dGjfWJcC5I/Abu+9HqwqoPlt/q2KxfY4W8Dzcv9noZBXphHHFsIJ6U7/9xmBkuvbW/nHcp0QZzY/xTNPTEsxRVzyjyPRNM2Jq4jMrCiZfp2Kj6vdSIRVjUro7+ibUyDfeZtR9lbQMzbuv0A2DolYGPu5NXK2UQIqD41aqja7aDpe4otw2I7ia2q22J8m/WOsjvG9VI130mn8T35VvI5CX93oAASlcMJo2f6kcvWT2HhAwdDGl3VF3j9K7htg+oaP2e7Da/P/+0gKuQjsWpuWpDWz8IoC8vuZ+brz4v8h14TWfs5Dsfk3XfyODQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

        Using RSA As RSACryptoServiceProvider = New RSACryptoServiceProvider(2048)
            Try
                ' The key XML carries only a modulus and an exponent, so after this call the
                ' provider can verify signatures but cannot create them.
                RSA.FromXmlString(publicSig)

                Dim sig As Byte() = Convert.FromBase64String(Me.CatalogValidation)

                Dim encoder As New Text.ASCIIEncoding()
                Dim ToBeVerifiedData As String = BuildHashIdentifier()
                ' The signer must have signed these exact ASCII bytes of the identifier string.
                ' Any change to BuildHashIdentifier's inputs or order makes existing signatures
                ' fail.
                Dim ToBeVerifiedDataBytes As Byte() = encoder.GetBytes(ToBeVerifiedData)

                'Create a new SHA1CryptoServiceProvider object to generate 
                'a hash value for toBeVerifiedData.
                Dim hash As New SHA1CryptoServiceProvider()

                ' VerifyData hashes the bytes with the SHA-1 object and checks the signature. A
                ' mismatch falls through to the final Return False.
                If RSA.VerifyData(ToBeVerifiedDataBytes, hash, sig) Then
                    Return True
                End If
            Catch e As Exception
                ' Rethrows the original exception unchanged. The Finally block still runs before
                ' it leaves the method.
                Throw
            Finally
                'Ensure that keys are no longer held in memory.
                RSA.PersistKeyInCsp = False
            End Try
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Maps a readiness value to display text. For example, 1 gives "QA Only", and 7 gives "Invalid
    ''' type: 7" rather than an error.
    ''' </summary>
    Public Shared Function DescribeType(t As Integer) As String
        Select Case t
            Case DEFINITION_TYPE_PRODUCTION
                Return "Production"

            Case DEFINITION_TYPE_QA_ONLY
                Return "QA Only"

            Case DEFINITION_TYPE_TEST
                Return "Test Stage"

            Case Else
                Return String.Format("Invalid type: {0}", t)
        End Select
    End Function

    ''' <summary>
    ''' True when any bit of the argument is also set in the mask. With the mask set to 1 (32-bit
    ''' only), passing 2 returns False and passing 3 returns True. Passing 0 always returns False.
    ''' </summary>
    Public Function IsOsBitSizeAllowed(osBitSize As Integer) As Boolean
        Return (ApplicableOperatingSystemBits And osBitSize) <> 0
    End Function

    ''' <summary>
    ''' Uses the same overlap test as IsOsBitSizeAllowed, against the type mask.
    ''' </summary>
    Public Function IsOsTypeAllowed(osType As Integer) As Boolean
        Return (ApplicableOperatingSystemTypes And osType) <> 0
    End Function

    ''' <summary>
    ''' Uses the same overlap test against the class mask. With the default of 63, any class from 1
    ''' to &amp;H20 returns True.
    ''' </summary>
    Public Function IsOsClassAllowed(osClass As Integer) As Boolean
        Return (ApplicableOperatingSystemClasses And osClass) <> 0
    End Function

    ''' <summary>
    ''' Holds the data for one phase (install, upgrade or removal): the files to download, the
    ''' command and parameters to run, and one instruction before and one after. StoreInXmlNode and
    ''' RetrieveFromXmlNode handle the plain XML, and GetEncryptedText and SetFromEncryptedText wrap
    ''' that XML for the outer document.
    ''' </summary>
    Public Class DefinitionBasics
        Implements ICloneable

        ''' <summary>
        ''' Created once per instance. Reset clears it rather than replacing it.
        ''' </summary>
        Public DownloadFiles As New List(Of DownloadFileInformation)

        Public ExecutionCommand As String
        Public ExecutionParameters As String

        Public PreInstruction As AdvancedInstruction
        Public PostInstruction As AdvancedInstruction

        ''' <summary>
        '''     Empties the file list, so you can add more.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Reset()
            ' The instructions are replaced with new objects, so any runtime variables held on the
            ' old ones are no longer reachable through this object.
            DownloadFiles.Clear()
            ExecutionCommand = ""
            ExecutionParameters = ""
            PreInstruction = New AdvancedInstruction()
            PostInstruction = New AdvancedInstruction()
        End Sub

        ''' <summary>
        ''' Each file entry is copied into a new DownloadFileInformation, so editing entries in the
        ''' clone leaves this list's entries unchanged.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Dim p As New DefinitionBasics()

            For Each li In DownloadFiles
                Dim n As New DownloadFileInformation()
                n.DownloadUrl = li.DownloadUrl
                n.FileLocation = li.FileLocation
                n.MD5Validation = li.MD5Validation
                n.AliasName = li.AliasName
                p.DownloadFiles.Add(n)
            Next

            p.ExecutionCommand = ExecutionCommand
            p.ExecutionParameters = ExecutionParameters

            p.PreInstruction = DirectCast(PreInstruction.Clone(), AdvancedInstruction)
            p.PostInstruction = DirectCast(PostInstruction.Clone(), AdvancedInstruction)

            Return p
        End Function

        ''' <summary>
        ''' Appends to rootNode without clearing it. The layout is a DownloadFiles wrapper holding
        ''' one File element per entry, each with Url, SaveAs, MD5 and Alias, followed by the
        ''' command, the parameters and three elements for each instruction. RetrieveFromXmlNode
        ''' reads exactly these names.
        ''' </summary>
        Public Sub StoreInXmlNode(rootNode As XmlElement, doc As XmlDocument)
            Dim e As XmlElement = Nothing
            Dim b As XmlElement = Nothing

            b = doc.CreateElement("DownloadFiles")
            rootNode.AppendChild(b)

            For Each li In DownloadFiles
                e = doc.CreateElement("File")
                b.AppendChild(e)

                AddNodeAndData("Url", li.DownloadUrl, e, doc)
                AddNodeAndData("SaveAs", li.FileLocation, e, doc)
                AddNodeAndData("MD5", li.MD5Validation, e, doc)
                AddNodeAndData("Alias", li.AliasName, e, doc)
            Next

            AddNodeAndData("ExecuteCommand", ExecutionCommand, rootNode, doc)
            AddNodeAndData("ExecutionParameters", ExecutionParameters, rootNode, doc)

            ' The instruction type is stored as its integer value, so RunPowershell is written as
            ' "3".
            AddNodeAndData("PreExecutionInstruction", CInt(PreInstruction.InstructionType).ToString(), rootNode, doc)
            AddNodeAndData("PreExecutionSupport", PreInstruction.InstructionSupport, rootNode, doc)
            AddNodeAndData("PreExecutionNote", PreInstruction.InstructionNote, rootNode, doc)

            AddNodeAndData("PostExecutionInstruction", CInt(PostInstruction.InstructionType).ToString(), rootNode, doc)
            AddNodeAndData("PostExecutionSupport", PostInstruction.InstructionSupport, rootNode, doc)
            AddNodeAndData("PostExecutionNote", PostInstruction.InstructionNote, rootNode, doc)
        End Sub

        ''' <summary>
        ''' Resets first, so loading replaces the current contents rather than merging into them.
        ''' Unknown element names are ignored. Any file sub-element that is missing leaves that
        ''' field as Nothing, except AliasName, which starts as "".
        ''' </summary>
        Public Sub RetrieveFromXmlNode(basicsNode As XmlNode)
            Dim fn As XmlNode = Nothing
            Dim e As XmlNode = Nothing
            Dim b As XmlNode = Nothing

            Reset()

            b = basicsNode.FirstChild
            While b IsNot Nothing
                If b.Name = "DownloadFiles" Then
                    e = b.FirstChild
                    While e IsNot Nothing
                        ' Every child of DownloadFiles becomes an entry, whatever its name.
                        Dim ng As New DownloadFileInformation()

                        fn = e.FirstChild
                        While fn IsNot Nothing
                            Select Case fn.Name
                                Case "Url"
                                    ng.DownloadUrl = fn.InnerText
                                Case "SaveAs"
                                    ng.FileLocation = fn.InnerText
                                Case "MD5"
                                    ng.MD5Validation = fn.InnerText
                                Case "Alias"
                                    ng.AliasName = fn.InnerText
                            End Select

                            fn = fn.NextSibling
                        End While

                        DownloadFiles.Add(ng)
                        e = e.NextSibling
                    End While
                ElseIf b.Name = "ExecuteCommand" Then
                    ExecutionCommand = b.InnerText
                ElseIf b.Name = "ExecutionParameters" Then
                    ExecutionParameters = b.InnerText
                ElseIf b.Name = "PreExecutionInstruction" Then
                    ' CType does not check that the number names a member, so "9" is stored as the
                    ' value 9 with no matching name.
                    PreInstruction.InstructionType = CType(CInt(b.InnerText), SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes)
                ElseIf b.Name = "PreExecutionSupport" Then
                    PreInstruction.InstructionSupport = b.InnerText
                ElseIf b.Name = "PreExecutionNote" Then
                    PreInstruction.InstructionNote = b.InnerText
                ElseIf b.Name = "PostExecutionInstruction" Then
                    PostInstruction.InstructionType = CType(CInt(b.InnerText), SoftwareDefinition.DefinitionBasics.AdvancedInstructionTypes)
                ElseIf b.Name = "PostExecutionSupport" Then
                    PostInstruction.InstructionSupport = b.InnerText
                ElseIf b.Name = "PostExecutionNote" Then
                    PostInstruction.InstructionNote = b.InnerText
                End If

                b = b.NextSibling
            End While
        End Sub

        ''' <summary>
        ''' Serializes the basics into a separate document whose root reuses the outer root's name,
        ''' then passes its markup to EvvaLinSecurity.Encrypt, constructed from the embedded key
        ''' XML.
        ''' </summary>
        Public Function GetEncryptedText() As String
            Dim doc As XmlDocument = New XmlDocument()
            Dim e As XmlElement = Nothing

            e = doc.CreateElement("EvvaLinSoftwareDefinition")
            doc.AppendChild(e)

            StoreInXmlNode(e, doc)

            Dim sec As EvvaLinSecurity = New EvvaLinSecurity("<RSAKeyValue><Modulus>zReGt/VEDTp7qCd+amFiLxSn5+H7dGjfWJcC5I/Abu+9HqwqoPlt/q2KxfY4W8Dzcv9noZBXphHHFsIJ6U7/9xmBkuvbW/nHcp0QZzY/xTNPTEsxRVzyjyPRNM2Jq4jMrCiZfp2Kj6vdSIRVjUro7+ibUyDfeZtR9lbQMzbuv0A2DolYGPu5NXK2UQIqD41aqja7aDpe4otw2I7ia2q22J8m/WOsjvG9VI130mn8T35VvI5CX93oAASlcMJo2f6kcvWT2HhAwdDGl3VF3j9K7htg+oaP2e7Da/P/+0gKuQjsWpuWpDWz8IoC8vuZ+brz4v8h14TWfs5Dsfk3XfyODQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>")
            Return sec.Encrypt(doc.OuterXml())
        End Function

        ''' <summary>
        ''' Decrypts with the same key XML that GetEncryptedText uses. LoadXml throws XmlException
        ''' if the decrypted text is not well-formed XML. RetrieveFromXmlNode then reads the root
        ''' element, replacing the current contents.
        ''' </summary>
        Public Sub SetFromEncryptedText(ByVal text As String)
            ' Encrypted data, so decrypt before proceeding
            Dim sec As EvvaLinSecurity = New EvvaLinSecurity("<RSAKeyValue><Modulus>zReGt/VEDTp7qCd+amFiLxSn5+H7dGjfWJcC5I/Abu+9HqwqoPlt/q2KxfY4W8Dzcv9noZBXphHHFsIJ6U7/9xmBkuvbW/nHcp0QZzY/xTNPTEsxRVzyjyPRNM2Jq4jMrCiZfp2Kj6vdSIRVjUro7+ibUyDfeZtR9lbQMzbuv0A2DolYGPu5NXK2UQIqD41aqja7aDpe4otw2I7ia2q22J8m/WOsjvG9VI130mn8T35VvI5CX93oAASlcMJo2f6kcvWT2HhAwdDGl3VF3j9K7htg+oaP2e7Da/P/+0gKuQjsWpuWpDWz8IoC8vuZ+brz4v8h14TWfs5Dsfk3XfyODQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>")
            Dim doc As XmlDocument = New XmlDocument()

            doc.LoadXml(sec.Decrypt(text))
            RetrieveFromXmlNode(doc.DocumentElement)
        End Sub

#Region "Encapsulation Classes"

        ''' <summary>
        ''' A plain holder for one file to download. Its fields are filled from the Url, SaveAs, MD5
        ''' and Alias elements.
        ''' </summary>
        Public Class DownloadFileInformation
            Public DownloadUrl As String
            Public FileLocation As String
            Public MD5Validation As String
            Public AliasName As String = ""

            ''' <summary>
            ''' Adds a percent sign at each end that lacks one. "TEMP" becomes "%TEMP%", "%TEMP"
            ''' becomes "%TEMP%", and "%TEMP%" is unchanged. An empty alias gives "%", because the
            ''' added sign satisfies both checks.
            ''' </summary>
            Public ReadOnly Property AliasNameAsVariable As String
                Get
                    Dim vName As String = AliasName

                    If Not vName.StartsWith("%") Then
                        vName = "%" & vName
                    End If

                    If Not vName.EndsWith("%") Then
                        vName = vName & "%"
                    End If

                    Return vName
                End Get
            End Property
        End Class

#End Region

#Region "Instruction Information"

        ''' <summary>
        ''' One step run before or after the command. StoreInXmlNode writes only the type, support
        ''' text and note. RuntimeVariables is not part of the XML.
        ''' </summary>
        Public Class AdvancedInstruction
            Implements ICloneable

            Public InstructionType As AdvancedInstructionTypes = AdvancedInstructionTypes.DoNothing
            Public InstructionSupport As String = ""
            Public InstructionNote As String = ""

            Private _RuntimeVariables As New Dictionary(Of String, String)

            ''' <summary>
            '''     An encapsulation of the different runtime variables.
            ''' </summary>
            ''' <remarks>
            '''     The Key is the variable name (stored without the percent character.)
            '''     The Value matches the key's current value.
            ''' </remarks>
            Public Property RuntimeVariables As Dictionary(Of String, String)
                Get
                    Return _RuntimeVariables
                End Get
                Set(value As Dictionary(Of String, String))
                    _RuntimeVariables = value
                End Set
            End Property

            ''' <summary>
            ''' Copies the type, support text and note. The new instance gets its own empty
            ''' RuntimeVariables dictionary from the field initializer.
            ''' </summary>
            Public Function Clone() As Object Implements System.ICloneable.Clone
                Return New AdvancedInstruction With {
                    .InstructionType = InstructionType, .InstructionSupport = InstructionSupport, .InstructionNote = InstructionNote}
            End Function

        End Class

        ''' <summary>
        ''' StoreInXmlNode writes these numbers, so changing a value changes the meaning of
        ''' instructions in files already saved.
        ''' </summary>
        Public Enum AdvancedInstructionTypes As Integer
            DoNothing = 0
            RunVBScript = 1
            RunBatchFile = 2

            RunPowershell = 3
            RunPowershellBypass = 4

            RunCustomScript = 5

            RunRemoteAgentScript = 6
        End Enum

#End Region

    End Class

End Class
