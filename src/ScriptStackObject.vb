''' <summary>
''' Describes one entry on the script stack. ObjectType says which payload property is meaningful: a
''' Guid for request tokens, a string for calling-script information, a DataSet for query results,
''' or a list of integers. Each factory sets the type and its matching payload together and leaves
''' the other payloads at their defaults.
''' </summary>
Public Class ScriptStackObject
    Public Enum StackObjectTypes
        RequestToken = 1 ' guid value
        ProcessList = 2 ' list of ints?
        NewScriptInformation = 3 ' NOT USED (pushing new script inforation to the stack)
        CallingScriptInformation = 4 ' script parameters, pushed to stack when starting a new script from a caller
        DataSetResult = 5 ' Holds result of serialized datatable

    End Enum

    Private _ObjectType As StackObjectTypes

    Public Property ObjectType() As StackObjectTypes
        Get
            Return _ObjectType
        End Get
        Set(ByVal value As StackObjectTypes)
            _ObjectType = value
        End Set
    End Property

    ''' <summary>
    ''' Guid is a value type, so this property never returns Nothing. Entries built without a token
    ''' keep the default Guid.
    ''' </summary>
    Private _ObjectGuid As Guid = New Guid() ' initialize AS null Guid
    Public Property ObjectGuid() As Guid
        Get
            Return _ObjectGuid
        End Get
        Set(ByVal value As Guid)
            _ObjectGuid = value
        End Set
    End Property

    ''' <summary>
    ''' None of the factories here assigns this list, so it stays Nothing unless a caller sets it.
    ''' Null-check it before iterating.
    ''' </summary>
    Private _ObjectIdList As List(Of Integer) = Nothing
    Public Property ObjectIdList() As List(Of Integer)
        Get
            Return _ObjectIdList
        End Get
        Set(ByVal value As List(Of Integer))
            _ObjectIdList = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only by CreateCurrentScriptInformationObject among the factories; otherwise it stays
    ''' Nothing.
    ''' </summary>
    Private _ObjectData As String = Nothing
    Public Property ObjectData() As String
        Get
            Return _ObjectData
        End Get
        Set(ByVal value As String)
            _ObjectData = value
        End Set
    End Property

    Private _ObjectDataSet As DataSet = Nothing
    Public Property ObjectDataSet() As DataSet
        Get
            Return _ObjectDataSet
        End Get
        Set(ByVal value As DataSet)
            _ObjectDataSet = value
        End Set
    End Property

    Public Shared Function CreateRequestTokenObject(ByVal g As Guid) As ScriptStackObject
        Return New ScriptStackObject() With {
            .ObjectType = StackObjectTypes.RequestToken,
            .ObjectGuid = g
        }
    End Function

    ''' <summary>
    ''' Tags the entry as CallingScriptInformation, not NewScriptInformation. This is the type
    ''' ScriptStack.PushCurrentScriptInformation pushes.
    ''' </summary>
    Public Shared Function CreateCurrentScriptInformationObject(ByVal scriptInfo As String) As ScriptStackObject
        Return New ScriptStackObject() With {
            .ObjectType = StackObjectTypes.CallingScriptInformation,
            .ObjectData = scriptInfo
        }
    End Function

    Public Shared Function CreateDataSetObject(ByVal ds As DataSet) As ScriptStackObject
        Return New ScriptStackObject() With {
            .ObjectType = StackObjectTypes.DataSetResult,
            .ObjectDataSet = ds
        }
    End Function

End Class
