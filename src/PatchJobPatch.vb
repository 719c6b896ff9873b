' Records the outcome of one patch within a patch job, linked to its job through PatchJobGUID, and
' converts it to and from a "!"-separated string in the same positional style as PatchJob.
Imports System.Text

Public Class PatchJobPatch

    Public Enum PatchType
        Unknown = 0
        Microsoft = 1
        ThirdParty = 2
    End Enum

    Private ReadOnly _patchJobGUID As Guid
    Public ReadOnly Property PatchJobGUID() As Guid
        Get
            Return Me._patchJobGUID
        End Get
    End Property

#Region "Properties"
    Public Property PatchId() As String
    Public Property Operation() As Integer
    Public Property ResultCode() As Integer
    Public Property HResult() As Long
    ''' <summary>
    ''' Holds a PatchType value as an Integer.
    ''' </summary>
    Public Property Type() As Integer
#End Region


    Public Sub New(pjGuid As Guid)
        Me._patchJobGUID = pjGuid
    End Sub

    Public Sub New(patchJobGuid As Guid, patchId As String, operation As Integer, resultCode As Integer, hResult As Long, patchType As Integer)
        Me._patchJobGUID = patchJobGuid
        Me.PatchId = patchId
        Me.Operation = operation
        Me.ResultCode = resultCode
        Me.HResult = hResult
        Me.Type = patchType
    End Sub

    ''' <summary>
    ''' Kept separate from PatchJob.SerializationVersion, so each format's version can change
    ''' independently.
    ''' </summary>
    Public Shared SerializationVersion As Integer = 1

    ''' <summary>
    ''' Writes 7 fields with no trailing separator. For example, a Guid with patch id "abc",
    ''' operation 1, result 2, HResult 0 and type 1 gives "1!&lt;guid&gt;!abc!1!2!0!1". PatchId must
    ''' not contain "!", or every later field shifts position on read.
    ''' </summary>
    Public Function Serialize() As String
        Dim sb = New StringBuilder(5000)
        sb.AppendFormat("{0}!", SerializationVersion)
        sb.AppendFormat("{0}!", Me.PatchJobGUID)
        sb.AppendFormat("{0}!", Me.PatchId)
        sb.AppendFormat("{0}!", Me.Operation)
        sb.AppendFormat("{0}!", Me.ResultCode)
        sb.AppendFormat("{0}!", Me.HResult)
        sb.AppendFormat("{0}", Me.Type)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns Nothing for empty input or a version mismatch; fewer than 7 parts, or an unparsable
    ''' number or Guid, raises an exception instead.
    ''' </summary>
    Public Shared Function Deserialize(serializedPatch As String) As PatchJobPatch
        If String.IsNullOrEmpty(serializedPatch) Then Return Nothing
        Dim splitted = serializedPatch.Split("!"c)

        ' Need to check version
        If splitted(0) <> SerializationVersion.ToString() Then
            Return Nothing
        End If

        Return New PatchJobPatch(New Guid(splitted(1))) With {
                .PatchId = splitted(2),
                .Operation = Convert.ToInt32(splitted(3)),
                .ResultCode = Convert.ToInt32(splitted(4)),
                .HResult = Convert.ToInt64(splitted(5)),
                .Type = Convert.ToInt32(splitted(6))
            }
    End Function
End Class
