''' <summary>
''' Does the test-script engine's part: reads lines "Object.Member arg1 arg2 ..." (arguments
''' separated by spaces, quoted when they hold spaces) from a file or standard input, calls the
''' member on one shared instance of that link class, and prints the return value and every ByRef
''' output. It is also the engine's utility object, printing serial-spy messages.
''' </summary>
Public Class Engine

    Private Shared ReadOnly Links As New Dictionary(Of String, Object)

    Public Sub DisplaySerialSpyMessage(ByVal Message As String)
        Console.WriteLine("  spy: " & Message)
    End Sub

    <STAThread>
    Public Shared Sub Main(ByVal Args As String())
        Dim Input As IO.TextReader = Console.In
        If Args.Length > 0 Then Input = New IO.StreamReader(Args(0))
        PhoneComm.ModuleGlobalVariables.EngineUtil = New Engine
        Dim Line As String = Input.ReadLine()
        Do While Line IsNot Nothing
            If Line.Trim() <> "" And Not Line.StartsWith("#") Then
                Console.WriteLine("> " & Line)
                Try
                    RunLine(Line)
                Catch ex As Exception
                    If TypeOf ex Is TargetInvocationException Then ex = ex.InnerException
                    Console.WriteLine("  error: " & ex.GetType().Name & ": " & ex.Message)
                End Try
            End If
            Line = Input.ReadLine()
        Loop
    End Sub

    ''' <summary>
    ''' The link named Name: the library's own shared instance where it keeps one, else one made on
    ''' first use.
    ''' </summary>
    Private Shared Function Link(ByVal Name As String) As Object
        If Not Links.ContainsKey(Name) Then
            Dim Field As FieldInfo = GetType(PhoneComm.ModuleGlobalVariables).GetField(Name)
            If Field IsNot Nothing Then
                Links(Name) = Field.GetValue(Nothing)
            Else
                Links(Name) = Activator.CreateInstance(GetType(PhoneComm.CommQC).Assembly.GetType("PhoneComm." & Name, True))
            End If
        End If
        Return Links(Name)
    End Function

    Private Shared Sub RunLine(ByVal Line As String)
        Dim Words As New List(Of String)
        For Each Word As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(Line, """([^""]*)""|(\S+)")
            Words.Add(Word.Groups(1).Value & Word.Groups(2).Value)
        Next
        Dim Target As Object = Link(Split(Words(0), ".")(0))
        Dim Member As String = Split(Words(0), ".")(1)
        Dim Args As List(Of String) = Words.GetRange(1, Words.Count - 1)

        Dim Method As MethodInfo = Nothing
        For Each m As MethodInfo In Target.GetType().GetMethods()
            If String.Equals(m.Name, Member, StringComparison.OrdinalIgnoreCase) And m.GetParameters().Length >= Args.Count Then Method = m
        Next
        If Method Is Nothing Then
            ' A field or property: printed, or set when a value is given.
            If Args.Count = 0 Then
                Console.WriteLine("  = " & CStr(CallByName(Target, Member, CallType.Get)))
            Else
                CallByName(Target, Member, CallType.Let, Args(0))
                Console.WriteLine("  set")
            End If
            Exit Sub
        End If

        Dim Params As ParameterInfo() = Method.GetParameters()
        Dim Values(Params.Length - 1) As Object
        For i As Integer = 0 To Params.Length - 1
            Dim ParamType As Type = Params(i).ParameterType
            If ParamType.IsByRef Then ParamType = ParamType.GetElementType()
            If i < Args.Count Then
                Values(i) = Convert.ChangeType(Args(i), ParamType)
            ElseIf Params(i).IsOptional Then
                Values(i) = Params(i).DefaultValue
            ElseIf ParamType.IsValueType Then
                Values(i) = Activator.CreateInstance(ParamType)
            Else
                Values(i) = ""
            End If
        Next
        Dim Result As Object = Method.Invoke(Target, Values)
        If Method.ReturnType IsNot GetType(Void) Then
            Console.WriteLine("  = " & If(Result Is Nothing, "", If(Result.GetType().IsEnum, CInt(Result) & " (" & Result.ToString() & ")", Result.ToString())))
        End If
        For i As Integer = 0 To Params.Length - 1
            If Params(i).ParameterType.IsByRef Then Console.WriteLine("  " & Params(i).Name & " = " & CStr(Values(i)))
        Next
    End Sub

End Class
