' Stand-in for the BricsCAD program: mono Bricscad.exe plugin.dll [drawing.dwg]
' opens the drawing (else an empty one) as the active document, loads the plug-in as NETLOAD does,
' then reads LISP calls from standard input, one a line, flat: (name "text" nil T), calls the
' plug-in's LispFunction of that name and prints the result as LISP.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

Module Host
    <STAThread>
    Sub Main(ByVal args() As String)
        If args.Length > 1 Then
            Application.DocumentManager.Open(args(1))
        Else
            Application.DocumentManager.Add(New Document(IO.Path.GetFullPath("Drawing1.dwg"), New Database(True, False)))
        End If
        Dim functions As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each t In Assembly.LoadFrom(args(0)).GetExportedTypes()
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                Dim lisp = m.GetCustomAttribute(Of Bricscad.Runtime.LispFunctionAttribute)()
                If lisp IsNot Nothing Then functions(lisp.GlobalName) = m
            Next
        Next
        Dim line = Console.ReadLine()
        Do Until line Is Nothing
            Dim tokens = Regex.Matches(line, """[^""]*""|[^\s()]+").Cast(Of Match)().Select(Function(x) x.Value).ToList()
            If tokens.Count > 0 AndAlso functions.ContainsKey(tokens(0)) Then
                ' The host hands over Nothing when there are no arguments.
                Dim rb As ResultBuffer = Nothing
                For Each token In tokens.Skip(1)
                    If rb Is Nothing Then rb = New ResultBuffer
                    If token.StartsWith("""") Then
                        rb.Add(New TypedValue(LispDataType.Text, token.Trim(""""c)))
                    Else
                        rb.Add(New TypedValue(If(token = "nil", LispDataType.Nil, LispDataType.T_atom)))
                    End If
                Next
                Try
                    Console.WriteLine(ToLisp(functions(tokens(0)).Invoke(Nothing, {rb})))
                Catch ex As TargetInvocationException
                    Console.WriteLine("; error: " & ex.InnerException.Message)
                End Try
            ElseIf tokens.Count > 0 Then
                Console.WriteLine("; error: no function definition: " & tokens(0))
            End If
            line = Console.ReadLine()
        Loop
    End Sub

    Private Function ToLisp(ByVal result As Object) As String
        If result Is Nothing Then Return "nil"
        Dim values = If(TypeOf result Is TypedValue, {DirectCast(result, TypedValue)}, DirectCast(result, ResultBuffer).AsArray())
        Dim text As New Text.StringBuilder
        For Each value In values
            Select Case value.TypeCode
                Case LispDataType.ListBegin : text.Append(" (")
                Case LispDataType.ListEnd : text.Append(")")
                Case LispDataType.Text : text.Append(" """ & value.Value.ToString & """")
                Case LispDataType.Nil : text.Append(" nil")
                Case Else : text.Append(" T")
            End Select
        Next
        Return text.ToString.Replace("( ", "(").Trim
    End Function
End Module
