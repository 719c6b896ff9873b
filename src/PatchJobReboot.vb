''' <summary>
''' Holds the reboot details of one patch job and turns them into a single '!'-delimited text record
''' and back. The job's GUID is fixed when the object is built. Serialize writes the shared
''' SerializationVersion first, then the GUID, the two integer codes, both script strings, five
''' flags and the two dates in a fixed invariant format. Deserialize splits the record on '!' and
''' reads the fields back by position. Both methods must list the fields in the same order. A record
''' is only accepted when its first field equals the current SerializationVersion, so changing the
''' field list or the version affects writing and reading alike.
''' </summary>
Public Class PatchJobReboot

    Public Sub New(patchJobGuid As Guid)
        ' The GUID is only set here; PatchJobGUID has no setter, so Deserialize has to parse the
        ' GUID before it can build the object.
        _patchJobGUID = patchJobGuid
    End Sub

    ''' <summary>
    ''' Shared and writable, so one value governs every instance: Serialize writes it as field 0,
    ''' and Deserialize rejects any record whose field 0 differs from its text form (currently "1").
    ''' </summary>
    Public Shared SerializationVersion As Integer = 1

#Region "Properties"

    Private _patchJobGUID As Guid
    Public ReadOnly Property PatchJobGUID As Guid
        Get
            Return _patchJobGUID
        End Get
    End Property

    Private _RebootAction As Integer
    Public Property RebootAction() As Int32
        Get
            Return _RebootAction
        End Get
        Set(ByVal Value As Int32)
            _RebootAction = Value
        End Set
    End Property

    Private _RebootMode As Integer
    Public Property RebootMode() As Int32
        Get
            Return _RebootMode
        End Get
        Set(ByVal Value As Int32)
            _RebootMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Both script properties are written raw between '!' separators, so a script containing '!'
    ''' would split into extra fields and shift every later field on read; a Nothing script is
    ''' written as empty text and reads back as "" rather than Nothing.
    ''' </summary>
    Private _PreRebootScript As String
    Public Property PreRebootScript() As String
        Get
            Return _PreRebootScript
        End Get
        Set(ByVal Value As String)
            _PreRebootScript = Value
        End Set
    End Property

    Private _PostRebootScript As String
    Public Property PostRebootScript() As String
        Get
            Return _PostRebootScript
        End Get
        Set(ByVal Value As String)
            _PostRebootScript = Value
        End Set
    End Property

    Private _RebootedByAutomate As Boolean
    Public Property RebootedByAutomate() As Boolean
        Get
            Return _RebootedByAutomate
        End Get
        Set(ByVal Value As Boolean)
            _RebootedByAutomate = Value
        End Set
    End Property

    Private _UserLoggedInAtReboot As Boolean
    Public Property UserLoggedInAtReboot() As Boolean
        Get
            Return _UserLoggedInAtReboot
        End Get
        Set(ByVal Value As Boolean)
            _UserLoggedInAtReboot = Value
        End Set
    End Property

    Private _MaintenanceMode As Boolean
    Public Property MaintenanceMode() As Boolean
        Get
            Return _MaintenanceMode
        End Get
        Set(ByVal Value As Boolean)
            _MaintenanceMode = Value
        End Set
    End Property

    Private _Delayed As Boolean
    Public Property Delayed() As Boolean
        Get
            Return _Delayed
        End Get
        Set(ByVal Value As Boolean)
            _Delayed = Value
        End Set
    End Property

    Private _Aborted As Boolean
    Public Property Aborted() As Boolean
        Get
            Return _Aborted
        End Get
        Set(ByVal Value As Boolean)
            _Aborted = Value
        End Set
    End Property

    ''' <summary>
    ''' Both dates lose any fraction of a second and their DateTimeKind on a round trip, because
    ''' only whole seconds are written.
    ''' </summary>
    Private _ShutdownDate As Date
    Public Property ShutdownDate() As Date
        Get
            Return _ShutdownDate
        End Get
        Set(ByVal Value As Date)
            _ShutdownDate = Value
        End Set
    End Property

    Private _BootUpDate As Date
    Public Property BootUpDate() As Date
        Get
            Return _BootUpDate
        End Get
        Set(ByVal Value As Date)
            _BootUpDate = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Builds the record in field order, giving exactly 13 fields and 12 separators, for example
    ''' "1!&lt;guid&gt;!2!1!pre!post!True!False!False!False!False!&lt;shutdown&gt;!&lt;bootup&gt;".
    ''' </summary>
    Public Function Serialize() As String
        Dim SerializationDateForm As String = "yyyy-MM-dd HH:mm:ss"

        ' 5000 is only the builder's starting capacity; longer scripts make it grow.
        Dim serializedPatchJobReboot As New System.Text.StringBuilder(5000)

        'Serialization version first
        serializedPatchJobReboot.AppendFormat("{0}!", PatchJobReboot.SerializationVersion)

        ' The default Guid text is the hyphenated 36-character form, which the Guid(String)
        ' constructor in Deserialize parses back.
        serializedPatchJobReboot.AppendFormat("{0}!", PatchJobGUID)
        serializedPatchJobReboot.AppendFormat("{0}!", RebootAction)
        serializedPatchJobReboot.AppendFormat("{0}!", RebootMode)
        serializedPatchJobReboot.AppendFormat("{0}!", PreRebootScript)
        serializedPatchJobReboot.AppendFormat("{0}!", PostRebootScript)
        ' Booleans format as "True" or "False", which Convert.ToBoolean accepts on read.
        serializedPatchJobReboot.AppendFormat("{0}!", RebootedByAutomate)
        serializedPatchJobReboot.AppendFormat("{0}!", UserLoggedInAtReboot)
        serializedPatchJobReboot.AppendFormat("{0}!", MaintenanceMode)
        serializedPatchJobReboot.AppendFormat("{0}!", Delayed)
        serializedPatchJobReboot.AppendFormat("{0}!", Aborted)
        serializedPatchJobReboot.AppendFormat("{0}!", ShutdownDate.ToString(SerializationDateForm, Globalization.CultureInfo.InvariantCulture))
        ' The last field has no trailing '!', so Split yields exactly 13 parts rather than 14 with
        ' an empty tail.
        serializedPatchJobReboot.AppendFormat("{0}", BootUpDate.ToString(SerializationDateForm, Globalization.CultureInfo.InvariantCulture))

        Return serializedPatchJobReboot.ToString()
    End Function

    ''' <summary>
    ''' Returns Nothing for Nothing or empty input and for a version mismatch. A record with fewer
    ''' than 13 parts, a malformed GUID, number, flag or date throws from the parsing calls, because
    ''' nothing here catches it.
    ''' </summary>
    Public Shared Function Deserialize(serializedPatchJobReboot As String) As PatchJobReboot
        If String.IsNullOrEmpty(serializedPatchJobReboot) = True Then
            Return Nothing
        End If

        Dim parts() As String = serializedPatchJobReboot.Split("!"c)

        ' The version check runs before any other field is touched, so a record written under
        ' another SerializationVersion is dropped even if the rest would parse.
        If parts(0) <> PatchJobReboot.SerializationVersion.ToString() Then
            'Bad version
            Return Nothing
        End If

        Dim DeserializedItem As New PatchJobReboot(New Guid(parts(1)))
        DeserializedItem.RebootAction = Convert.ToInt32(parts(2))
        DeserializedItem.RebootMode = Convert.ToInt32(parts(3))
        DeserializedItem.PreRebootScript = parts(4)
        DeserializedItem.PostRebootScript = parts(5)
        DeserializedItem.RebootedByAutomate = Convert.ToBoolean(parts(6))
        DeserializedItem.UserLoggedInAtReboot = Convert.ToBoolean(parts(7))
        DeserializedItem.MaintenanceMode = Convert.ToBoolean(parts(8))
        DeserializedItem.Delayed = Convert.ToBoolean(parts(9))
        DeserializedItem.Aborted = Convert.ToBoolean(parts(10))
        ' InvariantCulture lets "yyyy-MM-dd HH:mm:ss" parse the same way whatever the machine's
        ' regional settings are.
        DeserializedItem.ShutdownDate = Convert.ToDateTime(parts(11), Globalization.CultureInfo.InvariantCulture)
        DeserializedItem.BootUpDate = Convert.ToDateTime(parts(12), Globalization.CultureInfo.InvariantCulture)

        Return DeserializedItem
    End Function

End Class
