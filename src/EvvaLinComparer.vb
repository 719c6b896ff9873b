' Compares a measured value with a configured value using one of the Comparers operators, and maps
' a value onto a normal, warning or error state. The string DoComparison trims and lowercases both
' sides, then tries numeric, version, date and plain text readings in that order. The typed
' overload parses each side by its declared ValueType and culture, hands ordered values to the
' generic IComparable overload, and falls back to the string overload for Varchar.
' DoStateBasedCheck runs the three per-state comparisons in an order set by the current state.
' Shared, lock-guarded dictionaries cache display names, localized names and helper texts, and map
' each comparer to a two-letter code.
Option Strict On

Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports EvvaLin.Interfaces.Localization

Public Class EvvaLinComparer

    ''' <summary>
    ''' Shared by every caller in the process; each use below goes through ?., so an unset logger
    ''' simply suppresses the debug and error messages.
    ''' </summary>
    Private Shared _Logger As EvvaLin.Interfaces.ILogger

    ''' <summary>
    ''' Settable at any time; each log call reads the field afresh, so a new logger takes effect on
    ''' the next message.
    ''' </summary>
    Public Shared Property Logger As EvvaLin.Interfaces.ILogger
        Get
            Return _Logger
        End Get
        Set(value As EvvaLin.Interfaces.ILogger)
            _Logger = value
        End Set
    End Property

#Region "Comparer Specific Functions"

#Region "Definitions"

    ''' <summary>
    ''' These integers travel as compareType Integers, so existing values must not change.
    ''' </summary>
    Public Enum Comparers As Integer
        ''' <summary>
        ''' Each member carries a LocalizationAttribute that GetLocalizationByAttribute reads; the
        ''' category equals LOCALIZATION_CATEGORY and the key is the member's own name.
        ''' </summary>
        <EvvaLinComparer.Localization("ComparerData", "Exists")>
        Exists = 0
        <EvvaLinComparer.Localization("ComparerData", "Equals")>
        Equals = 1
        <EvvaLinComparer.Localization("ComparerData", "NotEquals")>
        NotEquals = 2
        <EvvaLinComparer.Localization("ComparerData", "GreaterThan")>
        GreaterThan = 3
        <EvvaLinComparer.Localization("ComparerData", "LessThan")>
        LessThan = 4
        <EvvaLinComparer.Localization("ComparerData", "Contains")>
        Contains = 5
        <EvvaLinComparer.Localization("ComparerData", "Anything")>
        Anything = 6
        <EvvaLinComparer.Localization("ComparerData", "InSet")>
        InSet = 7
        <EvvaLinComparer.Localization("ComparerData", "Between")>
        Between = 8
        <EvvaLinComparer.Localization("ComparerData", "NotContains")>
        NotContains = 9
        <EvvaLinComparer.Localization("ComparerData", "RegexLike")>
        RegexLike = 10
        <EvvaLinComparer.Localization("ComparerData", "NotRegexLike")>
        NotRegexLike = 11
        <EvvaLinComparer.Localization("ComparerData", "Missing")>
        Missing = 12
        <EvvaLinComparer.Localization("ComparerData", "LessThanOrEqual")>
        LessThanOrEqual = 13
        <EvvaLinComparer.Localization("ComparerData", "GreaterThanOrEqual")>
        GreaterThanOrEqual = 14
        <EvvaLinComparer.Localization("ComparerData", "NotInSet")>
        NotInSet = 15
        <EvvaLinComparer.Localization("ComparerData", "StateBased")>
        StateBased = 16
        ''' <summary>
        ''' GetComparisonHelperText and GetTextComparorFromEnum throw for any member missing from
        ''' their dictionaries, so a new member needs entries there as well as in the two option
        ''' lists.
        ''' </summary>
        <EvvaLinComparer.Localization("ComparerData", "NeverMatch")>
        NeverMatch = 17
    End Enum

    ''' <summary>
    ''' DoStateBasedCheck returns only STATE_NORMAL, STATE_WARNING, STATE_ERROR or the state passed
    ''' in; any other current state, including the two negative values here, takes the same check
    ''' order as STATE_NORMAL.
    ''' </summary>
    Public Const STATE_DATA_COLLECTION_ONLY As Integer = -2
    Public Const STATE_INSTALLING As Integer = -1
    Public Const STATE_NORMAL As Integer = 0
    Public Const STATE_ERROR As Integer = 1
    Public Const STATE_WARNING As Integer = 2

    ''' <summary>
    ''' Sets how the typed DoComparison parses TypedComparisonValue.Value: Numeric as Double,
    ''' DateTime as DateTime, Version as System.Version, and Varchar as text handed to the string
    ''' DoComparison; the Description shows Varchar as String.
    ''' </summary>
    Public Enum ValueType As Integer
        <Localization("ValueType", "Numeric"), Description("Numeric")>
        Numeric = 0

        <Localization("ValueType", "DateTime"), Description("DateTime")>
        DateTime = 1

        <Localization("ValueType", "Version"), Description("Version")>
        Version = 2

        <Localization("ValueType", "String"), Description("String")>
        Varchar = 3
    End Enum

#Region "Localization"
    ''' <summary>
    ''' Same text as the category literal written on each Comparers member attribute; the attributes
    ''' repeat the literal rather than referring to this constant.
    ''' </summary>
    Public Const LOCALIZATION_CATEGORY As String = "ComparerData"
    Public Const LOCALIZATION_GUID As String = "47A6FFE5-68B2-431D-95E2-DBDE2A245326"

    ''' <summary>
    ''' AllowMultiple is False, so GetLocalizationByAttribute can take the first attribute found on
    ''' a member as its only one.
    ''' </summary>
    <AttributeUsage(AttributeTargets.All, Inherited:=True, AllowMultiple:=False)>
    Public Class LocalizationAttribute
        Inherits Attribute

        Private _localizationCategory As String
        Private _localizationKey As String


        ''' <summary>
        ''' Stores the category and key unchanged without checks; GetLocalizationByAttribute passes
        ''' both straight to ILocalizationService.GetString.
        ''' </summary>
        Public Sub New(ByVal localizationCategory As String, ByVal localizationKey As String)
            _localizationCategory = localizationCategory
            _localizationKey = localizationKey
        End Sub

        Public Overridable ReadOnly Property LocalizationKey As String
            Get
                Return _localizationKey
            End Get
        End Property

        Public Overridable ReadOnly Property LocalizationCategory As String
            Get
                Return _localizationCategory
            End Get
        End Property

    End Class

#End Region

#End Region

#Region "Metadata"

    ''' <summary>
    ''' Cache of English display names keyed by the Integer comparer value; GetDictionaryOfOptions
    ''' builds it once under _optionsLock, and all callers then share it.
    ''' </summary>
    Private Shared _optionsDictionary As Dictionary(Of Integer, String) = Nothing
    Private Shared _optionsLock As New Object
    ''' <summary>
    ''' Cache of localized names. It is filled from the localization service given on the first call
    ''' to GetLocalizedDictionaryOfOptions and is never rebuilt.
    ''' </summary>
    Private Shared _localizedOptionsDictionary As Dictionary(Of Integer, String) = Nothing
    Private Shared _localizedOptionsLock As New Object
    ''' <summary>
    ''' Cache of the explanatory texts returned by GetComparisonHelperText, built once under
    ''' _helperTextLock.
    ''' </summary>
    Private Shared _helperTextDictionary As Dictionary(Of EvvaLinComparer.Comparers, String) = Nothing
    Private Shared _helperTextLock As New Object
    ''' <summary>
    ''' Predicate used by both option getters: a comparer for which it returns False is removed from
    ''' the returned copy.
    ''' </summary>
    Public Delegate Function ComparersFilter(comparer As Comparers) As Boolean

    ''' <summary>
    ''' Accepts two to four dot-separated runs of digits, then confirms that System.Version can
    ''' parse the text. That also rejects a component too large for an Int32. For example 1.2.3
    ''' gives True, while 1, 1.2.3.4.5 and 1.a give False; a Nothing argument makes Regex.IsMatch
    ''' throw, which the Catch turns into False.
    ''' </summary>
    Public Shared Function IsStringVersion(testString As String) As Boolean
        Try
            If Not Regex.IsMatch(testString, "^(\d+\.){1,3}(\d+)$") Then Return False

            ' The object is discarded; building it is only a parse test, and any exception lands
            ' in the Catch below.
            Dim doesItParse As New Version(testString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only StateBased is excluded, since DoComparison returns False for it and its result comes
    ''' from DoStateBasedCheck; every other value, including an undefined Integer cast to Comparers,
    ''' counts as basic.
    ''' </summary>
    Public Shared Function IsBasicComparer(c As Comparers) As Boolean
        Select Case c
            Case EvvaLinComparer.Comparers.StateBased
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' These four ignore the second value inside DoComparison. The string overload still returns
    ''' False when that second value is Nothing, so a Nothing must be replaced, for example by an
    ''' empty string, before these can evaluate.
    ''' </summary>
    Public Shared Function IsUnaryComparer(c As Comparers) As Boolean
        Select Case c
            Case EvvaLinComparer.Comparers.Exists, EvvaLinComparer.Comparers.Anything, EvvaLinComparer.Comparers.Missing,
                EvvaLinComparer.Comparers.NeverMatch
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Double-checked locking: the outer test skips the lock once the cache exists, and the inner
    ''' test stops a thread that waited on the lock from rebuilding it. The dictionary is filled in
    ''' a local before assignment, so no caller sees a partly built one.
    ''' </summary>
    Public Shared Function GetDictionaryOfOptions(Optional passFilter As ComparersFilter = Nothing) As Dictionary(Of Integer, String)
        If _optionsDictionary Is Nothing Then
            SyncLock _optionsLock
                If _optionsDictionary Is Nothing Then
                    ' Entries are added in display order (Exists, Missing, Equals, ...), not in
                    ' numeric order; the keys are the Comparers Integers.
                    Dim options As New Dictionary(Of Integer, String)
                    options.Add(CInt(EvvaLinComparer.Comparers.Exists), "Exists")
                    options.Add(CInt(EvvaLinComparer.Comparers.Missing), "Missing")
                    options.Add(CInt(EvvaLinComparer.Comparers.Equals), "Equals")
                    options.Add(CInt(EvvaLinComparer.Comparers.NotEquals), "Not Equals")
                    options.Add(CInt(EvvaLinComparer.Comparers.LessThan), "Less Than")
                    options.Add(CInt(EvvaLinComparer.Comparers.LessThanOrEqual), "Less Than/Equal")
                    options.Add(CInt(EvvaLinComparer.Comparers.GreaterThan), "Greater Than")
                    options.Add(CInt(EvvaLinComparer.Comparers.GreaterThanOrEqual), "Greater Than/Equal")
                    options.Add(CInt(EvvaLinComparer.Comparers.Contains), "Contains")
                    options.Add(CInt(EvvaLinComparer.Comparers.NotContains), "Does Not Contain")
                    options.Add(CInt(EvvaLinComparer.Comparers.InSet), "In Set (aa,bb)")
                    options.Add(CInt(EvvaLinComparer.Comparers.NotInSet), "Not In Set (aa,bb)")
                    options.Add(CInt(EvvaLinComparer.Comparers.Anything), "Anything")
                    options.Add(CInt(EvvaLinComparer.Comparers.Between), "Between xx and yy")
                    options.Add(CInt(EvvaLinComparer.Comparers.RegexLike), "Regex Match")
                    options.Add(CInt(EvvaLinComparer.Comparers.NotRegexLike), "Does Not Regex Match")
                    options.Add(CInt(EvvaLinComparer.Comparers.StateBased), "State Based")
                    options.Add(CInt(EvvaLinComparer.Comparers.NeverMatch), "Never Match (log only)")
                    _optionsDictionary = options
                End If
            End SyncLock
        End If

        ' With a filter, the cached dictionary is copied and the comparers the filter rejects are
        ' removed, so the cache stays complete. For example, a filter returning Not
        ' IsUnaryComparer(c) leaves 14 of the 18 entries.
        If passFilter IsNot Nothing Then
            Dim newDict As New Dictionary(Of Integer, String)(_optionsDictionary)
            For Each c As Comparers In System.Enum.GetValues(GetType(Comparers))
                If Not passFilter(c) Then
                    newDict.Remove(CInt(c))
                End If
            Next
            Return newDict
        Else
            ' Without a filter the shared cached instance itself is returned, so any change a
            ' caller makes to it is seen by every later caller.
            Return _optionsDictionary
        End If
    End Function

    ''' <summary>
    ''' Uses the same caching and filtering as GetDictionaryOfOptions, but each name comes from
    ''' GetLocalizationByAttribute. The service is used only on the call that builds the cache;
    ''' later calls, even with a different service, get the strings from that first build.
    ''' </summary>
    Public Shared Function GetLocalizedDictionaryOfOptions(ByRef localizationService As ILocalizationService, Optional passFilter As ComparersFilter = Nothing) As Dictionary(Of Integer, String)
        If _localizedOptionsDictionary Is Nothing Then
            SyncLock _localizedOptionsLock
                If _localizedOptionsDictionary Is Nothing Then
                    Dim localizedOptions As New Dictionary(Of Integer, String)
                    ' An exception from the service leaves this block before the field is
                    ' assigned, so the cache stays Nothing and the next call tries again.
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.Exists), GetLocalizationByAttribute(EvvaLinComparer.Comparers.Exists, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.Missing), GetLocalizationByAttribute(EvvaLinComparer.Comparers.Missing, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.Equals), GetLocalizationByAttribute(EvvaLinComparer.Comparers.Equals, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.NotEquals), GetLocalizationByAttribute(EvvaLinComparer.Comparers.NotEquals, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.LessThan), GetLocalizationByAttribute(EvvaLinComparer.Comparers.LessThan, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.LessThanOrEqual), GetLocalizationByAttribute(EvvaLinComparer.Comparers.LessThanOrEqual, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.GreaterThan), GetLocalizationByAttribute(EvvaLinComparer.Comparers.GreaterThan, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.GreaterThanOrEqual), GetLocalizationByAttribute(EvvaLinComparer.Comparers.GreaterThanOrEqual, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.Contains), GetLocalizationByAttribute(EvvaLinComparer.Comparers.Contains, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.NotContains), GetLocalizationByAttribute(EvvaLinComparer.Comparers.NotContains, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.InSet), GetLocalizationByAttribute(EvvaLinComparer.Comparers.InSet, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.NotInSet), GetLocalizationByAttribute(EvvaLinComparer.Comparers.NotInSet, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.Anything), GetLocalizationByAttribute(EvvaLinComparer.Comparers.Anything, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.Between), GetLocalizationByAttribute(EvvaLinComparer.Comparers.Between, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.RegexLike), GetLocalizationByAttribute(EvvaLinComparer.Comparers.RegexLike, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.NotRegexLike), GetLocalizationByAttribute(EvvaLinComparer.Comparers.NotRegexLike, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.StateBased), GetLocalizationByAttribute(EvvaLinComparer.Comparers.StateBased, localizationService))
                    localizedOptions.Add(CInt(EvvaLinComparer.Comparers.NeverMatch), GetLocalizationByAttribute(EvvaLinComparer.Comparers.NeverMatch, localizationService))
                    _localizedOptionsDictionary = localizedOptions
                End If
            End SyncLock
        End If

        ' Filtering copies the cache as in GetDictionaryOfOptions; the unfiltered result is again
        ' the shared instance.
        If passFilter IsNot Nothing Then
            Dim newDict As New Dictionary(Of Integer, String)(_localizedOptionsDictionary)
            For Each c As Comparers In System.Enum.GetValues(GetType(Comparers))
                If Not passFilter(c) Then
                    newDict.Remove(CInt(c))
                End If
            Next
            Return newDict
        Else
            Return _localizedOptionsDictionary
        End If
    End Function

    ''' <summary>
    ''' Built once under _helperTextLock with one entry for each of the 18 Comparers members. A
    ''' value outside the enum makes the indexer below throw KeyNotFoundException, which is not
    ''' caught here.
    ''' </summary>
    Public Shared Function GetComparisonHelperText(comp As Comparers) As String
        If _helperTextDictionary Is Nothing Then
            SyncLock _helperTextLock
                If _helperTextDictionary Is Nothing Then
                    Dim helperText As New Dictionary(Of Comparers, String)
                    helperText.Add(Comparers.Exists, "Returns true if the value is not an empty string.")
                    helperText.Add(Comparers.Missing, "Returns true if the value is an empty string.")
                    helperText.Add(Comparers.Equals, "Returns true if the value matches the specified input exactly.")
                    helperText.Add(Comparers.Anything, "Returns true always.")
                    helperText.Add(Comparers.Between, "Returns true if the numeric value is between the specified input values. Input should be in format: XXX and YYY")
                    helperText.Add(Comparers.Contains, "Returns true if the value contains the specified input.")
                    helperText.Add(Comparers.GreaterThan, "Returns true if the value is greater than the specified input. Returns false if the value is equal to the specified input.")
                    helperText.Add(Comparers.GreaterThanOrEqual, "Returns true if the value is greater than the specified input. Returns true if the value is equal to the specified input.")
                    helperText.Add(Comparers.InSet, "Returns true if the value is equal to at least one value in the specified set. Input should be in format: XXX,YYY,ZZZ")
                    helperText.Add(Comparers.NotInSet, "Returns true if the value is not equal to any value in the specified set. Input should be in format: XXX,YYY,ZZZ")
                    helperText.Add(Comparers.LessThan, "Returns true if the value is less than the specified input. Returns false if the value is equal to the specified input.")
                    helperText.Add(Comparers.LessThanOrEqual, "Returns true if the value is less than the specified input. Returns true if the value is equal to the specified input.")
                    helperText.Add(Comparers.NeverMatch, "Returns false always.")
                    helperText.Add(Comparers.NotContains, "Returns true if the value does not contain the specified input.")
                    helperText.Add(Comparers.NotRegexLike, "Returns true if the specified regex does not match the value. Regex is case insensitive.")
                    helperText.Add(Comparers.RegexLike, "Returns true if the specified regex matches the value. Regex is case insensitive.")
                    helperText.Add(Comparers.StateBased, "Returns the state of the object (Normal, Warning, Error) based on the comparison of the value with the specified state comparisons. The state will change only if the value is outside the range of it's current state.")
                    helperText.Add(Comparers.NotEquals, "Returns true if the value does not match the specified input exactly.")
                    _helperTextDictionary = helperText
                End If
            End SyncLock
        End If

        Return _helperTextDictionary(comp)
    End Function

    ''' <summary>
    ''' Finds the enum field whose name is value.ToString(), for example the Exists field for
    ''' Comparers.Exists, and asks the service for the category and key on its
    ''' LocalizationAttribute. A member without the attribute returns its name wrapped in percent
    ''' signs, such as %Exists%, without calling the service.
    ''' </summary>
    Public Shared Function GetLocalizationByAttribute(Of T)(value As T, ByRef localizationService As ILocalizationService) As String
        Dim attributes As EvvaLinComparer.LocalizationAttribute() = TryCast(value.[GetType]().GetField(value.ToString()).GetCustomAttributes(GetType(EvvaLinComparer.LocalizationAttribute), True), EvvaLinComparer.LocalizationAttribute())

        If attributes Is Nothing OrElse attributes.Length = 0 Then
            Return [String].Format("%{0}%", value.ToString())
        Else
            Return localizationService.GetString(attributes(0).LocalizationCategory, attributes(0).LocalizationKey, True)
        End If
    End Function

    ''' <summary>
    ''' Single access point for the code table, so both conversion methods read the same instance.
    ''' </summary>
    Private Shared Function GetComparerLookupCodeDictionary() As Dictionary(Of Integer, String)
        Return _comparerLookupDictionary
    End Function
    ''' <summary>
    ''' Keys are the Comparers values. A new comparer needs a matching entry here, and the codes
    ''' must stay unique for ConvertTextComparerToEnum.
    ''' </summary>
    Private Shared _comparerLookupDictionary As New Dictionary(Of Integer, String) From {{CInt(Comparers.Exists), "ex"}, {CInt(Comparers.Missing), "mi"}, {CInt(Comparers.Equals), "eq"}, {CInt(Comparers.NotEquals), "ne"},
        {CInt(Comparers.LessThan), "lt"}, {CInt(Comparers.LessThanOrEqual), "le"}, {CInt(Comparers.GreaterThan), "gt"}, {CInt(Comparers.GreaterThanOrEqual), "ge"},
        {CInt(Comparers.Contains), "ct"}, {CInt(Comparers.NotContains), "nc"}, {CInt(Comparers.InSet), "in"}, {CInt(Comparers.NotInSet), "ni"},
        {CInt(Comparers.Anything), "at"}, {CInt(Comparers.Between), "bt"}, {CInt(Comparers.RegexLike), "rl"}, {CInt(Comparers.NotRegexLike), "nr"},
        {CInt(Comparers.StateBased), "sb"}, {CInt(Comparers.NeverMatch), "nx"}}

    ''' <summary>
    ''' Maps a comparer Integer to its two-letter code, for example 3 (GreaterThan) to gt; an id
    ''' with no entry throws a general Exception naming the id.
    ''' </summary>
    Public Shared Function GetTextComparorFromEnum(comparer As Integer) As String
        Dim lookupDict As Dictionary(Of Integer, String) = GetComparerLookupCodeDictionary()

        If lookupDict.ContainsKey(comparer) Then
            Return lookupDict(comparer)
        Else
            Throw New Exception("Unsupported comparer id:" & comparer.ToString())
        End If
    End Function

    ''' <summary>
    ''' Reverse lookup by a linear scan of the 18 codes after lowercasing the input, so GT and gt
    ''' both give GreaterThan. Unknown text throws, and the message shows the lowercased text.
    ''' </summary>
    Public Shared Function ConvertTextComparerToEnum(textComparer As String) As Comparers
        Dim lookupDict As Dictionary(Of Integer, String) = GetComparerLookupCodeDictionary()
        textComparer = textComparer.ToLower()

        For Each e As Integer In lookupDict.Keys
            If lookupDict(e) = textComparer Then
                Return CType(e, Comparers)
            End If
        Next

        Throw New Exception("Unsupported comparer:" & textComparer)
    End Function

#End Region

#Region "Comparator"

    ''' <summary>
    ''' Both values are trimmed and lowercased before any test, so text comparisons ignore case and
    ''' surrounding spaces; only the regex cases use the untouched originals. Any exception inside
    ''' the Select, such as an invalid regex pattern, is logged and turned into False, and so is a
    ''' compareType that no Case handles.
    ''' </summary>
    Public Shared Function DoComparison(valueOneOriginal As String, compareType As Integer, valueTwoOriginal As String, Optional noBlankExistsCheck As Boolean = False, Optional onlyPartialStringEquality As Boolean = False) As Boolean

        ' A Nothing on either side returns False before the operator is looked at, so even
        ' Anything gives False here.
        If valueOneOriginal Is Nothing OrElse valueTwoOriginal Is Nothing Then
            Return False
        End If

        Dim valueOne = valueOneOriginal.Trim().ToLower()
        Dim valueTwo = valueTwoOriginal.Trim().ToLower()

        Try
            Select Case compareType
                Case CInt(EvvaLinComparer.Comparers.Exists)
                    ' With noBlankExistsCheck, presence is decided by the literal -9999 rather
                    ' than by length, so an empty string counts as existing. For example, an empty
                    ' string gives True and " -9999 " gives False, because the trim happens first.
                    If noBlankExistsCheck Then
                        Return valueOne <> "-9999"
                    Else
                        Return valueOne.Length > 0
                    End If


                ' Mirror of Exists under the same flag, so for non-Nothing input Exists and
                ' Missing always give opposite results.
                Case CInt(EvvaLinComparer.Comparers.Missing)
                    If noBlankExistsCheck Then
                        Return valueOne = "-9999"
                    Else
                        Return valueOne.Length = 0
                    End If


                ' Readings are tried from strictest to loosest: number, version, date, then text.
                ' Order matters: where the current culture reads the dot as the decimal separator,
                ' 1.10 and 1.1 are both numeric and compare equal as the Double 1.1, so the
                ' version test is reached only for values with two or more dots, such as 1.2.10.
                Case CInt(EvvaLinComparer.Comparers.Equals)
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) = CDbl(valueTwo))
                    End If

                    If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim versionOne As New Version(valueOne)
                        Dim versionTwo As New Version(valueTwo)
                        Return (versionOne = versionTwo)
                    End If

                    ' IsDate and CDate both use the current culture, so both sides are read with
                    ' the same date rules.
                    If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return (CDate(valueOne) = CDate(valueTwo))
                    End If

                    ' Partial equality applies only when no number, version or date reading
                    ' succeeded. The value must start with the configured text, so windows server
                    ' 2019 equals windows server; StartsWith here uses the current culture's
                    ' comparison rules.
                    If onlyPartialStringEquality Then
                        Return (valueOne.Trim().StartsWith(valueTwo.Trim()))
                    End If

                    Return (valueOne = valueTwo)


                ' Negates each branch of Equals in the same order, so it gives the opposite of
                ' Equals for the same inputs and flags.
                Case CInt(EvvaLinComparer.Comparers.NotEquals)
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) <> CDbl(valueTwo))
                    End If

                    If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim versionOne As New Version(valueOne)
                        Dim versionTwo As New Version(valueTwo)
                        Return (versionOne <> versionTwo)
                    End If

                    If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return (CDate(valueOne) <> CDate(valueTwo))
                    End If

                    If onlyPartialStringEquality Then
                        Return (Not valueOne.Trim().StartsWith(valueTwo.Trim()))
                    End If

                    Return (valueOne <> valueTwo)


                ' Uses the same number, version, date, text order as Equals. The typed readings
                ' matter: 9 < 10 is True as numbers, while as text "10" < "9" would be True
                ' because the comparison goes character by character. The ordering operators have
                ' no partial-string option.
                Case CInt(EvvaLinComparer.Comparers.LessThan)
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) < CDbl(valueTwo))
                    End If

                    If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim versionOne As New Version(valueOne)
                        Dim versionTwo As New Version(valueTwo)
                        Return (versionOne < versionTwo)
                    End If

                    If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return (CDate(valueOne) < CDate(valueTwo))
                    End If

                    ' Text fallback uses the Visual Basic string relational operators on the
                    ' lowercased, trimmed values.
                    Return (valueOne < valueTwo)


                ' Inclusive form of LessThan with the same order of readings; equal numbers such
                ' as 5 and 5.0 return True.
                Case CInt(EvvaLinComparer.Comparers.LessThanOrEqual)
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) <= CDbl(valueTwo))
                    End If

                    If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim versionOne As New Version(valueOne)
                        Dim versionTwo As New Version(valueTwo)
                        Return (versionOne <= versionTwo)
                    End If

                    If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return (CDate(valueOne) <= CDate(valueTwo))
                    End If

                    Return (valueOne <= valueTwo)


                ' Mirror of LessThan. For versions, 1.2.10 > 1.2.9 is True because System.Version
                ' compares component by component.
                Case CInt(EvvaLinComparer.Comparers.GreaterThan)
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) > CDbl(valueTwo))
                    End If

                    If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim versionOne As New Version(valueOne)
                        Dim versionTwo As New Version(valueTwo)
                        Return (versionOne > versionTwo)
                    End If

                    If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return (CDate(valueOne) > CDate(valueTwo))
                    End If

                    Return (valueOne > valueTwo)


                ' Inclusive form of GreaterThan; the same date on both sides returns True.
                Case CInt(EvvaLinComparer.Comparers.GreaterThanOrEqual)
                    If IsNumeric(valueOne) AndAlso IsNumeric(valueTwo) Then
                        Return (CDbl(valueOne) >= CDbl(valueTwo))
                    End If

                    If IsStringVersion(valueOne) AndAlso IsStringVersion(valueTwo) Then
                        Dim versionOne As New Version(valueOne)
                        Dim versionTwo As New Version(valueTwo)
                        Return (versionOne >= versionTwo)
                    End If

                    If IsDate(valueOne) AndAlso IsDate(valueTwo) Then
                        Return (CDate(valueOne) >= CDate(valueTwo))
                    End If

                    Return (valueOne >= valueTwo)


                ' The search is ordinal but runs on lowercased text, so it is in effect
                ' case-insensitive. An empty configured value is found at index 0, so Contains
                ' then returns True for any value. A miss leaves the Select and reaches the final
                ' Return False.
                Case CInt(EvvaLinComparer.Comparers.Contains)
                    If (valueOne.IndexOf(valueTwo, StringComparison.Ordinal) > -1) Then
                        Return True
                    End If


                Case CInt(EvvaLinComparer.Comparers.NotContains)
                    ' Reuses Contains on the already normalized values; the flags are not passed
                    ' on, and Contains does not read them.
                    Return Not DoComparison(valueOne, CInt(EvvaLinComparer.Comparers.Contains), valueTwo)


                ' Splits the configured value on commas and trims each entry, so "a, b ,c" matches
                ' b. Entries are compared only as text, so 1.0 does not match 1; a miss falls out
                ' to the final Return False.
                Case CInt(EvvaLinComparer.Comparers.InSet)
                    Dim setOfValues As String() = valueTwo.Split(","c)
                    For Each s As String In setOfValues
                        ' The length test skips the empty entries that doubled or trailing commas
                        ' produce, as in a,,b,.
                        If s.Length > 0 AndAlso s.Trim() = valueOne Then
                            Return True
                        End If
                    Next


                Case CInt(EvvaLinComparer.Comparers.NotInSet)
                    ' Negation of InSet on the normalized values, so an empty configured set gives
                    ' True.
                    Return Not DoComparison(valueOne, CInt(EvvaLinComparer.Comparers.InSet), valueTwo)


                ' Returns True for every pair that got past the Nothing check above.
                Case CInt(EvvaLinComparer.Comparers.Anything)
                    Return True


                ' Both bounds are inclusive and must be numeric, and the lower bound must come
                ' first: 5 with 1 and 10 gives True, 10 with 1 and 10 gives True, but 5 with 10
                ' and 1 gives False. Because valueTwo was lowercased, 1 AND 10 also works, and
                ' anything malformed falls through to Return False.
                Case CInt(EvvaLinComparer.Comparers.Between)
                    If valueTwo.IndexOf(" and ") > -1 AndAlso IsNumeric(valueOne) Then
                        ' Split with a String delimiter is the Visual Basic Strings.Split, which
                        ' splits on the whole " and " text rather than on single characters; only
                        ' the first two pieces are read.
                        Dim values As String() = Split(valueTwo, " and ")
                        If values.Length > 1 AndAlso IsNumeric(values(0)) AndAlso IsNumeric(values(1)) Then
                            If CDbl(valueOne) >= CDbl(values(0)) AndAlso CDbl(valueOne) <= CDbl(values(1)) Then
                                Return True
                            End If
                        End If
                    End If


                ' Uses the untrimmed inputs in their original case, with IgnoreCase supplying
                ' case-insensitivity. The pattern is not anchored, so abc matches xabcx, and an
                ' invalid pattern throws, which the Catch turns into False.
                Case CInt(EvvaLinComparer.Comparers.RegexLike)
                    If Regex.IsMatch(valueOneOriginal, valueTwoOriginal, RegexOptions.IgnoreCase) Then
                        Return True
                    End If


                ' An invalid pattern also returns False here, not True, because the exception
                ' reaches the Catch before the negation is applied.
                Case CInt(EvvaLinComparer.Comparers.NotRegexLike)
                    If Not Regex.IsMatch(valueOneOriginal, valueTwoOriginal, RegexOptions.IgnoreCase) Then
                        Return True
                    End If


                ' State-based rules are evaluated by DoStateBasedCheck; as a plain comparison this
                ' case and NeverMatch both give False.
                Case CInt(EvvaLinComparer.Comparers.StateBased)
                    Return False


                Case CInt(EvvaLinComparer.Comparers.NeverMatch)
                    Return False

            End Select
        Catch ex As Exception
            ' Only the message is logged; the caller gets the same False as for a comparison that
            ' simply did not match.
            Logger?.Error("Exception occured in non typed DoComparison: {0}", ex.Message)
            Return False
        End Try


        ' Reached when Contains, InSet, Between or the regex cases do not match, and by any
        ' compareType without a Case.
        Return False
    End Function

    ''' <summary>
    ''' Immutable carrier for a value's text, the ValueType that says how to parse it, and the
    ''' culture to parse it with. A default instance has Nothing text and culture and the Numeric
    ''' type, because Numeric is 0.
    ''' </summary>
    Public Structure TypedComparisonValue

        Private _value As String
        Private _type As ValueType
        Private _culture As System.Globalization.CultureInfo

        Public ReadOnly Property Value As String
            Get
                Return _value
            End Get
        End Property

        Public ReadOnly Property Type As ValueType
            Get
                Return _type
            End Get
        End Property

        Public ReadOnly Property Culture As System.Globalization.CultureInfo
            Get
                Return _culture
            End Get
        End Property

        ''' <summary>
        ''' Stores the arguments without validation; parsing happens only when DoComparison reads
        ''' the value, so badly formed text shows up there as a False result.
        ''' </summary>
        Public Sub New(value As String,
                   type As ValueType,
                   culture As System.Globalization.CultureInfo)
            _value = value
            _type = type
            _culture = culture
        End Sub

    End Structure

    ''' <summary>
    ''' Both sides must declare the same ValueType, otherwise the result is False with a debug log.
    ''' For non-text types, Between, InSet and NotInSet are resolved first by splitting the
    ''' configured text and recursing. Everything else is parsed per type and passed to the generic
    ''' overload, which handles only the six equality and ordering comparers, so Exists, Anything
    ''' and the other unary comparers give False for Numeric, DateTime and Version values.
    ''' </summary>
    Public Shared Function DoComparison(valueOne As TypedComparisonValue,
                                    compareType As Integer,
                                    valueTwo As TypedComparisonValue,
                                    Optional noBlankExistsCheck As Boolean = False,
                                    Optional onlyPartialStringEquality As Boolean = False) As Boolean
        If valueOne.Type <> valueTwo.Type Then
            Logger?.Debug("Types did not match in typed do comparison. Type 1: {0} - Type 2: {1}",
                          valueOne.Type.ToString(),
                          valueTwo.Type.ToString())
            Return False
        End If

        Try
            If valueOne.Type <> ValueType.Varchar AndAlso compareType = CInt(Comparers.Between) Then
                ' Unlike the string overload, this text is not lowercased, so the separator must
                ' be a lower-case " and ". With Numeric bounds 1 and 10, the value 10 passes
                ' because the bounds use GreaterThanOrEqual and LessThanOrEqual. Only pieces 0 and
                ' 1 are used, so text after a second separator is ignored.
                If valueTwo.Value.IndexOf(" and ") > -1 Then
                    Dim values As String() = Split(valueTwo.Value, " and ")
                    Dim lowerBound = New TypedComparisonValue(values(0), valueTwo.Type, valueTwo.Culture)
                    Dim upperBound = New TypedComparisonValue(values(1), valueTwo.Type, valueTwo.Culture)
                    Return (DoComparison(valueOne, CInt(Comparers.GreaterThanOrEqual), lowerBound, noBlankExistsCheck, onlyPartialStringEquality) _
                            AndAlso DoComparison(valueOne, CInt(Comparers.LessThanOrEqual), upperBound, noBlankExistsCheck, onlyPartialStringEquality))
                Else
                    Logger?.Debug("Between parameter in improper format. Should be 'xx and yy'. No and found. Provided: {0}. Monitor returning false.", valueTwo.Value)
                    Return False
                End If
            ElseIf valueOne.Type <> ValueType.Varchar AndAlso compareType = CInt(Comparers.NotInSet) Then
                ' Negates the typed InSet, so any case in which InSet returns False, including a
                ' value that fails to parse, gives True.
                Return Not DoComparison(valueOne, CInt(Comparers.InSet), valueTwo, noBlankExistsCheck, onlyPartialStringEquality)
            ElseIf valueOne.Type <> ValueType.Varchar AndAlso compareType = CInt(Comparers.InSet) Then
                ' Each comma-separated entry becomes its own TypedComparisonValue with the set's
                ' type and culture and is tested with typed Equals, so numeric 1.0 matches an
                ' entry of 1.
                Dim setValues As String() = Split(valueTwo.Value, ",")
                For Each setValue As String In setValues
                    Dim setValueTV = New TypedComparisonValue(setValue, valueTwo.Type, valueTwo.Culture)

                    If DoComparison(valueOne, CInt(Comparers.Equals), setValueTV, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return True
                    End If
                Next

            End If

            ' A set with no match arrives here with InSet as compareType. Every branch then
            ' returns False, either because the whole set text fails to parse or because the
            ' generic overload rejects InSet.
            Select Case valueOne.Type
                Case ValueType.Numeric
                    Dim numericOne As Double
                    Dim numericTwo As Double

                    ' NumberStyles.Any allows signs, thousands separators, currency symbols and
                    ' exponents, each side read with its own culture; a Nothing culture means the
                    ' current culture. For example, 1,5 under a culture with a comma decimal
                    ' separator parses as 1.5. A parse failure on either side gives False.
                    If Not Double.TryParse(valueOne.Value, System.Globalization.NumberStyles.Any, valueOne.Culture, numericOne) OrElse
                        Not Double.TryParse(valueTwo.Value, System.Globalization.NumberStyles.Any, valueTwo.Culture, numericTwo) Then
                        Return False
                    End If

                    Return DoComparison(Of Double)(numericOne,
                                                   compareType,
                                                   numericTwo,
                                                   noBlankExistsCheck,
                                                   onlyPartialStringEquality)
                Case ValueType.DateTime
                    Dim dateTimeOne As DateTime
                    Dim dateTimeTwo As DateTime

                    ' DateTimeStyles.None with each side's own culture, so the same text can be
                    ' read as different dates when the two cultures differ; a failed parse gives
                    ' False.
                    If Not DateTime.TryParse(valueOne.Value, valueOne.Culture, Globalization.DateTimeStyles.None, dateTimeOne) OrElse
                        Not DateTime.TryParse(valueTwo.Value, valueTwo.Culture, Globalization.DateTimeStyles.None, dateTimeTwo) Then
                        Return False
                    End If

                    Return DoComparison(Of DateTime)(dateTimeOne,
                                                   compareType,
                                                   dateTimeTwo,
                                                   noBlankExistsCheck,
                                                   onlyPartialStringEquality)
                Case ValueType.Version
                    ' Either side failing IsStringVersion gives False before any Version is built.
                    If Not IsStringVersion(valueOne.Value) OrElse Not IsStringVersion(valueTwo.Value) Then
                        Return False
                    End If

                    Dim versionOne As Version
                    Dim versionTwo As Version

                    Try
                        versionOne = New Version(valueOne.Value)
                        versionTwo = New Version(valueTwo.Value)
                    Catch ex As ArgumentException
                        Return False
                    Catch ex As ArgumentNullException
                        Return False
                    Catch ex As ArgumentOutOfRangeException
                        Return False
                    Catch ex As FormatException
                        Return False
                    Catch ex As OverflowException
                        Return False
                    End Try

                    ' System.Version orders component by component, so 2.10 is greater than 2.9
                    ' here, unlike a numeric reading of the same text.
                    Return DoComparison(Of Version)(versionOne,
                                                   compareType,
                                                   versionTwo,
                                                   noBlankExistsCheck,
                                                   onlyPartialStringEquality)
                Case ValueType.Varchar
                    ' Varchar values go to the string overload, which ignores both cultures and
                    ' applies its own trimming, lowercasing and number, version and date
                    ' detection.
                    Return DoComparison(valueOne.Value,
                                        compareType,
                                        valueTwo.Value,
                                        noBlankExistsCheck,
                                        onlyPartialStringEquality)
            End Select

        Catch ex As Exception
            ' Any other exception is logged by message and reported as False, the same result as a
            ' comparison that does not match.
            Logger?.Error("Exception occured in typed DoComparison: {0}", ex.Message)
            Return False
        End Try

        ' Reached only when valueOne.Type is not one of the four ValueType members, such as an
        ' Integer cast to ValueType.
        Return False
    End Function
#End Region

#Region "Comparator (generic)"
    ''' <summary>
    ''' Does not support all comparers. Does not support state based or not contains.
    ''' </summary>
    Public Shared Function DoComparison(Of T As IComparable(Of T))(valueOneOriginal As T,
                                                                    compareType As Integer,
                                                                    valueTwoOriginal As T,
                                                                    Optional noBlankExistsCheck As Boolean = False,
                                                                    Optional onlyPartialStringEquality As Boolean = False) As Boolean

        ' Each case reduces to the sign of CompareTo, so the result depends only on T's ordering:
        ' comparing 3.0 with 5.0 gives a negative value, which makes LessThan True. The two
        ' Optional flags are not read here.
        Try
            Select Case compareType
                Case CInt(EvvaLinComparer.Comparers.Equals)
                    Return (valueOneOriginal.CompareTo(valueTwoOriginal) = 0)
                Case CInt(EvvaLinComparer.Comparers.NotEquals)
                    Return (valueOneOriginal.CompareTo(valueTwoOriginal) <> 0)
                Case CInt(EvvaLinComparer.Comparers.LessThan)
                    Return (valueOneOriginal.CompareTo(valueTwoOriginal) < 0)
                Case CInt(EvvaLinComparer.Comparers.LessThanOrEqual)
                    Return (valueOneOriginal.CompareTo(valueTwoOriginal) <= 0)
                Case CInt(EvvaLinComparer.Comparers.GreaterThan)
                    Return (valueOneOriginal.CompareTo(valueTwoOriginal) > 0)
                Case CInt(EvvaLinComparer.Comparers.GreaterThanOrEqual)
                    Return (valueOneOriginal.CompareTo(valueTwoOriginal) >= 0)
                ' Unary, set, range, text-search and state comparers all land here and return
                ' False with a debug log; the typed overload's InSet fallthrough relies on this
                ' result.
                Case Else
                    Logger?.Debug("Comparer provided to generic comparer was not a binary comparer: {0}", compareType.ToString())
                    Return False
            End Select
        Catch ex As Exception
            ' A CompareTo that throws, for example when a reference-type value is Nothing, is
            ' logged and reported as False.
            Logger?.Error("Exception occured in generic DoComparison: {0}", ex.Message)
            Return False
        End Try

        Return False
    End Function

#End Region

#Region "State Based Checks"

    ''' <summary>
    ''' Returns the new state by testing the three configured conditions in an order that starts
    ''' with the current state, so a state holds while its own condition still matches, even if
    ''' another condition matches too. Take normal LessThan 80, warning Between 70 and 90, error
    ''' GreaterThan 90 and input 75: from STATE_NORMAL the result is normal, while from
    ''' STATE_WARNING it stays warning.
    ''' </summary>
    Public Shared Function DoStateBasedCheck(currentState As Integer, dataIn As String, normalComparor As Comparers, normalCheckValue As String,
                                             warningComparor As Comparers, warningCheckValue As String, errorComparor As Comparers, errorCheckValue As String,
                                             Optional noBlankExistsCheck As Boolean = False, Optional onlyPartialStringEquality As Boolean = False) As Integer
        Try
            ' Normal tries normal, warning, error; warning tries warning, error, normal; error
            ' tries error, warning, normal. Any other state, such as STATE_INSTALLING or
            ' STATE_DATA_COLLECTION_ONLY, uses the normal order.
            Select Case currentState
                Case EvvaLinComparer.STATE_NORMAL
                    ' The Comparers arguments widen to the Integer compareType of the string
                    ' DoComparison, so a StateBased or NeverMatch comparer here never matches.
                    If DoComparison(dataIn, normalComparor, normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    ElseIf DoComparison(dataIn, warningComparor, warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, errorComparor, errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    End If
                Case EvvaLinComparer.STATE_WARNING
                    If DoComparison(dataIn, warningComparor, warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, errorComparor, errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    ElseIf DoComparison(dataIn, normalComparor, normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    End If
                Case EvvaLinComparer.STATE_ERROR
                    If DoComparison(dataIn, errorComparor, errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    ElseIf DoComparison(dataIn, warningComparor, warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, normalComparor, normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    End If
                Case Else
                    If DoComparison(dataIn, normalComparor, normalCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_NORMAL
                    ElseIf DoComparison(dataIn, warningComparor, warningCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_WARNING
                    ElseIf DoComparison(dataIn, errorComparor, errorCheckValue, noBlankExistsCheck, onlyPartialStringEquality) Then
                        Return EvvaLinComparer.STATE_ERROR
                    End If
            End Select
        Catch ex As Exception
            ' The exception is logged by message only; control then falls through to return
            ' currentState.
            Logger?.Error("Exception occured in untyped state based check: {0}", ex.Message)
        End Try
        ' A branch in which nothing matches keeps the existing state. For example, 95 from
        ' STATE_WARNING, with warning Between 70 and 90, error GreaterThan 100 and normal LessThan
        ' 80, stays warning.
        Return currentState
    End Function

    ''' <summary>
    ''' Typed form of the string check with the same orders of evaluation. All four values must
    ''' share one ValueType, otherwise currentState is returned with a debug log.
    ''' </summary>
    Public Shared Function DoStateBasedCheck(currentState As Integer,
                                             dataIn As TypedComparisonValue,
                                             normalComparor As Comparers, normalCheck As TypedComparisonValue,
                                             warningComparor As Comparers, warningCheck As TypedComparisonValue,
                                             errorComparor As Comparers, errorCheck As TypedComparisonValue,
                                             Optional noBlankExistsCheck As Boolean = False, Optional onlyPartialStringEquality As Boolean = False) As Integer
        Try
            If Not dataIn.Type = normalCheck.Type OrElse
                 Not dataIn.Type = warningCheck.Type OrElse
                 Not dataIn.Type = errorCheck.Type Then

                Logger?.Debug("Types did not match in typed state based check. Types: Value: {0} - Normal: {1} - Warning: {2} - Error: {3}",
                              dataIn.Type.ToString(),
                              normalCheck.Type.ToString(),
                              warningCheck.Type.ToString(),
                              errorCheck.Type.ToString())
                Return currentState
            End If

            ' For Varchar only the Value texts are passed on, so the cultures of all four values
            ' are dropped.
            If dataIn.Type = ValueType.Varchar Then
                'Use the legacy DoStateBasedCheck for string values
                Return DoStateBasedCheck(currentState,
                                         dataIn.Value,
                                         normalComparor, normalCheck.Value,
                                         warningComparor, warningCheck.Value,
                                         errorComparor, errorCheck.Value,
                                         noBlankExistsCheck,
                                         onlyPartialStringEquality)
            Else
                ' Uses the same orders as the string overload, but each comparison goes through
                ' the typed DoComparison. For Numeric, DateTime and Version data, only the six
                ' equality and ordering comparers plus Between, InSet and NotInSet can match.
                Select Case currentState
                    Case EvvaLinComparer.STATE_NORMAL
                        If DoComparison(dataIn, normalComparor, normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_NORMAL
                        ElseIf DoComparison(dataIn, warningComparor, warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_WARNING
                        ElseIf DoComparison(dataIn, errorComparor, errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_ERROR
                        End If
                    Case EvvaLinComparer.STATE_WARNING
                        If DoComparison(dataIn, warningComparor, warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_WARNING
                        ElseIf DoComparison(dataIn, errorComparor, errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_ERROR
                        ElseIf DoComparison(dataIn, normalComparor, normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_NORMAL
                        End If
                    Case EvvaLinComparer.STATE_ERROR
                        If DoComparison(dataIn, errorComparor, errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_ERROR
                        ElseIf DoComparison(dataIn, warningComparor, warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_WARNING
                        ElseIf DoComparison(dataIn, normalComparor, normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_NORMAL
                        End If
                    Case Else
                        If DoComparison(dataIn, normalComparor, normalCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_NORMAL
                        ElseIf DoComparison(dataIn, warningComparor, warningCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_WARNING
                        ElseIf DoComparison(dataIn, errorComparor, errorCheck, noBlankExistsCheck, onlyPartialStringEquality) Then
                            Return EvvaLinComparer.STATE_ERROR
                        End If
                End Select
            End If

        Catch ex As Exception
            ' Logged by message only; the method then returns currentState.
            Logger?.Error("Exception occured in typed state based check: {0}", ex.Message)
        End Try
        ' Also reached when no condition in the selected order matched.
        Return currentState
    End Function
#End Region

#End Region

End Class
