Imports System.Data
Imports System.Data.SqlClient

Namespace DataAccess
    ''' <summary>
    ''' Helper methods for running SQL text commands through SqlClient.
    ''' </summary>
    Public Class SQLHelper
        ''' <summary>
        ''' Each call opens its own connection; the Using blocks close the command and the
        ''' connection even when the command throws, and the exception reaches the caller.
        ''' </summary>
        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandText As String) As Integer
            Using conn As New SqlConnection(connectionString)
                conn.Open()
                Using cmd As New SqlCommand(commandText, conn)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns the first column of the first row, or Nothing when the query yields no rows.
        ''' </summary>
        Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal commandText As String) As Object
            Using conn As New SqlConnection(connectionString)
                conn.Open()
                Using cmd As New SqlCommand(commandText, conn)
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        End Function

        Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandText As String) As DataSet
            Dim ds As New DataSet()
            Using conn As New SqlConnection(connectionString)
                conn.Open()
                ' Fill leaves the already open connection open, so the outer Using closes it; the
                ' DataSet returned afterwards holds the rows apart from any connection.
                Using da As New SqlDataAdapter(New SqlCommand(commandText, conn))
                    da.Fill(ds)
                End Using
            End Using
            Return ds
        End Function
    End Class
End Namespace
