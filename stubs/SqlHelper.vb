' Stand-in for SqlHelper of Microsoft's Data Access Application Block: only the two members that
' Persistencia calls. It runs the stored procedure through System.Data.Odbc, so the connection
' string is an ODBC one (PostgreSQL stands in for SQL Server; see README).
Imports System.Data
Imports System.Data.Odbc

Namespace Microsoft.ApplicationBlocks.Data

    Public NotInheritable Class SqlHelper

        ''' <summary>
        ''' Runs spName with the values as its parameters, in order, and returns what it selects.
        ''' </summary>
        Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal spName As String, ByVal ParamArray parameterValues() As Object) As DataSet
            Dim ds As New DataSet
            Using cn As New OdbcConnection(connectionString), cmd As OdbcCommand = CreaComando(cn, spName, parameterValues)
                Using da As New OdbcDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
            Return ds
        End Function

        ''' <summary>
        ''' Runs spName with the values as its parameters, in order.
        ''' </summary>
        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal spName As String, ByVal ParamArray parameterValues() As Object) As Integer
            Using cn As New OdbcConnection(connectionString), cmd As OdbcCommand = CreaComando(cn, spName, parameterValues)
                cn.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ' ODBC's call escape, one positional parameter per value.
        Private Shared Function CreaComando(ByVal cn As OdbcConnection, ByVal spName As String, ByVal values() As Object) As OdbcCommand
            Dim marcas(values.Length - 1) As String
            For i As Integer = 0 To values.Length - 1
                marcas(i) = "?"
            Next
            Dim cmd As New OdbcCommand("{call " & spName & "(" & String.Join(", ", marcas) & ")}", cn)
            For Each valor As Object In values
                cmd.Parameters.AddWithValue("", valor)
            Next
            Return cmd
        End Function

    End Class

End Namespace
