' Extends the DevExpress filter editor so clause and group nodes can hold operations and group
' types beyond the built-in ClauseType and GroupType enums. CustomClauseNode catches operation and
' field changes, sets how many extra operands a custom operation takes, and picks a default
' operation from the field's data type through its SearchControl's ObjectLookup.
' GroupTypeEnumHelper numbers the custom group types just above the largest GroupType value and
' maps them to and from menu strings. CustomGroupNode accepts those numbers as new node types.
' IsTrueFunction and IsFalseFunction are criteria functions; IsTrueFunction is registered through
' one shared instance.
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Filtering
Imports Interfaces
Imports Interfaces.EvvaLinObjectModel

Namespace EvvaLinXpress.Control

  ''' <summary>
  ''' Implements ICustomNode by re-exposing protected ClauseNode members, so the shared
  ''' BuildOperationAndValueElements can build the elements of any node that implements the
  ''' interface.
  ''' </summary>
  Public Class CustomClauseNode
    Inherits ClauseNode
    Implements ICustomNode

    ''' <summary>
    ''' Taken from the model in the constructor, so the model passed in must be a
    ''' CustomFilterTreeNodeModel or the DirectCast throws InvalidCastException.
    ''' </summary>
    Private _customSearchControl As SearchControl
    ''' <summary>
    ''' Re-entry guard for NodeChanged: it is False only while that method is changing the node's
    ''' Operation and AdditionalOperands.
    ''' </summary>
    Private canNodeChanged As Boolean = True

    Public Sub New(model As FilterTreeNodeModel)
      MyBase.New(model)
      _customSearchControl = DirectCast(model, CustomFilterTreeNodeModel).SearchControl
    End Sub

    ''' <summary>
    ''' After the base handling, a Between clause is turned into the custom IsTrue operation, and an
    ''' IsTrue clause loses all extra operands. If these changes raise NodeChanged again, the guard
    ''' makes the nested call do nothing.
    ''' </summary>
    Protected Overrides Sub NodeChanged(action As FilterChangedAction, node As Node) Implements ICustomNode.NodeChanged
      If canNodeChanged Then
        MyBase.NodeChanged(action, node)
        canNodeChanged = False
        Dim changedNode As Filtering.ClauseNode = DirectCast(node, Filtering.ClauseNode)
        If changedNode.Operation = ClauseType.Between Then
          changedNode.Operation = CType(ClauseTypeEnumHelper.IsTrue, ClauseType)
        End If
        ' Compares as Integer because IsTrue comes from ClauseTypeEnumHelper and may not be a
        ' named ClauseType member. This also catches the Between case just rewritten above.
        If CInt(changedNode.Operation) = ClauseTypeEnumHelper.IsTrue Then
          changedNode.AdditionalOperands.Clear()
        End If
        canNodeChanged = True
      End If
    End Sub

    ''' <summary>
    ''' Adds the operation element with a trailing space, then the value elements, then the "@+"
    ''' element when the node can take another collection item, and finally the "@-" element, in
    ''' that order.
    ''' </summary>
    Friend Shared Sub BuildOperationAndValueElements(node As ICustomNode)
      node.AddEditableElement(ElementType.Operation, "").TextAfter = " "
      node.BuildValueElements()

      If node.CanAddCollectionItem Then
        node.AddEditableElement(ElementType.NodeAdd, "@+")
      End If

      node.AddEditableElement(ElementType.NodeRemove, "@-")
    End Sub

    Protected Overrides Sub ChangeElement(element As NodeEditableElement, value As Object)
      ' Handles only operation values that ClauseType does not define, which are the custom
      ' ClauseTypeEnumHelper values. Built-in operations and every other element type go to the
      ' base class in the Else branch.
      If value IsNot Nothing AndAlso element.ElementType = ElementType.Operation AndAlso Not [Enum].IsDefined(GetType(ClauseType), value) Then
        Model.BeginUpdate()
        Me.Operation = DirectCast(value, ClauseType)
        ' Sets the extra operand count each custom operation needs: one for NotBeginsWith, HasRole
        ' and NotHasRole, none for IsTrue, IsFalse, IsAssigned and IsNotAssigned. Any other
        ' undefined value throws.
        Select Case CInt(value)
          Case ClauseTypeEnumHelper.NotBeginsWith

            FilterControlHelpers.ForceAdditionalParamsCount(AdditionalOperands, 1)

          Case ClauseTypeEnumHelper.IsTrue

            FilterControlHelpers.ForceAdditionalParamsCount(AdditionalOperands, 0)
          Case ClauseTypeEnumHelper.IsFalse

            FilterControlHelpers.ForceAdditionalParamsCount(AdditionalOperands, 0)

          Case ClauseTypeEnumHelper.IsAssigned

            FilterControlHelpers.ForceAdditionalParamsCount(AdditionalOperands, 0)

          Case ClauseTypeEnumHelper.IsNotAssigned

            FilterControlHelpers.ForceAdditionalParamsCount(AdditionalOperands, 0)

          Case ClauseTypeEnumHelper.HasRole

            FilterControlHelpers.ForceAdditionalParamsCount(AdditionalOperands, 1)
          Case ClauseTypeEnumHelper.NotHasRole

            FilterControlHelpers.ForceAdditionalParamsCount(AdditionalOperands, 1)

          Case Else

            Throw New NotImplementedException($"Unknown Clause Type: {CInt(value)}")

        End Select
        ' Raises the base change notification before EndUpdate closes the batch started by
        ' BeginUpdate.
        MyBase.NodeChanged(FilterChangedAction.OperationChanged)
        Model.EndUpdate(FilterChangedAction.OperationChanged, Me)
        ' Focus moves one element right only if that element is still on this node. When the move
        ' would leave the node, focus stays where it is.
        Dim nextFocusInfo = FocusInfo.OnRight()
        If nextFocusInfo.Node Is FocusInfo.Node Then
          FocusInfo = nextFocusInfo
        End If
      Else
        MyBase.ChangeElement(element, value)
      End If
    End Sub

    ''' <summary>
    ''' Runs when the user picks a new field. The whole change is wrapped in BeginUpdate/EndUpdate,
    ''' and the base handler runs only after EndUpdate.
    ''' </summary>
    Protected Overrides Sub ClauseNodeFirstOperandChanged(newProp As DevExpress.Data.Filtering.OperandProperty, elementIndex As Integer)
      Model.BeginUpdate()
      Dim prop = FilterProperties.GetProperty(newProp)
      ' When the new property needs a different node type, a new aggregate node (for list
      ' properties) or clause node is built with the new field, and focus is set to its first
      ' element.
      If IsRequireChangeNodeType(prop) Then
        Dim newNode As Filtering.ClauseNode
        If prop.IsList Then
          newNode = Model.CreateAggregateNode()
        Else
          newNode = Model.CreateClauseNode()
        End If
        newNode.FirstOperand = newProp
        Dim group = CType(ParentNode, GroupNode)
        newNode.ValidateAdditionalOperands()
        FocusInfo = New FilterControlFocusInfo(newNode, 0)
      Else
        'Get the default operation for the datatype to be filtered on
        Dim defaultOperation As ClauseType = Model.GetDefaultOperation(FilterProperties, FirstOperand)
        'Set the current first operand to the user specified first operand
        FirstOperand = newProp
        If defaultOperation = Me.Operation OrElse prop IsNot Nothing OrElse Not Model.IsValidClause(prop, Operation) Then
          ' Looks up the field's object model information by property name and yields Nothing when
          ' the name is not in ObjectLookup.
          Dim objectInfo As EvvaLinObjectModelInformation = If(_customSearchControl.ObjectLookup.ContainsKey(newProp.PropertyName), _customSearchControl.ObjectLookup(newProp.PropertyName), Nothing)
          If Not objectInfo Is Nothing Then
            ' The default clause comes from the field's data type. For example, a TypeBoolean
            ' field gets IsTrue; if IsTrue is outside ClauseType, CustomValidateAdditionalOperands
            ' leaves it with no extra operands.
            Operation = CType(GetDefaultClause(objectInfo.DataType), ClauseType)
            If [Enum].IsDefined(GetType(ClauseType), Operation) Then
              ValidateAdditionalOperands()
            Else
              CustomValidateAdditionalOperands()
            End If
          Else
            'Using some sane default
            Operation = ClauseType.Equals
            ValidateAdditionalOperands()
          End If

        End If


        ' Runs on both branches above, and also when the If condition is false and the operation
        ' was left unchanged.
        UpdateAdditionalOperands()
        ' Focus goes to the element after the field element that was just changed.
        FocusInfo = New FilterControlFocusInfo(Me, elementIndex + 1)
      End If
      Model.EndUpdate(FilterChangedAction.FieldNameChange, Me)


      MyBase.ClauseNodeFirstOperandChanged(newProp, elementIndex)
    End Sub

    ''' <summary>
    ''' Operand count for a custom operator reached through a field change: none for IsTrue and
    ''' IsAssigned, one for every other value.
    ''' </summary>
    Private Sub CustomValidateAdditionalOperands()

      Select Case CInt(Me.Operation)
        Case ClauseTypeEnumHelper.IsTrue, ClauseTypeEnumHelper.IsAssigned
          FilterControlHelpers.ForceAdditionalParamsCount(AdditionalOperands, 0)
        Case Else
          FilterControlHelpers.ForceAdditionalParamsCount(AdditionalOperands, 1)
      End Select
    End Sub

    ''' <summary>
    ''' Returns Integer instead of ClauseType because IsAssigned, IsTrue and HasRole come from
    ''' ClauseTypeEnumHelper and may not be ClauseType members. TypeAssigned, TypeBoolean and
    ''' TypeRole get their own operations; every other type, including unknown ones, gets Equals.
    ''' </summary>
    Private Function GetDefaultClause(dataType As EvvaLinObjectModelInformation.DataTypeEnum) As Integer
      Dim clause As Integer

      Select Case dataType
        Case EvvaLinObjectModelInformation.DataTypeEnum.TypeText
          clause = ClauseType.Equals
        Case EvvaLinObjectModelInformation.DataTypeEnum.TypeAssigned
          clause = ClauseTypeEnumHelper.IsAssigned
        Case EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
          clause = ClauseTypeEnumHelper.IsTrue
        Case EvvaLinObjectModelInformation.DataTypeEnum.TypeDate
          clause = ClauseType.Equals
        Case EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality
          clause = ClauseType.Equals
        Case EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber
          clause = ClauseType.Equals
        Case EvvaLinObjectModelInformation.DataTypeEnum.TypeRole
          clause = ClauseTypeEnumHelper.HasRole
        Case EvvaLinObjectModelInformation.DataTypeEnum.TypeVersion
          clause = ClauseType.Equals
        Case Else
          clause = ClauseType.Equals
      End Select
      Return clause
    End Function

    ''' <summary>
    ''' Public wrapper over the protected base method, exposed through ICustomNode.
    ''' </summary>
    Public Shadows Function AddEditableElement(operation As ElementType, text As String) As NodeEditableElement Implements ICustomNode.AddEditableElement
      Return MyBase.AddEditableElement(operation, text)
    End Function

    Public Shadows ReadOnly Property AdditionalOperands As IList(Of CriteriaOperator) Implements ICustomNode.AdditionalOperands
      Get
        Return MyBase.AdditionalOperands
      End Get
    End Property

    ''' <summary>
    ''' Calls the base ChangeElement directly, skipping this class's override and its handling of
    ''' custom operations.
    ''' </summary>
    Public Sub BaseChangeElement(element As NodeEditableElement, value As Object) Implements ICustomNode.BaseChangeElement
      MyBase.ChangeElement(element, value)
    End Sub

    Public Sub BuildValueElements() Implements ICustomNode.BuildValueElements
      MyBase.BuildValueElements()
    End Sub

    Public Shadows ReadOnly Property CanAddCollectionItem As Boolean Implements ICustomNode.CanAddCollectionItem
      Get
        Return MyBase.CanAddCollectionItem()
      End Get
    End Property

    ''' <summary>
    ''' Shadows the base FocusInfo, so code in this class that sets FocusInfo passes through here to
    ''' MyBase.FocusInfo.
    ''' </summary>
    Public Shadows Property FocusInfo As FilterControlFocusInfo Implements ICustomNode.FocusInfo
      Get
        Return MyBase.FocusInfo
      End Get
      Set(value As FilterControlFocusInfo)
        MyBase.FocusInfo = value
      End Set
    End Property

    ''' <summary>
    ''' Shadows the base Operation, so Me.Operation inside this class reads and writes the base
    ''' value through this property.
    ''' </summary>
    Public Shadows Property Operation As ClauseType Implements ICustomNode.Operation
      Get
        Return MyBase.Operation
      End Get
      Set(value As ClauseType)
        MyBase.Operation = value
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Holds the custom group type numbers as shared properties, and its private constructor stops it
  ''' being instantiated.
  ''' </summary>
  Public NotInheritable Class GroupTypeEnumHelper
    ''' <summary>
    ''' The largest value defined by GroupType. Each custom type adds a fixed offset to it, so none
    ''' collides with a built-in value. For example, if that maximum were 2, MemorySlots would be 3
    ''' and DeviceLibrary 12.
    ''' </summary>
    Private Shared ReadOnly BaseValue As Integer = Convert.ToInt32(System.Linq.Enumerable.Max(System.Linq.Enumerable.Cast(Of DevExpress.Data.Filtering.Helpers.GroupType)(System.Enum.GetValues(GetType(DevExpress.Data.Filtering.Helpers.GroupType)))))
    Private Sub New()

    End Sub

    Public Shared ReadOnly Property MemorySlots As Integer
      Get
        Return BaseValue + 1
      End Get
    End Property

    Public Shared ReadOnly Property Processes As Integer
      Get
        Return BaseValue + 2
      End Get
    End Property

    Public Shared ReadOnly Property Processors As Integer
      Get
        Return BaseValue + 3
      End Get
    End Property

    Public Shared ReadOnly Property Services As Integer
      Get
        Return BaseValue + 4
      End Get
    End Property

    Public Shared ReadOnly Property Applications As Integer
      Get
        Return BaseValue + 5
      End Get
    End Property

    Public Shared ReadOnly Property Tickets As Integer
      Get
        Return BaseValue + 6
      End Get
    End Property

    Public Shared ReadOnly Property Drives As Integer
      Get
        Return BaseValue + 7
      End Get
    End Property

    Public Shared ReadOnly Property ClientPasswords As Integer
      Get
        Return BaseValue + 8
      End Get
    End Property

    Public Shared ReadOnly Property LocationPasswords As Integer
      Get
        Return BaseValue + 9
      End Get
    End Property

    Public Shared ReadOnly Property DeviceLibrary As Integer
      Get
        Return BaseValue + 10
      End Get
    End Property

    ''' <summary>
    ''' Rebuilds the lookup on each call and returns String.Empty for a number that is not a custom
    ''' group type. The strings must match those in GetGroupTypeByMenuString, including the dotted
    ''' password names.
    ''' </summary>
    Public Shared Function GetMenuStringByGroupType(type As Integer) As String
      Dim lookup As New System.Collections.Generic.Dictionary(Of Integer, String) From {
                  {
                    MemorySlots,
                    "MemorySlots"
                  },
                  {
                    Processes,
                    "Processes"
                  },
                  {
                    Processors,
                    "Processors"
                  },
                  {
                    Services,
                    "Services"
                  },
                  {
                    Applications,
                    "Applications"
                  },
                  {
                    Tickets,
                    "Tickets"
                  },
                  {
                    Drives,
                    "Drives"
                  },
                  {
                    ClientPasswords,
                    "Client.Passwords"
                  },
                  {
                    LocationPasswords,
                    "Location.Passwords"
                  },
                  {
                    DeviceLibrary,
                    "DeviceLibrary"
                  }
                }

      If lookup.ContainsKey(type) Then
        Return lookup(type)
      Else
        Return String.Empty
      End If
    End Function

    ''' <summary>
    ''' The exact inverse of GetMenuStringByGroupType. It returns -1 for any string not in the
    ''' table, for example "Client Passwords" without the dot.
    ''' </summary>
    Public Shared Function GetGroupTypeByMenuString(str As String) As Integer
      Dim lookup As New System.Collections.Generic.Dictionary(Of String, Integer) From {
                  {
                    "MemorySlots",
                    MemorySlots
                  },
                  {
                    "Processes",
                    Processes
                  },
                  {
                    "Processors",
                    Processors
                  },
                  {
                    "Services",
                    Services
                  },
                  {
                    "Applications",
                    Applications
                  },
                  {
                    "Tickets",
                    Tickets
                  },
                  {
                    "Drives",
                    Drives
                  },
                  {
                    "Client.Passwords",
                    ClientPasswords
                  },
                  {
                    "Location.Passwords",
                    LocationPasswords
                  },
                  {
                    "DeviceLibrary",
                    DeviceLibrary
                  }
                }

      If lookup.ContainsKey(str) Then
        Return lookup(str)
      Else
        Return -1
      End If
    End Function

    ''' <summary>
    ''' True only for the ten custom group numbers; built-in GroupType values return False.
    ''' </summary>
    Public Shared Function IsValidType(input As Integer) As Boolean
      Dim check = {MemorySlots, Processes, Processors, Services, Applications, Tickets, Drives, ClientPasswords, LocationPasswords, DeviceLibrary}
      For Each item As Integer In check
        If input = item Then Return True
      Next
      Return False
    End Function
  End Class

  ''' <summary>
  ''' Lets a group node take a custom group type number as its NodeType.
  ''' </summary>
  Public Class CustomGroupNode
    Inherits GroupNode

    Public Sub New(model As FilterTreeNodeModel)
      MyBase.New(model)

    End Sub

    Protected Overrides Sub ChangeElement(element As NodeEditableElement, value As Object)
      ' A custom group type arrives as a KeyValuePair of menu string and number. Only the number
      ' is used, and any other value goes to the base class.
      If TypeOf value Is System.Collections.Generic.KeyValuePair(Of String, Integer) Then
        Dim val As KeyValuePair(Of String, Integer) = DirectCast(value, KeyValuePair(Of String, Integer))

        ' Throws before BeginUpdate, so an unknown number leaves the model outside an update
        ' batch.
        If Not GroupTypeEnumHelper.IsValidType(val.Value) Then
          Throw New NotImplementedException($"Unknown Group Node type: {val.Value}")
        End If

        Dim strVal = val.Key
        Dim intVal = val.Value
        Model.BeginUpdate()
        ' The number is cast to GroupType even though it lies above every defined member of that
        ' enum.
        MyBase.NodeType = CType(intVal, GroupType)
        Model.EndUpdate(FilterChangedAction.ValueChanged, Me)
      Else
        MyBase.ChangeElement(element, value)
      End If
    End Sub

  End Class

  Public Class CustomCriteriaToBasicStyleParameterlessProcessor
    Inherits CriteriaToBasicStyleParameterlessProcessor

    ''' <summary>
    ''' Shadows the inherited shared ToString, so a call made through this class's name reaches this
    ''' version instead of the base one.
    ''' </summary>
    Public Shared Shadows Function ToString(operand As DevExpress.Data.Filtering.CriteriaOperator) As String
      If TypeOf operand Is DevExpress.Data.Filtering.GroupOperator Then

        Dim groupOP As DevExpress.Data.Filtering.GroupOperator =
          DirectCast(operand, DevExpress.Data.Filtering.GroupOperator)

        [Enum].IsDefined(GetType(DevExpress.Data.Filtering.GroupOperatorType), groupOP.OperatorType)


      End If

      Return Nothing
    End Function

  End Class

  Public Class IsTrueFunction
    Implements DevExpress.Data.Filtering.ICustomFunctionOperatorBrowsable

    ''' <summary>
    ''' A single shared instance, so Unregister removes exactly the object that Register added.
    ''' </summary>
    Private Shared ReadOnly instance As New IsTrueFunction()
    Public Shared Sub Register()
      DevExpress.Data.Filtering.CriteriaOperator.RegisterCustomFunction(instance)
    End Sub

    Public Shared Function Unregister() As Boolean
      Return DevExpress.Data.Filtering.CriteriaOperator.UnregisterCustomFunction(instance)
    End Function

    ''' <summary>
    ''' The function name that criteria use to call it, taken from the IsTrue member name of
    ''' DataTypeComparersEnum.
    ''' </summary>
    Private FunctionName As String = EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue.ToString()
    ''' <summary>
    ''' Exactly one operand is accepted, and MinOperandCount and MaxOperandCount below agree with
    ''' this.
    ''' </summary>
    Public Function IsValidOperandCount(count As Integer) As Boolean Implements DevExpress.Data.Filtering.ICustomFunctionOperatorBrowsable.IsValidOperandCount
      Return count = 1
    End Function

    ''' <summary>
    ''' Only a Boolean operand is offered as valid, whatever its index or the operand count.
    ''' </summary>
    Public Function IsValidOperandType(operandIndex As Integer, operandCount As Integer, type As Type) As Boolean Implements DevExpress.Data.Filtering.ICustomFunctionOperatorBrowsable.IsValidOperandType
      Return type Is GetType(Boolean)
    End Function
    ReadOnly Property MaxOperandCount As Integer Implements DevExpress.Data.Filtering.ICustomFunctionOperatorBrowsable.MaxOperandCount
      Get
        Return 1
      End Get
    End Property
    ReadOnly Property MinOperandCount As Integer Implements DevExpress.Data.Filtering.ICustomFunctionOperatorBrowsable.MinOperandCount
      Get
        Return 1
      End Get
    End Property
    Public Function Evaluate(ParamArray operands As Object()) As Object Implements DevExpress.Data.Filtering.ICustomFunctionOperator.Evaluate
      ' Convert.ToBoolean returns False for a null operand, parses the strings "True" and "False",
      ' and throws FormatException for any other string.
      Return System.Convert.ToBoolean(operands(0))
    End Function
    ReadOnly Property Name As String Implements DevExpress.Data.Filtering.ICustomFunctionOperator.Name
      Get
        Return FunctionName
      End Get
    End Property
    Public Function ResultType(ParamArray operands As Type()) As Type Implements DevExpress.Data.Filtering.ICustomFunctionOperator.ResultType
      Return GetType(Boolean)
    End Function
    Public Sub New()
    End Sub

    ReadOnly Property Category As DevExpress.Data.Filtering.FunctionCategory Implements DevExpress.Data.Filtering.ICustomFunctionOperatorBrowsable.Category
      Get
        Return DevExpress.Data.Filtering.FunctionCategory.Logical
      End Get
    End Property

    ReadOnly Property Description As String Implements DevExpress.Data.Filtering.ICustomFunctionOperatorBrowsable.Description
      Get
        Return EvvaLinObjectModelInformation.DataTypeComparersEnum.IsTrue.ToString()
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Implements only ICustomFunctionOperator, so unlike IsTrueFunction it has no operand counts,
  ''' category or description for browsing.
  ''' </summary>
  Public Class IsFalseFunction
    Implements DevExpress.Data.Filtering.ICustomFunctionOperator
    Public Function Evaluate(ParamArray operands As Object()) As Object Implements DevExpress.Data.Filtering.ICustomFunctionOperator.Evaluate
      Return True
    End Function

    Public ReadOnly Property Name As String Implements DevExpress.Data.Filtering.ICustomFunctionOperator.Name
      Get
        Return "IsFalse"
      End Get
    End Property
    Public Function ResultType(ParamArray operands As Type()) As Type Implements DevExpress.Data.Filtering.ICustomFunctionOperator.ResultType
      Return GetType(Boolean)
    End Function


  End Class


End Namespace
