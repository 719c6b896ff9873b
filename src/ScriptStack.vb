''' <summary>
''' Wraps a non-generic last-in-first-out stack of ScriptStackObject entries, with helpers that
''' build and push request-token and calling-script entries. Peek and Pop return the most recently
''' pushed entry, and the underlying Stack throws InvalidOperationException when StackCount is zero.
''' </summary>
Public Class ScriptStack
    Private _scriptStack As System.Collections.Stack

    Public Sub New()
        _scriptStack = New System.Collections.Stack()
    End Sub

    Public ReadOnly Property StackCount() As Integer
        Get
            Return _scriptStack.Count
        End Get
    End Property

    Public Function Peek() As ScriptStackObject
        ' Each push method in this class pushes only ScriptStackObject values, so the Object
        ' returned by the stack converts back.
        Return _scriptStack.Peek()
    End Function

    Public Function Pop() As ScriptStackObject
        Return _scriptStack.Pop()
    End Function

    Public Sub PushRequestToken(ByVal g As Guid)
        ' Builds the same entry as ScriptStackObject.CreateRequestTokenObject.
        Dim requestTokenObject As New ScriptStackObject() With {
            .ObjectType = ScriptStackObject.StackObjectTypes.RequestToken,
            .ObjectGuid = g
        }

        _scriptStack.Push(requestTokenObject)
    End Sub

    Public Sub PushCurrentScriptInformation(ByVal csi As String)
        Dim currentScriptObject As ScriptStackObject = ScriptStackObject.CreateCurrentScriptInformationObject(csi)
        _scriptStack.Push(currentScriptObject)
    End Sub

    Public Sub PushScriptStackObject(ByVal sso As ScriptStackObject)
        _scriptStack.Push(sso)
    End Sub
End Class
