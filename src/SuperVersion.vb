' Holds a dotted version number as an ordered list of integers, built from text, a System.Version,
' separate integers, or a default of 0.0. Parts are read by index, and CompareTo compares them
' part by part, counting a missing trailing part as zero, so 1.2 equals 1.2.0. All six comparison
' operators delegate to CompareTo. ToStandardizedString trims trailing zero parts but keeps at
' least two parts.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class SuperVersion
    Implements IComparable

    ''' <summary>
    ''' The parts in order, most significant first. Every constructor assigns this list, so it is
    ''' never Nothing afterwards.
    ''' </summary>
    Private myVersionNumbers As List(Of Integer)
    Private Const EXCEPTION_MESSAGE As String = "Error - Version must be in format a, a.b, a.b.c, etc..."

    Public Sub New()
        myVersionNumbers = New List(Of Integer)()
        ' No text gives the same 0.0 as the parameterless constructor.
        myVersionNumbers.Add(0)
        myVersionNumbers.Add(0)
    End Sub

    Public Sub New(versionText As String)
        myVersionNumbers = New List(Of Integer)()
        Try
            If Not String.IsNullOrEmpty(versionText) Then
                Dim singleNumber As Integer
                ' Plain integer text such as "7" gives a single part. The regex below needs at
                ' least one period, so it would not match "7".
                If Integer.TryParse(versionText, singleNumber) Then
                    myVersionNumbers.Add(singleNumber)
                Else
                    ' Takes the first run of two or more dotted numbers, so "v1.2.3-beta" gives
                    ' "1.2.3". If nothing matches, splitting the empty result yields one empty
                    ' item and CInt throws, which the Catch turns into the format error.
                    Dim extractedString As String = Regex.Match(versionText, "\d+(\.\d+)+").ToString()
                    For Each matchingText As String In extractedString.Split("."c)
                        Dim currentValue As Integer = CInt(matchingText)
                        myVersionNumbers.Add(currentValue)
                    Next
                End If
            Else
                myVersionNumbers.Add(0)
                myVersionNumbers.Add(0)
            End If
        Catch ex As Exception
            ' Any failure, such as a missing match or a part too large for Integer, ends up here.
            ' The original exception is discarded.
            Throw New Exception(EXCEPTION_MESSAGE)
        End Try
    End Sub

    ''' <summary>
    ''' Always four parts. Version reports an unset Build or Revision as -1, which is stored as
    ''' 0.
    ''' </summary>
    Public Sub New(windowsVersion As Version)
        myVersionNumbers = New List(Of Integer)()
        myVersionNumbers.Add(windowsVersion.Major)
        myVersionNumbers.Add(windowsVersion.Minor)
        myVersionNumbers.Add(Math.Max(0, windowsVersion.Build))
        myVersionNumbers.Add(Math.Max(0, windowsVersion.Revision))
    End Sub

    ''' <summary>
    ''' A call with no arguments gives zero parts. ToString then returns "", and the object compares
    ''' equal to 0.0.
    ''' </summary>
    Public Sub New(ParamArray versioNumbers As Integer())
        myVersionNumbers = New List(Of Integer)()
        For Each singleValue As Integer In versioNumbers
            myVersionNumbers.Add(singleValue)
        Next
    End Sub

    Public Overrides Function ToString() As String
        Dim returnString As New StringBuilder()
        Dim showPeriod As Boolean = False
        For Each singlePart As Integer In myVersionNumbers
            If showPeriod Then returnString.Append(".")
            returnString.Append(singlePart.ToString())
            showPeriod = True
        Next
        Return returnString.ToString()
    End Function

    Public ReadOnly Property VersionNumberCount As Integer
        Get
            Return myVersionNumbers.Count
        End Get
    End Property

    Public Function GetVersionPart(index As Integer) As Integer
        If index >= myVersionNumbers.Count _
            OrElse index < 0 Then
            Throw New Exception("Invalid index for version part")
        End If
        Return myVersionNumbers(index)
    End Function

    Public Function ToStandardizedString() As String
        Return Regex.Replace(Me.ToString(), "(?<=\..*?)(\.0+)+$", "")
    End Function

    ''' <summary>
    ''' Returns the difference of the first unequal part, not just its sign. For example, 1.5
    ''' against 1.2.9 returns 5 - 2 = 3. Nothing returns 1, and an argument of another type makes
    ''' CType throw.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim maxSuperVersionNumberCount As Integer
        Dim superVersionNumberCount As Integer = 0
        Dim versionCheck As SuperVersion = CType(obj, SuperVersion)
        If versionCheck Is Nothing Then Return 1
        Dim currentDifference As Integer
        Dim thisVersionPart, otherVersionPart As Integer
        maxSuperVersionNumberCount = If(Me.VersionNumberCount > versionCheck.VersionNumberCount, Me.VersionNumberCount, versionCheck.VersionNumberCount)
        While superVersionNumberCount < maxSuperVersionNumberCount
            If superVersionNumberCount < Me.VersionNumberCount Then
                thisVersionPart = Me.GetVersionPart(superVersionNumberCount)
            Else
                thisVersionPart = 0
            End If
            If superVersionNumberCount < versionCheck.VersionNumberCount Then
                otherVersionPart = versionCheck.GetVersionPart(superVersionNumberCount)
            Else
                otherVersionPart = 0
            End If
            currentDifference = thisVersionPart - otherVersionPart
            If currentDifference <> 0 Then
                Return currentDifference
            End If
            superVersionNumberCount += 1
        End While
        Return 0
    End Function

    ''' <summary>
    ''' The left operand must not be Nothing, because its CompareTo is called directly.
    ''' </summary>
    Public Shared Operator <(left As SuperVersion, right As SuperVersion) As Boolean
        Return left.CompareTo(right) < 0
    End Operator

    Public Shared Operator >(left As SuperVersion, right As SuperVersion) As Boolean
        Return left.CompareTo(right) > 0
    End Operator

    Public Shared Operator <=(left As SuperVersion, right As SuperVersion) As Boolean
        Return left.CompareTo(right) <= 0
    End Operator

    Public Shared Operator >=(left As SuperVersion, right As SuperVersion) As Boolean
        Return left.CompareTo(right) >= 0
    End Operator

    Public Shared Operator =(left As SuperVersion, right As SuperVersion) As Boolean
        Return left.CompareTo(right) = 0
    End Operator

    Public Shared Operator <>(left As SuperVersion, right As SuperVersion) As Boolean
        Return left.CompareTo(right) <> 0
    End Operator
End Class
