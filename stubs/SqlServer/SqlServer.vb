' Stand-in for SQL Server's in-process API (SqlContext, SqlPipe, SqlProcedureAttribute), which
' no package serves for .NET; on net48 the real types come from System.Data inside SQL Server.
' A pipe message goes out as one line on standard output, as SQL Server hands it to its client.
Namespace Microsoft.SqlServer.Server

    Public NotInheritable Class SqlContext
        Public Shared ReadOnly Property Pipe As New SqlPipe()
    End Class

    Public NotInheritable Class SqlPipe
        Public Sub Send(ByVal message As String)
            Console.WriteLine(message)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class SqlProcedureAttribute
        Inherits Attribute
    End Class

End Namespace
