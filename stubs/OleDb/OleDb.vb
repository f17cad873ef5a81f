' Stand-in for System.Data.OleDb, which Mono doesn't implement: only the members that UploadPro calls. It hands the
' work on to SQLite through Mono.Data.Sqlite, which opens the file that Data Source names and ignores Provider.
Namespace System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connection As Mono.Data.Sqlite.SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Connection = New Mono.Data.Sqlite.SqliteConnection(connectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public ReadOnly Parameters As New OleDbParameterCollection()
        Private ReadOnly objCommand As Mono.Data.Sqlite.SqliteCommand

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            objCommand = New Mono.Data.Sqlite.SqliteCommand(commandText, connection.Connection)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            For Each objParameter As OleDbParameter In Parameters
                objCommand.Parameters.Add(objParameter.ParameterName, DbType.Binary).Value = objParameter.Value
            Next
            Return objCommand.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            objCommand.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits Collections.Generic.List(Of OleDbParameter)

        ''' <summary>
        ''' The oleDbType argument is ignored, unlike System.Data.OleDb, where the new parameter
        ''' takes that type; ExecuteNonQuery here binds every parameter as DbType.Binary.
        ''' </summary>
        Public Overloads Function Add(ByVal parameterName As String, ByVal oleDbType As OleDbType) As OleDbParameter
            Dim objParameter As New OleDbParameter With {.ParameterName = parameterName}
            Add(objParameter)
            Return objParameter
        End Function
    End Class

    Public Class OleDbParameter
        Public ParameterName As String
        Public Value As Object
    End Class

    Public Enum OleDbType
        VarBinary = 204
    End Enum
End Namespace
