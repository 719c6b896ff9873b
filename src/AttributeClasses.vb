' Declares four attributes that may be placed once per property, each storing constructor
' arguments as metadata: visibility, a set of allowed values, names of context functions, and a
' comparer conversion function name. Apart from MyUsage, every value is exposed read-only and set
' only in a constructor. AvailableOptionsAttribute is the only one that does work, reshaping its
' string arguments according to the chosen OptionType.
Imports System.Collections.Generic
Imports System.ComponentModel

<System.AttributeUsage(System.AttributeTargets.Property, AllowMultiple:=False)>
Public Class UsageInformationAttribute
    Inherits Attribute
    ''' <summary>
    ''' Set by the constructor; the public setter also allows changing it later.
    ''' </summary>
    Private _MyUsage As UsageInformationAttribute.Usage

    Public Property MyUsage() As UsageInformationAttribute.Usage
        Get
            Return _MyUsage
        End Get
        Set(value As UsageInformationAttribute.Usage)
            _MyUsage = value
        End Set
    End Property


    Public Sub New(u As UsageInformationAttribute.Usage)
        MyUsage = u
    End Sub


    Public Enum Usage
        Visible
        Invisible
    End Enum
End Class

<System.AttributeUsage(System.AttributeTargets.Property, AllowMultiple:=False)>
Public Class AvailableOptionsAttribute
    Inherits Attribute

    ''' <summary>
    ''' Returned by reference from AvailableOptions, so callers share and can modify this list.
    ''' </summary>
    Private _availableOptions As New List(Of KeyValuePair(Of String, String))
    Private _optionType As OptionType
    Public Enum OptionType
        SimpleList
        KeyList
        ContextCall
    End Enum
    Public Enum OptionLimitation
        NoLimitation
        LimitToList
    End Enum

    Private _contextRepository As String
    Private _functionCall As String
    Private _restrictToList As OptionLimitation
    Public ReadOnly Property AvailableOptions() As List(Of KeyValuePair(Of String, String))
        Get
            Return _availableOptions
        End Get
    End Property
    ''' <summary>
    ''' True only for OptionLimitation.LimitToList.
    ''' </summary>
    Public ReadOnly Property LimitToList() As Boolean
        Get
            Return _restrictToList = OptionLimitation.LimitToList
        End Get
    End Property
    Public ReadOnly Property MyOptionType() As OptionType
        Get
            Return _optionType
        End Get
    End Property
    Public ReadOnly Property ContextRepository() As String
        Get
            Return _contextRepository
        End Get
    End Property
    Public ReadOnly Property FunctionCall() As String
        Get
            Return _functionCall
        End Get
    End Property
    ''' <summary>
    ''' SimpleList makes each string both key and value: ("A","B") gives (A,A),(B,B). KeyList reads
    ''' alternating key and value: ("k1","v1","k2") gives (k1,v1), and the unpaired "k2" is dropped.
    ''' ContextCall takes the first two strings as repository and function; fewer than two throws,
    ''' and extras are ignored. The fields a type does not use stay empty or Nothing.
    ''' </summary>
    Public Sub New(ot As OptionType, limitToList As OptionLimitation, ParamArray parArray As String())
        Dim hasPendingKey As Boolean
        Dim key As String = Nothing
        _optionType = ot
        _restrictToList = limitToList
        Select Case ot
            Case OptionType.SimpleList
                For Each s As String In parArray
                    _availableOptions.Add(New KeyValuePair(Of String, String)(s, s))
                Next
            Case OptionType.KeyList
                hasPendingKey = False
                For Each s As String In parArray
                    If hasPendingKey Then
                        _availableOptions.Add(New KeyValuePair(Of String, String)(key, s))
                        hasPendingKey = False
                    Else
                        hasPendingKey = True
                        key = s
                    End If
                Next
            Case OptionType.ContextCall
                _contextRepository = parArray(0)
                _functionCall = parArray(1)
        End Select
    End Sub
End Class

<System.AttributeUsage(System.AttributeTargets.Property, AllowMultiple:=False)>
Public Class ContextAccessFunctions
    Inherits Attribute

    Public Enum ContextCallData
        NoneNeeded
        ManagedObjectInstance
        ManagedObjectId
    End Enum

    ''' <summary>
    ''' Defaults of "" keep these properties non-null unless a constructor passes Nothing.
    ''' </summary>
    Private _contextFunctionCall As String = ""
    Private _cacheFunctionCall As String = ""
    Private _context As String = ""
    Private _setPropertyName As String = ""
    Private _contextCallData As ContextCallData

    Public ReadOnly Property SetPropertyName() As String
        Get
            Return _setPropertyName
        End Get
    End Property
    Public ReadOnly Property ContextFunctionCall() As String
        Get
            Return _contextFunctionCall
        End Get
    End Property

    Public ReadOnly Property CacheFunctionCall() As String
        Get
            Return _cacheFunctionCall
        End Get
    End Property
    Public ReadOnly Property Context() As String
        Get
            Return _context
        End Get
    End Property
    Public ReadOnly Property MyContextCallData() As ContextCallData
        Get
            Return _contextCallData
        End Get
    End Property
    ''' <summary>
    ''' This overload leaves CacheFunctionCall empty.
    ''' </summary>
    Public Sub New(context As String, contextFunctionCall As String, ccd As ContextCallData, setPropertyName As String)
        _context = context
        _contextFunctionCall = contextFunctionCall
        _cacheFunctionCall = ""
        _contextCallData = ccd
        _setPropertyName = setPropertyName
    End Sub
    Public Sub New(context As String, contextFunctionCall As String, ccd As ContextCallData, setPropertyName As String, cacheFunctionCall As String)
        _context = context
        _contextFunctionCall = contextFunctionCall
        _cacheFunctionCall = cacheFunctionCall
        _contextCallData = ccd
        _setPropertyName = setPropertyName
    End Sub
End Class

<System.AttributeUsage(System.AttributeTargets.Property, AllowMultiple:=False)>
Public Class ComparerConversionAttribute
    Inherits Attribute

    ''' <summary>
    ''' Stored as given; nothing here checks that it names a real function.
    ''' </summary>
    Private _functionCall As String

    Public ReadOnly Property FunctionCall() As String
        Get
            Return _functionCall
        End Get
    End Property

    Public Sub New(functionCall As String)
        _functionCall = functionCall
    End Sub
End Class
