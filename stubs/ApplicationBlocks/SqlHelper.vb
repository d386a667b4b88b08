' Stand-in for Microsoft.ApplicationBlocks.Data.SqlHelper (not served by any package registry).
' Written from the calls in src/: the Shared ExecuteReader, ExecuteDataset and ExecuteNonQuery
' overloads over System.Data.SqlClient. Each call opens its own connection.
Namespace Microsoft.ApplicationBlocks.Data

    Public Class SqlHelper

        Private Shared Function CreateCommand(ByVal cn As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters() As SqlParameter) As SqlCommand
            Dim cmd As New SqlCommand(commandText, cn)
            cmd.CommandType = commandType
            If Not commandParameters Is Nothing Then
                For Each p As SqlParameter In commandParameters
                    If Not p Is Nothing Then
                        If p.Value Is Nothing AndAlso p.Direction = ParameterDirection.Input Then p.Value = DBNull.Value
                        cmd.Parameters.Add(p)
                    End If
                Next
            End If
            Return cmd
        End Function

        ' The caller's SqlParameter objects are handed back so that they can be used again.
        Private Shared Sub ReleaseParameters(ByVal cmd As SqlCommand)
            cmd.Parameters.Clear()
        End Sub

        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
            Using cn As New SqlConnection(connectionString)
                cn.Open()
                Dim cmd As SqlCommand = CreateCommand(cn, commandType, commandText, commandParameters)
                Dim intRows As Integer = cmd.ExecuteNonQuery()
                ReleaseParameters(cmd)
                Return intRows
            End Using
        End Function

        Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataSet
            Using cn As New SqlConnection(connectionString)
                cn.Open()
                Dim cmd As SqlCommand = CreateCommand(cn, commandType, commandText, commandParameters)
                Dim ds As New DataSet()
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(ds)
                ReleaseParameters(cmd)
                Return ds
            End Using
        End Function

        ' The reader closes its connection when the caller closes the reader.
        Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
            Dim cn As New SqlConnection(connectionString)
            Try
                cn.Open()
                Dim cmd As SqlCommand = CreateCommand(cn, commandType, commandText, commandParameters)
                ' Parameters are left on the command: OUTPUT values arrive when the reader is closed.
                Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                cn.Close()
                Throw
            End Try
        End Function

    End Class

End Namespace
