''' <summary>
''' Does the host portal's part for the suggestions module: calls the SuggestionsDB member that the
''' first argument names, with the other arguments as its parameters, and prints the rows of the
''' reader that it returns.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        ' Only public instance methods declared on SuggestionsDB itself are candidates, so
        ' inherited members such as ToString can't be picked by name.
        Dim members As MethodInfo() = GetType(DotNetNuke.SuggestionsDB).GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        ' The name match ignores case, so "getsuggestions" selects GetSuggestions; with no
        ' arguments at all, no method matches and method stays Nothing.
        Dim method As MethodInfo = members.FirstOrDefault(Function(m) args.Length > 0 AndAlso String.Equals(m.Name, args(0), StringComparison.OrdinalIgnoreCase))
        ' The argument count must match exactly: a member with two parameters needs three
        ' arguments, its name included, or the usage list is printed.
        If method Is Nothing OrElse args.Length - 1 <> method.GetParameters().Length Then
            Console.WriteLine("Usage: SuggestionsExample.exe MEMBER ARGUMENT...")
            For Each member As MethodInfo In members
                Console.WriteLine("  " & member.Name & " " & String.Join(" ", member.GetParameters().Select(Function(p) p.Name)))
            Next
            Return 1
        End If
        Dim parameters As ParameterInfo() = method.GetParameters()
        Dim values(parameters.Length - 1) As Object
        For i As Integer = 0 To parameters.Length - 1
            ' Each string is converted to its parameter's type, so "5" becomes 5 for an Integer; a
            ' string that can't be converted throws here, before the Try.
            values(i) = Convert.ChangeType(args(i + 1), parameters(i).ParameterType)
        Next
        Try
            ' A member that returns no reader still runs: TryCast gives Nothing, and only the done
            ' line is printed.
            Dim reader As SqlDataReader = TryCast(method.Invoke(New DotNetNuke.SuggestionsDB(), values), SqlDataReader)
            If reader IsNot Nothing Then
                While reader.Read()
                    Dim fields(reader.FieldCount - 1) As String
                    For i As Integer = 0 To reader.FieldCount - 1
                        fields(i) = reader.GetName(i) & "=" & Convert.ToString(reader(i))
                    Next
                    Console.WriteLine(String.Join("  ", fields))
                End While
                reader.Close()
            End If
            Console.WriteLine(method.Name & ": done")
            Return 0
        Catch e As TargetInvocationException
            Console.WriteLine(method.Name & " failed: " & e.InnerException.Message)
            Return 2
        End Try
    End Function
End Module
