''' <summary>
''' Runs statements on one database of the product's SQL Server
''' </summary>
Public Class classConnection
    Private ReadOnly dbname As String

    Public Sub New(ByVal dbname As String)
        Me.dbname = dbname
    End Sub

    ''' <summary>
    ''' Returns ExecuteNonQuery's count of affected rows.
    ''' </summary>
    Public Function ExecuteQry(ByVal query As String, ByVal isText As Boolean, ByVal parameters() As SqlParameter, ByVal timeout As Integer) As Integer
        Return Run(query, isText, parameters, timeout, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    Public Function GetValueFromTbl(ByVal query As String, ByVal isText As Boolean, ByVal parameters() As SqlParameter, ByVal timeout As Integer) As Object
        ' ExecuteScalar gives the first column of the first row, or Nothing when there are no
        ' rows.
        Return Run(query, isText, parameters, timeout, Function(cmd) cmd.ExecuteScalar())
    End Function

    Private Function Run(ByVal query As String, ByVal isText As Boolean, ByVal parameters() As SqlParameter, ByVal timeout As Integer, ByVal action As Func(Of SqlCommand, Object)) As Object
        ' Each call opens and disposes its own connection, so no connection is held between calls.
        ' Every statement reports the application name "VB.NET".
        Using con As New SqlConnection(getConnectionString(dbname, "VB.NET"))
            Using cmd As New SqlCommand(query, con)
                ' With isText False, query is taken as a stored procedure name.
                cmd.CommandType = If(isText, CommandType.Text, CommandType.StoredProcedure)
                cmd.CommandTimeout = timeout
                If parameters IsNot Nothing Then cmd.Parameters.AddRange(parameters)
                con.Open()
                ' The result comes back from inside both Using blocks, so the command and
                ' connection are disposed after action runs.
                Return action(cmd)
            End Using
        End Using
    End Function
End Class
