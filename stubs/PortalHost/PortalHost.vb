' Stand-in for the portal that hosts 001's module, which can't be had here: only the two members
' that SuggestionsDB calls.

Public Class Globals
    ''' <summary>
    ''' The portal's connection string, from the running program's appSettings key "ConnectionString".
    ''' </summary>
    Public Shared Function GetDBConnectionString() As String
        Return ConfigurationManager.AppSettings("ConnectionString")
    End Function
End Class

Public Class SqlCommandGenerator
    ''' <summary>
    ''' A command named commandText, or the method's name when that is empty, with one parameter
    ''' "@" + name per parameter of the method, holding the value at the same index.
    ''' </summary>
    Public Shared Function GenerateCommand(ByVal connection As SqlConnection, ByVal method As MethodInfo, ByVal values As Object(), ByVal commandType As CommandType, ByVal commandText As String) As SqlCommand
        Dim command As New SqlCommand(If(commandText = "", method.Name, commandText), connection)
        command.CommandType = commandType
        Dim parameters As ParameterInfo() = method.GetParameters()
        For i As Integer = 0 To parameters.Length - 1
            command.Parameters.AddWithValue("@" & parameters(i).Name, values(i))
        Next
        Return command
    End Function
End Class
