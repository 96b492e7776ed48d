' Stand-in for SQL Server's part: runs one procedure or function of StoredProcedures by name,
' with each argument converted as SQL Server converts a T-SQL literal, and prints what SQL Server
' would return. Usage: dotnet run --project example -- NAME ARG...
Imports System.Data.SqlTypes
Imports System.Reflection
Imports Microsoft.SqlServer.Server

Module Program

    Function Main(ByVal args As String()) As Integer
        ' The first argument names a public shared member of StoredProcedures; every later
        ' argument feeds one parameter in declaration order.
        Dim method As MethodInfo = GetType(StoredProcedures).GetMethod(args(0), BindingFlags.Public Or BindingFlags.Static)
        Dim parameters As ParameterInfo() = method.GetParameters()
        Dim values(parameters.Length - 1) As Object
        ' Starts at 1 because args(0) holds the name, and it advances only past parameters that
        ' are not out parameters. For example, "asp_Unzip C:\b acc.qvb" fills values(0) and
        ' values(1), and leaves values(2) as Nothing for the method to set.
        Dim position As Integer = 1
        For i As Integer = 0 To parameters.Length - 1
            If Not parameters(i).IsOut Then
                values(i) = FromLiteral(parameters(i).ParameterType, args(position))
                position += 1
            End If
        Next
        Dim result As Object
        Try
            ' Invoke copies ByRef and out results back into values, so the loop at the end reads
            ' them from there.
            result = method.Invoke(Nothing, values)
        Catch ex As TargetInvocationException
            ' Reflection wraps any exception the member throws, so the inner exception's type and
            ' message are printed and the exit code is 1.
            Console.Error.WriteLine(ex.InnerException.GetType().Name & ": " & ex.InnerException.Message)
            Return 1
        End Try
        Dim func As SqlFunctionAttribute = method.GetCustomAttribute(Of SqlFunctionAttribute)()
        ' A function with a FillRowMethodName is table-valued: its result is enumerated, and each
        ' row is split into columns by that fill-row method.
        If func IsNot Nothing AndAlso func.FillRowMethodName IsNot Nothing Then
            Dim fillRow As MethodInfo = GetType(StoredProcedures).GetMethod(func.FillRowMethodName)
            For Each row As Object In CType(result, IEnumerable)
                ' Slot 0 carries the row in; the remaining slots are the fill-row method's ByRef
                ' outputs, which Invoke fills and which are printed joined by " | ".
                Dim columns(fillRow.GetParameters().Length - 1) As Object
                columns(0) = row
                fillRow.Invoke(Nothing, columns)
                Console.WriteLine(String.Join(" | ", columns.Skip(1).Select(AddressOf Show)))
            Next
        ElseIf method.ReturnType IsNot GetType(System.Void) Then
            Console.WriteLine(Show(result))
        End If
        For i As Integer = 0 To parameters.Length - 1
            If parameters(i).IsOut Then Console.WriteLine("@" & parameters(i).Name & " = " & Show(values(i)))
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The literal NULL becomes the target type's shared Null field. Binary literals drop their
    ''' leading "0x" before hex decoding, so "0x0A1B" gives {&amp;H0A, &amp;H1B}. Any type not
    ''' matched here becomes a SqlString.
    ''' </summary>
    Private Function FromLiteral(ByVal type As Type, ByVal text As String) As Object
        If text = "NULL" Then Return type.GetField("Null").GetValue(Nothing)
        If type Is GetType(SqlBinary) Then Return New SqlBinary(Convert.FromHexString(text.Substring(2)))
        If type Is GetType(SqlBytes) Then Return New SqlBytes(Convert.FromHexString(text.Substring(2)))
        If type Is GetType(SqlInt64) Then Return New SqlInt64(Long.Parse(text))
        If type Is GetType(SqlInt32) Then Return New SqlInt32(Integer.Parse(text))
        Return New SqlString(text)
    End Function

    Private Function Show(ByVal value As Object) As String
        ' Binary values print as "0x" followed by uppercase hex, matching how binary literals are
        ' read.
        If TypeOf value Is SqlBinary Then Return "0x" & Convert.ToHexString(CType(value, SqlBinary).Value)
        If TypeOf value Is SqlBytes Then Return "0x" & Convert.ToHexString(CType(value, SqlBytes).Value)
        Return value.ToString()
    End Function

End Module
