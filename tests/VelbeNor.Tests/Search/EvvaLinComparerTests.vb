Imports System.Globalization
Imports System.Threading
Imports EvvaLin.Interfaces.Localization
Imports C = VelbeNor.EvvaLinComparer.Comparers

Namespace Search

    ''' <summary>
    ''' Calls the shared EvvaLinComparer directly: string comparisons, typed and generic
    ''' comparisons, state-based checks, and the option texts and codes.
    ''' </summary>
    Public Class EvvaLinComparerTests
        Implements IDisposable

        ''' <summary>
        ''' The culture is captured at construction so Dispose can put it back. xUnit makes a new
        ''' instance for each test and disposes it afterward.
        ''' </summary>
        Private ReadOnly _culture As CultureInfo = Thread.CurrentThread.CurrentCulture

        Public Sub New()
            ' With the invariant culture, the string-form checks parse numbers and dates the same
            ' way on any machine.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Thread.CurrentThread.CurrentCulture = _culture
        End Sub

        Private Shared Function Cmp(a As String, c As C, b As String, Optional noBlank As Boolean = False, Optional partialText As Boolean = False) As Boolean
            ' The comparer is passed as its integer value, the form DoComparison takes here.
            Return EvvaLinComparer.DoComparison(a, CInt(c), b, noBlank, partialText)
        End Function

        Private Shared Function TV(value As String, type As EvvaLinComparer.ValueType, Optional culture As String = "") As EvvaLinComparer.TypedComparisonValue
            ' An empty culture name gives the invariant culture, so only the de-DE and en-US calls
            ' parse with a local format.
            Return New EvvaLinComparer.TypedComparisonValue(value, type, New CultureInfo(culture))
        End Function

        Private Class PrefixLocalization
            Implements ILocalizationService
            Public Function GetString(category As String, key As String, returnKeyWhenMissing As Boolean) As String Implements ILocalizationService.GetString
                ' Returning "category/key" lets a test see exactly which category and key were
                ' asked for.
                Return category & "/" & key
            End Function
        End Class

        <Fact>
        Public Sub TextComparison_EachComparer()
            ' Exists treats whitespace-only text as blank. With noBlank set, empty text counts as
            ' present and "-9999" counts as absent.
            Assert.Equal({True, False, True, False}, {Cmp("x", C.Exists, ""), Cmp(" ", C.Exists, ""), Cmp("", C.Exists, "", True), Cmp("-9999", C.Exists, "", True)})
            ' Missing mirrors Exists: blank text is missing, and with noBlank so is "-9999".
            Assert.Equal({True, True}, {Cmp("  ", C.Missing, ""), Cmp("-9999", C.Missing, "", True)})
            ' Equality and order: number, then version, then date, then lowered text.
            Assert.Equal({True, True, True, False, True}, {Cmp("1.0", C.Equals, "1"), Cmp("2020-01-02", C.Equals, "2020-01-02 00:00"), Cmp("ABC ", C.Equals, "abc"),
                                                           Cmp("Running (pid 4)", C.Equals, "running"), Cmp("Running (pid 4)", C.Equals, "running", partialText:=True)})
            ' partialText also affects NotEquals, so "Running (pid 4)" is not unequal to
            ' "running". "1.9.0" and "1.10.0" differ once read as versions.
            Assert.Equal({True, False, True}, {Cmp("2", C.NotEquals, "3"), Cmp("Running (pid 4)", C.NotEquals, "running", partialText:=True), Cmp("1.9.0", C.NotEquals, "1.10.0")})
            ' Order follows the same cascade: versions compare part by part (9 < 10), "10" beats
            ' "9" as numbers rather than as text, and plain text compares by characters.
            Assert.Equal({True, True, True, True, True}, {Cmp("1.9.0", C.LessThan, "1.10.0"), Cmp("10", C.GreaterThan, "9"), Cmp("abd", C.GreaterThan, "abc"),
                                                          Cmp("3", C.LessThanOrEqual, "3"), Cmp("2020-02-01", C.GreaterThanOrEqual, "2020-01-31")})
            ' Contains and NotContains ignore case.
            Assert.Equal({True, False}, {Cmp("Hello World", C.Contains, "WORLD"), Cmp("Hello World", C.NotContains, "world")})
            ' InSet splits on commas and trims each entry, so " b" matches "b". An empty value
            ' does not match the empty entry between two commas, yet it counts as not in {a}.
            Assert.Equal({True, False, True}, {Cmp("b", C.InSet, "a, b,,c"), Cmp("", C.InSet, "a,,b"), Cmp("", C.NotInSet, "a")})
            ' Between takes "x AND y" in either case and includes its lower bound. With bounds
            ' reversed (10 and 5), 7 is not inside.
            Assert.Equal({True, False, False}, {Cmp("5", C.Between, "5 AND 10"), Cmp("11", C.Between, "5 and 10"), Cmp("7", C.Between, "10 and 5")})
            ' RegexLike ignores case. An invalid pattern such as "(" makes both RegexLike and
            ' NotRegexLike False instead of throwing.
            Assert.Equal({True, False, False, False}, {Cmp("Abc123", C.RegexLike, "^abc\d+$"), Cmp("Abc123", C.NotRegexLike, "^abc\d+$"),
                                                        Cmp("a", C.RegexLike, "("), Cmp("a", C.NotRegexLike, "(")})
            ' Anything is True for empty text but False for Nothing. NeverMatch and StateBased are
            ' always False here.
            Assert.Equal({True, False, False, False}, {Cmp("", C.Anything, ""), Cmp("", C.NeverMatch, ""), Cmp("1", C.StateBased, "1"), Cmp(Nothing, C.Anything, "")})
        End Sub

        <Fact>
        Public Sub TypedAndGenericComparison_ParseByTypeAndCulture()
            Dim n = EvvaLinComparer.ValueType.Numeric
            Dim v = EvvaLinComparer.ValueType.Version
            ' "1.234,5" read in de-DE is 1234.5, which is above 999.
            Assert.True(EvvaLinComparer.DoComparison(TV("1.234,5", n, "de-DE"), C.GreaterThan, TV("999", n)))
            ' Each side parses in its own culture: 31 Dec 2020 against 30 Dec 2020.
            Assert.True(EvvaLinComparer.DoComparison(TV("31.12.2020", EvvaLinComparer.ValueType.DateTime, "de-DE"), C.GreaterThan, TV("12/30/2020", EvvaLinComparer.ValueType.DateTime, "en-US")))
            ' As versions 1.10 is above 1.9; as text (numbers) it is below.
            Assert.True(EvvaLinComparer.DoComparison(TV("1.10", v), C.GreaterThan, TV("1.9", v)))
            ' As plain strings both read as numbers, 1.1 against 1.9, so the same pair gives the
            ' opposite result.
            Assert.False(Cmp("1.10", C.GreaterThan, "1.9"))
            ' The typed Between accepts only lowercase "and", unlike the string form above. Typed
            ' InSet parses each entry as a version.
            Assert.Equal({True, False, True, False}, {EvvaLinComparer.DoComparison(TV("7", n), C.Between, TV("5 and 10", n)),
                                                       EvvaLinComparer.DoComparison(TV("7", n), C.Between, TV("5 AND 10", n)),
                                                       EvvaLinComparer.DoComparison(TV("2.0", v), C.InSet, TV("1.0,2.0", v)),
                                                       EvvaLinComparer.DoComparison(TV("2.0", v), C.NotInSet, TV("1.0,2.0", v))})
            ' Different types, a comparer the typed form lacks, and the string form.
            Assert.False(EvvaLinComparer.DoComparison(TV("1", n), C.Equals, TV("1", EvvaLinComparer.ValueType.Varchar)))
            ' The typed form has no Contains for numeric values and returns False. For Varchar
            ' values it matches regardless of case.
            Assert.False(EvvaLinComparer.DoComparison(TV("12", n), C.Contains, TV("1", n)))
            Assert.True(EvvaLinComparer.DoComparison(TV("ABC", EvvaLinComparer.ValueType.Varchar), C.Contains, TV("b", EvvaLinComparer.ValueType.Varchar)))
            ' In the generic overload, InSet on a single value is False, while plain ordering
            ' works.
            Assert.Equal({True, False}, {EvvaLinComparer.DoComparison(Of Integer)(3, C.LessThanOrEqual, 3), EvvaLinComparer.DoComparison(Of Integer)(3, C.InSet, 3)})
        End Sub

        <Fact>
        Public Sub StateBasedCheck_KeepsTheCurrentStateWhileItHolds()
            ' Normal below 80, warning 70 to 90, error above 90.
            Dim check = Function(state As Integer, value As String) EvvaLinComparer.DoStateBasedCheck(state, value, C.LessThan, "80", C.Between, "70 and 90", C.GreaterThan, "90")
            ' State moves only when the current state's condition stops holding. From warning, 75
            ' stays warning because it lies between 70 and 90. From normal, 85 becomes warning.
            ' From error, 85 drops to warning and 50 to normal. From installing, 50 resolves to
            ' normal. With Nothing, error holds.
            Assert.Equal({EvvaLinComparer.STATE_NORMAL, EvvaLinComparer.STATE_WARNING, EvvaLinComparer.STATE_WARNING, EvvaLinComparer.STATE_ERROR,
                          EvvaLinComparer.STATE_WARNING, EvvaLinComparer.STATE_NORMAL, EvvaLinComparer.STATE_NORMAL, EvvaLinComparer.STATE_ERROR},
                         {check(EvvaLinComparer.STATE_NORMAL, "75"), check(EvvaLinComparer.STATE_WARNING, "75"), check(EvvaLinComparer.STATE_NORMAL, "85"),
                          check(EvvaLinComparer.STATE_WARNING, "95"), check(EvvaLinComparer.STATE_ERROR, "85"), check(EvvaLinComparer.STATE_ERROR, "50"),
                          check(EvvaLinComparer.STATE_INSTALLING, "50"), check(EvvaLinComparer.STATE_ERROR, Nothing)})

            ' Typed: versions, so 2.9 is below 2.10.
            Dim v = EvvaLinComparer.ValueType.Version
            ' Thresholds: normal at 2.10 or above, warning below 2.10, error below 2.0, all
            ' compared as versions.
            Dim typed = Function(state As Integer, value As EvvaLinComparer.TypedComparisonValue) EvvaLinComparer.DoStateBasedCheck(state, value,
                            C.GreaterThanOrEqual, TV("2.10", v), C.LessThan, TV("2.10", v), C.LessThan, TV("2.0", v))
            ' 2.9 is below 2.10 as a version, so normal turns to warning. 1.5 stays in error. A
            ' Numeric value against Version thresholds fails every comparison, as with the type
            ' mismatch above, so the state stays normal.
            Assert.Equal({EvvaLinComparer.STATE_WARNING, EvvaLinComparer.STATE_ERROR, EvvaLinComparer.STATE_NORMAL},
                         {typed(EvvaLinComparer.STATE_NORMAL, TV("2.9", v)), typed(EvvaLinComparer.STATE_ERROR, TV("1.5", v)),
                          typed(EvvaLinComparer.STATE_NORMAL, TV("2.9", EvvaLinComparer.ValueType.Numeric))})
        End Sub

        <Fact>
        Public Sub Texts_CodesLocalizedAndHelp()
            Dim all = [Enum].GetValues(GetType(C)).Cast(Of C)().ToList()
            ' There is one option text per enum member.
            Assert.Equal(all.Count, EvvaLinComparer.GetDictionaryOfOptions().Count)
            Assert.Equal("Between xx and yy", EvvaLinComparer.GetDictionaryOfOptions()(C.Between))
            ' Passing IsUnaryComparer as the filter keeps four codes.
            Assert.Equal({0, 6, 12, 17}, EvvaLinComparer.GetDictionaryOfOptions(AddressOf EvvaLinComparer.IsUnaryComparer).Keys.OrderBy(Function(k) k))
            Dim localized = EvvaLinComparer.GetLocalizedDictionaryOfOptions(New PrefixLocalization)
            Assert.Equal("ComparerData/GreaterThanOrEqual", localized(C.GreaterThanOrEqual))
            ' StateBased is the only comparer that IsBasicComparer rejects.
            Assert.Equal({CInt(C.StateBased)}, EvvaLinComparer.GetLocalizedDictionaryOfOptions(New PrefixLocalization, Function(x) Not EvvaLinComparer.IsBasicComparer(x)).Keys)
            Assert.All(all, Sub(x)
                                Assert.NotEmpty(EvvaLinComparer.GetComparisonHelperText(x))
                                ' Each short code, upper-cased, converts back to the same member,
                                ' so code parsing ignores case.
                                Assert.Equal(x, EvvaLinComparer.ConvertTextComparerToEnum(EvvaLinComparer.GetTextComparorFromEnum(x).ToUpper()))
                            End Sub)
            Assert.Equal("ge", EvvaLinComparer.GetTextComparorFromEnum(C.GreaterThanOrEqual))
            ' An unknown text code and an out-of-range value both throw.
            Assert.ThrowsAny(Of Exception)(Function() EvvaLinComparer.ConvertTextComparerToEnum("zz"))
            Assert.ThrowsAny(Of Exception)(Function() EvvaLinComparer.GetTextComparorFromEnum(99))
        End Sub

    End Class

End Namespace
