' Stand-in for the DevExpress.Data.Filtering criteria types (CriteriaOperator, its operators and
' operands, ICriteriaVisitor, the custom function interfaces). Written from the callers in
' src/EvvaLinXpress/Control, not from the real library.
Imports DevExpress.Data.Filtering.Helpers

Namespace DevExpress.Data.Filtering

    ''' <summary>
    ''' Has a Visit only for these six node kinds; DevExpress also has nodes such as InOperator,
    ''' BetweenOperator and AggregateOperand, which cannot be built or visited with this stub.
    ''' </summary>
    Public Interface ICriteriaVisitor
        Function Visit(theOperator As GroupOperator) As Object
        Function Visit(theOperator As FunctionOperator) As Object
        Function Visit(theOperator As UnaryOperator) As Object
        Function Visit(theOperator As BinaryOperator) As Object
        Function Visit(theOperand As OperandValue) As Object
        Function Visit(theOperand As OperandProperty) As Object
    End Interface

    ''' <summary>
    ''' Nothing here overrides Equals or GetHashCode, so two separately built criteria with the same
    ''' content compare unequal, unlike DevExpress, whose criteria operators compare by structure.
    ''' </summary>
    Public MustInherit Class CriteriaOperator
        Private Shared ReadOnly CustomFunctions As New Dictionary(Of String, ICustomFunctionOperator)

        Public MustOverride Function Accept(visitor As ICriteriaVisitor) As Object

        ''' <summary>
        ''' The overrides below build only a new top node that shares its child operators with the
        ''' source, and no public Clone is offered, while Clone in DevExpress copies the whole tree.
        ''' </summary>
        Protected MustOverride Function CloneCommon() As CriteriaOperator

        ''' <summary>The criteria text, as Parse reads it back.</summary>
        Public Function LegacyToString() As String
            Return CriteriaToBasicStyleParameterlessProcessor.ToString(Me)
        End Function

        Public Overrides Function ToString() As String
            Return LegacyToString()
        End Function

        ''' <summary>Empty text gives Nothing; a ? reads as no value.</summary>
        Public Shared Function Parse(criteria As String) As CriteriaOperator
            Return New CriteriaParser(criteria).ParseAll()
        End Function

        Public Shared Sub RegisterCustomFunction(customFunction As ICustomFunctionOperator)
            SyncLock CustomFunctions
                CustomFunctions(customFunction.Name) = customFunction
            End SyncLock
        End Sub

        Public Shared Function UnregisterCustomFunction(customFunction As ICustomFunctionOperator) As Boolean
            SyncLock CustomFunctions
                Dim known As ICustomFunctionOperator = Nothing
                If CustomFunctions.TryGetValue(customFunction.Name, known) AndAlso known Is customFunction Then
                    Return CustomFunctions.Remove(customFunction.Name)
                End If
                Return False
            End SyncLock
        End Function

        Public Shared Operator Not(operand As CriteriaOperator) As CriteriaOperator
            Return New UnaryOperator(UnaryOperatorType.Not, operand)
        End Operator
    End Class

    Public Enum GroupOperatorType
        [And] = 0
        [Or] = 1
    End Enum

    Public Class GroupOperator
        Inherits CriteriaOperator

        Private ReadOnly _operands As New List(Of CriteriaOperator)

        Public Sub New()
        End Sub

        Public Sub New(type As GroupOperatorType, ParamArray operands As CriteriaOperator())
            Me.New(type, DirectCast(operands, IEnumerable(Of CriteriaOperator)))
        End Sub

        Public Sub New(type As GroupOperatorType, operands As IEnumerable(Of CriteriaOperator))
            OperatorType = type
            _operands.AddRange(operands)
        End Sub

        Public Property OperatorType As GroupOperatorType

        Public ReadOnly Property Operands As List(Of CriteriaOperator)
            Get
                Return _operands
            End Get
        End Property

        ''' <summary>Joins two criteria; Nothing on either side gives the other, and operands of
        ''' groups of the same type are flattened into one group.</summary>
        Public Shared Function Combine(type As GroupOperatorType, left As CriteriaOperator, right As CriteriaOperator) As CriteriaOperator
            If left Is Nothing Then Return right
            If right Is Nothing Then Return left
            Dim result As New GroupOperator(type)
            For Each side In {left, right}
                Dim group = TryCast(side, GroupOperator)
                If group IsNot Nothing AndAlso group.OperatorType = type Then
                    result.Operands.AddRange(group.Operands)
                Else
                    result.Operands.Add(side)
                End If
            Next
            Return result
        End Function

        Public Overrides Function Accept(visitor As ICriteriaVisitor) As Object
            Return visitor.Visit(Me)
        End Function

        Protected Overrides Function CloneCommon() As CriteriaOperator
            Return New GroupOperator(OperatorType, _operands)
        End Function
    End Class

    Public Enum BinaryOperatorType
        Equal
        NotEqual
        Greater
        GreaterOrEqual
        Less
        LessOrEqual
        [Like]
        BitwiseAnd
        BitwiseOr
        BitwiseXor
        Divide
        Minus
        Modulo
        Multiply
        Plus
    End Enum

    Public Class BinaryOperator
        Inherits CriteriaOperator

        Public Property LeftOperand As CriteriaOperator
        Public Property RightOperand As CriteriaOperator
        Public Property OperatorType As BinaryOperatorType

        Public Overrides Function Accept(visitor As ICriteriaVisitor) As Object
            Return visitor.Visit(Me)
        End Function

        Protected Overrides Function CloneCommon() As CriteriaOperator
            Return New BinaryOperator With {.LeftOperand = LeftOperand, .RightOperand = RightOperand, .OperatorType = OperatorType}
        End Function
    End Class

    Public Enum UnaryOperatorType
        [Not]
        IsNull
        BitwiseNot
        Minus
        [TryCast]
    End Enum

    Public Class UnaryOperator
        Inherits CriteriaOperator

        Public Sub New()
        End Sub

        Public Sub New(type As UnaryOperatorType, operand As CriteriaOperator)
            OperatorType = type
            Me.Operand = operand
        End Sub

        Public Property Operand As CriteriaOperator
        Public Property OperatorType As UnaryOperatorType

        Public Overrides Function Accept(visitor As ICriteriaVisitor) As Object
            Return visitor.Visit(Me)
        End Function

        Protected Overrides Function CloneCommon() As CriteriaOperator
            Return New UnaryOperator(OperatorType, Operand)
        End Function
    End Class

    ''' <summary>
    ''' Holds only a few of the DevExpress function types; names such as Iif, Concat or Upper are
    ''' missing, so the parser in CriteriaText.vb turns them into Custom calls with the name as
    ''' first operand, where DevExpress gives a built-in function.
    ''' </summary>
    Public Enum FunctionOperatorType
        Custom
        Contains
        EndsWith
        IsNullOrEmpty
        IsOutlookIntervalBeyondThisYear
        IsOutlookIntervalLaterThisYear
        IsOutlookIntervalLaterThisMonth
        IsOutlookIntervalNextWeek
        IsOutlookIntervalLaterThisWeek
        IsOutlookIntervalTomorrow
        IsOutlookIntervalToday
        IsOutlookIntervalYesterday
        IsOutlookIntervalEarlierThisWeek
        IsOutlookIntervalLastWeek
        IsOutlookIntervalEarlierThisMonth
        IsOutlookIntervalEarlierThisYear
        IsOutlookIntervalPriorThisYear
        StartsWith = 48
    End Enum

    ''' <summary>A function call. For Custom, Operands(0) is the OperandValue holding the name.</summary>
    Public Class FunctionOperator
        Inherits CriteriaOperator

        Private ReadOnly _operands As New List(Of CriteriaOperator)

        Public Sub New()
        End Sub

        Public Sub New(type As FunctionOperatorType, ParamArray operands As CriteriaOperator())
            OperatorType = type
            _operands.AddRange(operands)
        End Sub

        Public Property OperatorType As FunctionOperatorType

        Public ReadOnly Property Operands As List(Of CriteriaOperator)
            Get
                Return _operands
            End Get
        End Property

        Public Overrides Function Accept(visitor As ICriteriaVisitor) As Object
            Return visitor.Visit(Me)
        End Function

        Protected Overrides Function CloneCommon() As CriteriaOperator
            Return New FunctionOperator(OperatorType, _operands.ToArray())
        End Function
    End Class

    Public Class OperandProperty
        Inherits CriteriaOperator

        Public Sub New()
        End Sub

        Public Sub New(propertyName As String)
            Me.PropertyName = propertyName
        End Sub

        Public Property PropertyName As String

        Public Overrides Function Accept(visitor As ICriteriaVisitor) As Object
            Return visitor.Visit(Me)
        End Function

        Protected Overrides Function CloneCommon() As CriteriaOperator
            Return New OperandProperty(PropertyName)
        End Function
    End Class

    ''' <summary>Marks an absent value in XmlValue.</summary>
    Public NotInheritable Class NullValue
        Public Shared ReadOnly Value As New NullValue()

        Private Sub New()
        End Sub
    End Class

    ''' <summary>A value; ToString gives its criteria literal, such as 'text'.</summary>
    Public Class OperandValue
        Inherits CriteriaOperator

        Public Sub New()
        End Sub

        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Property Value As Object

        Public ReadOnly Property XmlValue As Object
            Get
                Return If(Value, NullValue.Value)
            End Get
        End Property

        Public Overrides Function Accept(visitor As ICriteriaVisitor) As Object
            Return visitor.Visit(Me)
        End Function

        Protected Overrides Function CloneCommon() As CriteriaOperator
            Return New OperandValue(Value)
        End Function
    End Class

    ''' <summary>A literal written in criteria text, as Parse gives it inside custom functions.</summary>
    Public Class ConstantValue
        Inherits OperandValue

        Public Sub New()
        End Sub

        Public Sub New(value As Object)
            MyBase.New(value)
        End Sub

        Protected Overrides Function CloneCommon() As CriteriaOperator
            Return New ConstantValue(Value)
        End Function
    End Class

    Public Interface ICustomFunctionOperator
        ReadOnly Property Name As String
        Function Evaluate(ParamArray operands As Object()) As Object
        Function ResultType(ParamArray operands As Type()) As Type
    End Interface

    ''' <summary>
    ''' Only Logical is defined; the DevExpress enum also has DateTime, Math, Text and All.
    ''' </summary>
    Public Enum FunctionCategory
        Logical
    End Enum

    Public Interface ICustomFunctionOperatorBrowsable
        Inherits ICustomFunctionOperator
        Function IsValidOperandCount(count As Integer) As Boolean
        Function IsValidOperandType(operandIndex As Integer, operandCount As Integer, type As Type) As Boolean
        ReadOnly Property MinOperandCount As Integer
        ReadOnly Property MaxOperandCount As Integer
        ReadOnly Property Description As String
        ReadOnly Property Category As FunctionCategory
    End Interface

End Namespace
