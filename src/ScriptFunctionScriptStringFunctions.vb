' Applies one of a set of numbered string operations to up to three text parameters. It writes the
' outcome to the internal %stringresult% variable, and also to a script variable when the fifth
' parameter names one. Numeric arguments are converted with CInt, and conversion or range errors
' reach the outer catch, which logs the message and returns a failure result. Codes 16 to 22 catch
' their own errors and yield an empty string instead, so the step still succeeds. An unrecognised
' code also writes an empty string and succeeds.
Imports System.Web

Public Class ScriptFunctionScriptStringFunctions

    Inherits ScriptFunctionBase

    Public Sub New()
        MyBase.New(PackedScript.FunctionIdentifiers.ScriptStringFunctions)
    End Sub

    Public Overrides Function ExecuteScriptFunction(ByVal host As IScriptProcessingUnitHost,
                                                    ByVal scriptInstance As IScriptInstance,
                                                    ByVal parameters As ScriptParameters,
                                                    ByVal token As String) As ScriptFunctionResult
        Try
            Dim vResult As String = ""
            Dim vCommandName As String = parameters.ProcessedParameters(0)
            Dim vParam1 As String = parameters.ProcessedParameters(1)
            Dim vParam2 As String = parameters.ProcessedParameters(2)
            Dim vParam3 As String = parameters.ProcessedParameters(3)
            Dim vVarName As String = parameters.ProcessedParameters(4)
            Select Case vCommandName
                Case "0"
                    'string.Left
                    vResult = Strings.Left(vParam1, CInt(vParam2))
                Case "1"
                    'string.Right
                    vResult = Strings.Right(vParam1, CInt(vParam2))
                ' Param3 is the 1-based start and param2 is the length. "abcdef" with start 2 and
                ' length 3 gives "bcd", and a length of zero or less takes the rest of the string.
                Case "2"
                    'string.Mid
                    If CInt(vParam2) > 0 Then
                        vResult = Strings.Mid(vParam1, CInt(vParam3), CInt(vParam2))
                    Else
                        vResult = Strings.Mid(vParam1, CInt(vParam3))
                    End If
                ' Upper-cases the first param2 characters, so "hello" with 2 gives "HEllo". A
                ' count beyond the string's length makes Substring throw, and a count of zero or
                ' less upper-cases the whole string.
                Case "3"
                    'string.Ucase (First Character only)
                    If CInt(vParam2) > 0 Then
                        vResult = vParam1.Substring(0, CInt(vParam2)).ToUpper() & vParam1.Substring(CInt(vParam2))
                    Else
                        vResult = vParam1.ToUpper()
                    End If
                ' Follows the same rules as code 3 but lower-cases instead.
                Case "4"
                    'string.Lcase (First Character only)
                    If CInt(vParam2) > 0 Then
                        vResult = vParam1.Substring(0, CInt(vParam2)).ToLower() & vParam1.Substring(CInt(vParam2))
                    Else
                        vResult = vParam1.ToLower()
                    End If
                Case "5"
                    'string.Reverse
                    vResult = Strings.StrReverse(vParam1)
                Case "6"
                    'string.Trim
                    vResult = vParam1.Trim()
                ' Returns the zero-based position as text, or "-1" when the substring is absent.
                ' For example, "hello" with "l" gives "2".
                Case "7"
                    'string.Index Of the substring
                    vResult = vParam1.IndexOf(vParam2).ToString()
                Case "8"
                    'string.last index of substring
                    vResult = vParam1.LastIndexOf(vParam2).ToString()
                ' The argument order is the reverse of the parameter order: occurrences of param3
                ' are replaced by param2. An empty param3 makes Replace throw.
                Case "9"
                    'string.replace(substring,replacement substring)
                    vResult = vParam1.Replace(vParam3, vParam2)
                ' Inserts param2 at the zero-based position param3, so "abc" with "X" at 1 gives
                ' "aXbc".
                Case "10"
                    'string.insert(position,insert string)
                    vResult = vParam1.Insert(CInt(vParam3), vParam2)
                Case "11"
                    'escape data string (URL encoder)
                    vResult = Uri.EscapeDataString(vParam1)
                Case "12"
                    'unescape data string (URL decoder)
                    vResult = Uri.UnescapeDataString(vParam1)
                Case "13"
                    'HtmlEncode
                    vResult = HttpUtility.HtmlEncode(vParam1)
                Case "14"
                    'HtmlDecode
                    vResult = HttpUtility.HtmlDecode(vParam1)
                Case "15"
                    'escapestringforsql
                    vResult = StringUtilities.EscapeStringForSql(vParam1)
                ' Param2 configures the security object and param1 is the text to encrypt. Any
                ' error yields an empty result.
                Case "16"
                    'Encrypt
                    Try
                        Dim vSecurity As New EvvaLinSecurity(vParam2)
                        vResult = vSecurity.Encrypt(vParam1)
                    Catch
                        vResult = ""
                    End Try
                Case "17"
                    'Decrypt
                    Try
                        Dim vSecurity As New EvvaLinSecurity(vParam2)
                        vResult = vSecurity.Decrypt(vParam1)
                    Catch
                        vResult = ""
                    End Try
                Case "18"
                    'StringEncode
                    Try
                        vResult = StringUtilities.EvvaLinStringEncode(vParam1)
                    Catch
                        vResult = ""
                    End Try
                Case "19"
                    'StringDecode
                    Try
                        vResult = StringUtilities.EvvaLinStringDecode(vParam1)
                    Catch
                        vResult = ""
                    End Try
                ' Param2 and param3 are passed together with a fixed phrase. Decryption at code 21
                ' takes only param3, so param2 does not reach it.
                Case "20"
                    Try
                        vResult = EvvaLinHash.Encrypt(vParam1, vParam2, vParam3, "<HASH_PASSPHRASE>")
                    Catch
                        vResult = ""
                    End Try
                Case "21"
                    'HashDecrypt
                    Try
                        vResult = EvvaLinHash.Decrypt(vParam1, vParam3, "<HASH_PASSPHRASE>")
                    Catch
                        vResult = ""
                    End Try
                ' Splits param1 on the first character of param2 and returns the token at the
                ' zero-based index param3. For example, "a,b,c" with "," and 1 gives "b".
                Case "22"
                    'GetTokenFromString
                    Try
                        ' IIf evaluates both of its branches, so an empty separator makes
                        ' vParam2(0) throw and the catch returns an empty string.
                        Dim vStrings() As String = vParam1.Split(CChar(IIf(String.IsNullOrEmpty(vParam2), Nothing, vParam2(0))))
                        If IsNumeric(vParam3) Then
                            ' An index past the last token, or a non-numeric index, gives an empty
                            ' string. A negative index throws and is caught the same way.
                            If vStrings.Length > CInt(vParam3) Then
                                vResult = vStrings(CInt(vParam3))
                            Else
                                vResult = ""
                            End If
                        Else
                            vResult = ""
                        End If
                    Catch
                        vResult = ""
                    End Try
            End Select
            scriptInstance.SetInternalVariableValue("%stringresult%", vResult)
            If vVarName <> "" Then _
                scriptInstance.SetScriptVariableValue(ScriptUtilities.ConvertToScriptVariableName(vVarName),
                                                      vResult, host)
            Return ScriptFunctionResult.CreateSuccessResult(True)
        Catch ex As Exception
            host.LogErrorMessage("Script error in ScriptStringFunctions: " & ex.Message)
        End Try
        Return ScriptFunctionResult.CreateFailureResult("Script String Manipulation Failed")
    End Function

    Public Overrides Function DescribeScriptParameters(ByVal host As IScriptProcessingUnitHost,
                                                       ByVal scriptInstance As IScriptInstance,
                                                       ByVal scriptParameters As ScriptParameters) As String
        Return StandardDescribeParameters(scriptParameters, "Operator", "ValueOne", "ValueTwo", "ValueThree", "Variable")
    End Function
End Class
