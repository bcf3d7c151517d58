Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

Public Class Arguments
    ' Variables
    Private Parameters As StringDictionary

    ' Constructor
    Public Sub New(ByVal args As String())
        Me.Parameters = New StringDictionary()
        ' Splits off a leading "-" or "--" and an "=" separator. The limit of 3 keeps any later
        ' "=" in the value, so "--a=b=c" gives "", "a", "b=c".
        Dim Spliter As New Regex("^-{1,2}|=", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        ' Strips one optional quote, single or double, from each end, so "'x y'" becomes x y.
        Dim Remover As New Regex("^['""]?(.*?)['""]?$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Dim Parameter As String = Nothing
        Dim Parts As String()

        ' Valid parameters forms:
        ' {-,/,--}param{ ,=,:}((",')value(",'))
        ' Examples: 
        ' -param1 value1 --param2 /param3:"Test-:-work" 
        '   /param4=happy -param5 '--=nice=--'
        For Each Txt As String In args
            ' Look for new parameters (.e.g. -,/ or --) and a
            ' possible enclosed value (e.g. "=")
            Parts = Spliter.Split(Txt, 3)

            ' 1 part is a bare value, 2 is a name alone after a dash, 3 is name=value. Parts(0) is
            ' the empty text before the dash.
            Select Case Parts.Length
                ' Found a value (for the last parameter 
                ' found (space separator))
                Case 1
                    If Not Parameter Is Nothing Then
                        ' The first occurrence of a name wins; later values for the same name are
                        ' dropped.
                        If Not Me.Parameters.ContainsKey(Parameter) Then
                            Parts(0) = Remover.Replace(Parts(0), "$1")
                            Me.Parameters.Add(Parameter, Parts(0))
                        End If
                        ' The value is consumed, so a second bare value is skipped.
                        Parameter = Nothing
                    End If

                    ' else Error: no parameter waiting for a value (skipped)
                    ' Found just a parameter
                Case 2
                    ' The last parameter is still waiting. 
                    ' With no value, set it to true.
                    If Not Parameter Is Nothing Then
                        If Not Me.Parameters.ContainsKey(Parameter) Then
                            ' A name followed by another name had no value, so it becomes a flag.
                            Me.Parameters.Add(Parameter, "true")
                        End If
                    End If
                    ' This name waits for the next argument as its value.
                    Parameter = Parts(1)
                    ' Found a parameter with a value
                Case 3
                    ' The last parameter is still waiting. 
                    ' With no value, set it to true.
                    If Not Parameter Is Nothing Then
                        If Not Me.Parameters.ContainsKey(Parameter) Then
                            Me.Parameters.Add(Parameter, "true")
                        End If
                    End If

                    ' Remove possible enclosing characters (",')
                    Parameter = Parts(1)
                    If Not Me.Parameters.ContainsKey(Parameter) Then
                        Parts(2) = Remover.Replace(Parts(2), "$1")
                        Me.Parameters.Add(Parameter, Parts(2))
                    End If

                    ' The value came inline, so nothing waits for the next argument.
                    Parameter = Nothing
            End Select
        Next
        ' In case a parameter is still waiting
        If Not Parameter Is Nothing Then
            ' A name in the last argument gets no value and becomes a flag.
            If Not Me.Parameters.ContainsKey(Parameter) Then Me.Parameters.Add(Parameter, "true")
        End If
    End Sub

    ' Retrieve a parameter value if it exists 
    Default Public ReadOnly Property Item(ByVal Param As String) As String
        Get
            ' StringDictionary keys are case-insensitive, so "-U" is found as "u". A missing name
            ' returns Nothing.
            Return (Me.Parameters(Param))
        End Get
    End Property
End Class
