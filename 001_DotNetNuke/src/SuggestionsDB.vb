' Runs the suggestion module's database work through stored procedures: adding, changing, deleting
' and reading suggestions and suggestion types, and listing suggestion modules for one tab or for
' all tabs. Each method opens its own SqlConnection from Globals.GetDBConnectionString and builds
' its command with SqlCommandGenerator.GenerateCommand, passing the running method's reflection
' info and its argument values in parameter order. Subs run the command and then close the
' connection themselves. Functions return an open SqlDataReader, and that connection closes only
' when the caller closes the reader. No state is kept between calls, so the methods need no
' particular order.
#Region " Namespaces "
Imports System
Imports System.Reflection
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient

#End Region

#Region " Suggestions DB "

''' <summary>
''' Has no fields; each call works only with the connection it creates.
''' </summary>
Public Class SuggestionsDB

#Region " Suggestions "
    Public Sub AddSuggestion(ByVal ModuleId As Integer, ByVal SuggestionTypeID As Integer, ByVal UserName As String, ByVal Title As String, ByVal Description As String)
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        ' New Object(4) has an upper bound of 4, so it holds five values, one for each parameter
        ' in signature order. Any change to the signature must be matched here in both count and
        ' order.
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(4) {ModuleId, SuggestionTypeID, UserName, Title, Description}, CommandType.StoredProcedure, "")
        myConnection.Open()
        myCommand.ExecuteNonQuery()
        ' The connection can be closed right away because nothing is read back. The reader
        ' functions below cannot do this, since their reader still needs the connection.
        myConnection.Close()
    End Sub

    Public Sub DeleteSuggestion(ByVal SuggestionID As Integer)
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(0) {SuggestionID}, CommandType.StoredProcedure, "")
        myConnection.Open()
        myCommand.ExecuteNonQuery()
        myConnection.Close()
    End Sub

    Public Function GetSuggestions(ByVal ModuleId As Integer) As SqlDataReader
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        ' New Object(0) holds a single value, the module ID.
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(0) {ModuleId}, CommandType.StoredProcedure, "")
        myConnection.Open()
        ' CommandBehavior.CloseConnection ties the connection's life to the reader, so the caller
        ' must close the returned reader to free the connection.
        Return myCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Public Function GetSingleSuggestion(ByVal SuggestionID As Integer, ByVal ModuleId As Integer) As SqlDataReader
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        ' Holds two values, the suggestion ID and then the module ID, matching the parameter
        ' order.
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(1) {SuggestionID, ModuleId}, CommandType.StoredProcedure, "")
        myConnection.Open()
        Return myCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Public Sub UpdateSuggestion(ByVal SuggestionID As Integer, ByVal SuggestionTypeID As Integer, ByVal UserName As String, ByVal Title As String, ByVal Description As String)
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        ' Uses the same five-slot layout as AddSuggestion, but the first slot carries the
        ' suggestion ID instead of the module ID.
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(4) {SuggestionID, SuggestionTypeID, UserName, Title, Description}, CommandType.StoredProcedure, "")
        myConnection.Open()
        myCommand.ExecuteNonQuery()
        myConnection.Close()
    End Sub
#End Region

#Region " SuggestionTypes "

    ''' <summary>
    ''' Returns a reader instead of running a non-query, so any rows the procedure sends back reach
    ''' the caller. The caller still has to close it.
    ''' </summary>
    Public Function AddSuggestionType(ByVal ModuleID As Integer, ByVal Type As String) As SqlDataReader
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(1) {ModuleID, Type}, CommandType.StoredProcedure, "")
        myConnection.Open()
        Return myCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Public Function DeleteSuggestionType(ByVal SuggestionTypeID As Integer, ByVal ModuleID As Integer) As SqlDataReader
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(1) {SuggestionTypeID, ModuleID}, CommandType.StoredProcedure, "")
        myConnection.Open()
        Return myCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Public Function GetSuggestionTypes(ByVal ModuleID As Integer) As SqlDataReader
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(0) {ModuleID}, CommandType.StoredProcedure, "")
        myConnection.Open()
        Return myCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Public Function UpdateSuggestionType(ByVal SuggestionTypeID As Integer, ByVal ModuleID As Integer, ByVal SuggestionType As String) As SqlDataReader
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        ' New Object(2) holds three values: the type ID, the module ID and the new type text.
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(2) {SuggestionTypeID, ModuleID, SuggestionType}, CommandType.StoredProcedure, "")
        myConnection.Open()
        Return myCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

#End Region

#Region " Modules "

    Public Function GetSuggestionModulesAllTabs() As SqlDataReader
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        ' Passes an empty array because this command takes no argument values.
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object() {}, CommandType.StoredProcedure, "")
        myConnection.Open()
        Return myCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    Public Function GetSuggestionModulesThisTab(ByVal TabID As Integer) As SqlDataReader
        Dim myConnection As New SqlConnection(Globals.GetDBConnectionString())
        ' The tab ID is the only value passed, which narrows the list to that one tab.
        Dim myCommand As SqlCommand = SqlCommandGenerator.GenerateCommand(myConnection, CType(System.Reflection.MethodBase.GetCurrentMethod(), MethodInfo), New Object(0) {TabID}, CommandType.StoredProcedure, "")
        myConnection.Open()
        Return myCommand.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

#End Region

End Class

#End Region
