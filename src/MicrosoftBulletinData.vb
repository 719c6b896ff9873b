' Turns a list of bulletin records into an XmlDocument with a BulletinData root and one mbd
' element per output row, each holding eleven short-named child elements. StoreInXmlDocument
' drives the process and hands each row to StoreInXmlNode. When onlyRelevant is set, it asks
' ValidateRelevantOperatingSystem for the target names mapped from each record's OperatingSystem
' and emits one row per name. For each row it temporarily sets EvvaLinOperatingSystem so that
' StoreInXmlNode writes that name as os. The mapping table is a shared dictionary built on first
' use and kept for the life of the process.
Imports System.Xml

Public Class MicrosoftBulletinData

    Public Property BulletinKB() As String
    Public Property OperatingSystem() As String
    Public Property BulletinId() As String
    Public Property BulletinTitle() As String
    Public Property BulletinSeverityText() As String
    Public Property CVEScore() As Double
    Public Property CVELookup() As String
    Public Property FoundCve() As Boolean
    Public Property RebootNeed() As String
    Public Property DatePosted() As String
    ''' <summary>
    ''' Written out as a file time, and the default DateTime lies before the file-time range, so
    ''' ToFileTimeUtc throws ArgumentOutOfRangeException if this is never set.
    ''' </summary>
    Public Property LastUpdate() As DateTime
    ''' <summary>
    ''' When non-empty, StoreInXmlNode writes this instead of OperatingSystem as the os element;
    ''' StoreInXmlDocument also overwrites it briefly for each mapped name.
    ''' </summary>
    Public Property EvvaLinOperatingSystem() As String = Nothing

    ''' <summary>
    ''' Creates a child named nodeName in doc and appends it under parentNode; doc must be the
    ''' document that owns parentNode, because XmlNode.AppendChild throws for a node created by a
    ''' different XmlDocument.
    ''' </summary>
    Private Sub AddNodeAndData(nodeName As String, nodeValue As String, parentNode As XmlElement, doc As XmlDocument)

        Dim element = doc.CreateElement(nodeName)
        element.InnerText = nodeValue
        parentNode.AppendChild(element)

    End Sub
    ''' <summary>
    ''' Appends the fields to bnode in a fixed order (kb, os, bi, bt, bs, cs, cl, fc, dp, rn, lu);
    ''' these element names and this order are the whole output format, so renaming or reordering
    ''' changes what the document contains.
    ''' </summary>
    Public Sub StoreInXmlNode(bnode As XmlElement, doc As XmlDocument)
        AddNodeAndData("kb", BulletinKB, bnode, doc)
        If Not String.IsNullOrEmpty(EvvaLinOperatingSystem) Then
            AddNodeAndData("os", EvvaLinOperatingSystem, bnode, doc)
        Else
            AddNodeAndData("os", OperatingSystem, bnode, doc)
        End If

        AddNodeAndData("bi", BulletinId, bnode, doc)
        AddNodeAndData("bt", BulletinTitle, bnode, doc)
        AddNodeAndData("bs", BulletinSeverityText, bnode, doc)
        ' Invariant culture keeps the decimal point fixed, so a score of 7.5 is written as "7.5"
        ' even where the current culture would give "7,5".
        AddNodeAndData("cs", CVEScore.ToString(Globalization.CultureInfo.InvariantCulture), bnode, doc)
        AddNodeAndData("cl", CVELookup, bnode, doc)
        ' Booleans are stored as "1" or "0" rather than True or False.
        AddNodeAndData("fc", If(FoundCve, "1", "0"), bnode, doc)
        AddNodeAndData("dp", DatePosted, bnode, doc)
        AddNodeAndData("rn", RebootNeed, bnode, doc)
        ' Stored as the Int64 count of 100-nanosecond intervals since the UTC file-time epoch, as
        ' plain digits.
        AddNodeAndData("lu", LastUpdate.ToFileTimeUtc().ToString(), bnode, doc)
    End Sub

    ''' <summary>
    ''' Maps a source OperatingSystem string, matched exactly and case-sensitively, to the one or
    ''' more target names it expands into; it stays Nothing until the first
    ''' ValidateRelevantOperatingSystem call fills it.
    ''' </summary>
    Private Shared _conversionDictionary As Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Copies the target names into a new list and registers it under microsoftOs; Dictionary.Add
    ''' throws ArgumentException for a key added twice, so each source name may appear only once in
    ''' the table below.
    ''' </summary>
    Private Shared Sub AddConversionEntry(microsoftOs As String, ParamArray evvalinOS() As String)
        Dim l = New List(Of String)()
        For Each s In evvalinOS
            l.Add(s)
        Next
        _conversionDictionary.Add(microsoftOs, l)
    End Sub

    ''' <summary>
    ''' Returns the target names for mbd.OperatingSystem, or an empty list when that name is not in
    ''' the table. A mapped result is the dictionary's own list, not a copy. OperatingSystem must
    ''' not be Nothing, since ContainsKey throws ArgumentNullException for a null key.
    ''' </summary>
    Private Shared Function ValidateRelevantOperatingSystem(mbd As MicrosoftBulletinData) As List(Of String)
        Dim ret = New List(Of String)()
        ' The table is built once, on the first call, and reused by every later call.
        If _conversionDictionary Is Nothing Then
            _conversionDictionary = New Dictionary(Of String, List(Of String))()

            ' Microsoft delivers the IDs let's make some manual mapping

            AddConversionEntry("Windows Server 2012", "Windows Server 2012 x64", "Windows Hyper-V Server 2012 x64")
            ' Server Core variants map to the same targets as their full installations, so both
            ' source names yield identical rows.
            AddConversionEntry("Windows Server 2012 (Server Core installation)", "Windows Server 2012 x64", "Windows Hyper-V Server 2012 x64")
            AddConversionEntry("Windows Server 2012 R2", "Windows Server 2012 R2 x64", "Windows Hyper-V Server 2012 R2 x64")
            AddConversionEntry("Windows Server 2012 R2 (server core installation)", "Windows Server 2012 R2 x64", "Windows Hyper-V Server 2012 R2 x64")
            ' Architecture is carried in the target name: 32-bit sources map to the bare name, and
            ' x64 sources map to the name with " x64" appended.
            AddConversionEntry("Windows 8.1 for 32-bit systems", "Windows 8.1")
            AddConversionEntry("Windows 8.1 for x64-based systems", "Windows 8.1 x64")
            AddConversionEntry("Windows 8 for 32-bit Systems", "Windows 8")
            AddConversionEntry("Windows 8 for x64-based Systems", "Windows 8 x64")
            AddConversionEntry("Windows 7 for x64-based Systems", "Windows 7 x64")
            AddConversionEntry("Windows 7 for 32-bit Systems", "Windows 7")
            ' Service-pack variants collapse onto the same target as the base release, so several
            ' source names can produce the same os value.
            AddConversionEntry("Windows 7 for x64-based Systems Service Pack 1", "Windows 7 x64")
            AddConversionEntry("Windows 7 for 32-bit Systems Service Pack 1", "Windows 7")
            AddConversionEntry("Windows Server 2008 R2 for x64-based Systems", "Windows Server 2008 R2 x64", "Windows Hyper-V Server 2008 R2 x64")
            AddConversionEntry("Windows Server 2008 for 32-bit Systems", "Windows Server 2008", "Windows Hyper-V Server 2008")
            AddConversionEntry("Windows Server 2008 for 32-bit Systems Service Pack 2", "Windows Server 2008", "Windows Hyper-V Server 2008")
            AddConversionEntry("Windows Server 2008 for x64-based Systems", "Windows Server 2008 x64", "Windows Hyper-V Server 2008 x64")
            AddConversionEntry("Windows Server 2008 for x64-based Systems Service Pack 2", "Windows Server 2008 x64", "Windows Hyper-V Server 2008 x64")

            AddConversionEntry("Windows Server 2008 R2 for x64-based Systems Service Pack 1", "Windows Server 2008 R2 x64", "Windows Hyper-V Server 2008 R2 x64")
            AddConversionEntry("Windows Server 2008 R2 for x64-based Systems Service Pack 1 (Server Core installation)", "Windows Server 2008 R2 x64", "Windows Hyper-V Server 2008 R2 x64")

            AddConversionEntry("Windows Server 2008 for x64-based Systems (Server Core installation)", "Windows Server 2008", "Windows Hyper-V Server 2008")
            AddConversionEntry("Windows Server 2008 for x64-based Systems Service Pack 2 (Server Core installation)", "Windows Server 2008", "Windows Hyper-V Server 2008")

            AddConversionEntry("Microsoft Windows Server 2003 Service Pack 2", "Windows Server 2003")
            AddConversionEntry("Microsoft Windows Server 2003 x64 Edition Service Pack 2", "Windows Server 2003 x64")
            AddConversionEntry("Windows Server 2003 R2 Service Pack 2", "Windows Server 2003")
            AddConversionEntry("Windows Server 2003 R2 x64 Edition Service Pack 2", "Windows Server 2003 x64")
            AddConversionEntry("Windows Vista Service Pack 1", "Windows Vista")
            AddConversionEntry("Windows Vista Service Pack 2", "Windows Vista")
            AddConversionEntry("Windows Vista x64 Edition Service Pack 1", "Windows Vista x64")
            AddConversionEntry("Windows Vista x64 Edition Service Pack 2", "Windows Vista x64")
            AddConversionEntry("Microsoft Windows XP Professional x64 Edition Service Pack 2", "Windows XP x64")
            AddConversionEntry("Microsoft Windows XP Service Pack 3", "Windows XP")
            AddConversionEntry("Microsoft Windows XP Service Pack 2", "Windows XP")
            AddConversionEntry("Microsoft Windows XP Media Center Edition 2005 Service Pack 3", "Windows XP")
            AddConversionEntry("Microsoft Windows NT Server 4.0 Terminal Server Edition", "Windows NT")
            AddConversionEntry("Microsoft Windows NT 4.0 Service Pack 4", "Windows NT")
            AddConversionEntry("Microsoft Windows NT 4.0 Service Pack 5", "Windows NT")
            AddConversionEntry("Microsoft Windows NT 4.0 Service Pack 6a", "Windows NT")
        End If

        If _conversionDictionary.ContainsKey(mbd.OperatingSystem) Then
            ret = _conversionDictionary(mbd.OperatingSystem)
        Else
            ret = ret
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Builds a new document with root BulletinData. With onlyRelevant (the default), each record
    ''' yields one mbd element per mapped target name and none when its name is unmapped. For
    ''' example, OperatingSystem "Windows Server 2012 R2" yields two elements whose os values are
    ''' "Windows Server 2012 R2 x64" and "Windows Hyper-V Server 2012 R2 x64". Without onlyRelevant,
    ''' each record yields exactly one element. An empty list gives a root with no children.
    ''' </summary>
    Public Shared Function StoreInXmlDocument(blist As List(Of MicrosoftBulletinData), Optional onlyRelevant As Boolean = True) As XmlDocument
        Dim doc As New XmlDocument()
        Dim bnode As XmlNode

        Dim base As XmlNode = doc.CreateElement("BulletinData")
        doc.AppendChild(base)
        For Each mbd In blist
            If onlyRelevant Then
                ' Saved because the loop below overwrites this property on the caller's own
                ' object.
                Dim callersOs = mbd.EvvaLinOperatingSystem
                For Each evvaLinos In ValidateRelevantOperatingSystem(mbd)
                    ' The caller's value is put back after the loop.
                    mbd.EvvaLinOperatingSystem = evvaLinos
                    bnode = doc.CreateElement("mbd")
                    ' The mapped name now sits in EvvaLinOperatingSystem, which StoreInXmlNode
                    ' prefers, so it becomes this element's os value; a caller-set value is
                    ' therefore never written in this branch.
                    mbd.StoreInXmlNode(bnode, doc)
                    base.AppendChild(bnode)
                Next
                mbd.EvvaLinOperatingSystem = callersOs
            Else
                ' A EvvaLinOperatingSystem set by the caller takes precedence over OperatingSystem.
                bnode = doc.CreateElement("mbd")
                mbd.StoreInXmlNode(bnode, doc)
                base.AppendChild(bnode)
            End If
        Next

        Return doc
    End Function
End Class
