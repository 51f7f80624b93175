' Stand-in for System.Data.OleDb, which Mono does not implement: it drops the Provider part of the
' connection string and hands on to SqlClient against the same server, binding parameters by position
' to each "?" marker as OleDb does.
Namespace System.Data.OleDb
    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connection As SqlConnection

        Public Sub New(connectionString As String)
            Connection = New SqlConnection(Text.RegularExpressions.Regex.Replace(connectionString, "Provider=[^;]*;", ""))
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
        Private ReadOnly Command As SqlCommand

        Public Sub New(commandText As String, connection As OleDbConnection)
            Command = New SqlCommand(commandText, connection.Connection)
        End Sub

        ''' <summary>
        ''' This returns SqlClient's parameter collection rather than an OleDbParameterCollection,
        ''' so its typed Add overloads take a SqlDbType, not an OleDbType.
        ''' </summary>
        Public ReadOnly Property Parameters As SqlParameterCollection
            Get
                Return Command.Parameters
            End Get
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            Dim parts = Command.CommandText.Split("?"c)
            Command.CommandText = parts(0)
            For i = 1 To parts.Length - 1
                Parameters(i - 1).ParameterName = "@p" & i
                Command.CommandText &= "@p" & i & parts(i)
            Next
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly Reader As SqlDataReader

        Friend Sub New(reader As SqlDataReader)
            Me.Reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class
End Namespace
