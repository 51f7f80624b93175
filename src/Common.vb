Namespace PasswordstateMobile
    ''' <summary>
    ''' The system settings, as the SystemSettings row holds them.
    ''' </summary>
    Public Module SystemSettings
        Public Property SAMLLegacyCode As String
        Public Property SAMLCertificate As String
        Public Property SAMLCertType As String
        Public Property SAMLAudienceRestriction As String
        Public Property SAMLIDPIssuerURL As String
        Public Property SAMLIDPTargetURL As String
        Public Property SAMLNameID As String
    End Module

    Public Module Common

        ''' <summary>
        ''' The string is read from the application's configuration on every access. If no entry is
        ''' named PasswordstateConnectionString, the indexer returns Nothing and this line throws a
        ''' NullReferenceException.
        ''' </summary>
        Private ReadOnly Property ConnectionString As String
            Get
                Return ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString
            End Get
        End Property

        ''' <summary>
        ''' Reads the SystemSettings row into SystemSettings, each value as its text.
        ''' </summary>
        Public Sub QuerySystemSettings()
            Using sqlConnection As New SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim sqlDataReader_Settings As SqlDataReader = New SqlCommand("SELECT * FROM [SystemSettings]", sqlConnection).ExecuteReader()
                ' Only the first row is read. With no row, every property keeps whatever value it
                ' held before.
                If sqlDataReader_Settings.Read() Then
                    ' Each public property of SystemSettings needs a column of the same name, or
                    ' the reader's indexer throws IndexOutOfRangeException; columns with no
                    ' matching property are ignored. A NULL column becomes an empty string through
                    ' DBNull's ToString.
                    For Each setting In GetType(SystemSettings).GetProperties()
                        setting.SetValue(Nothing, sqlDataReader_Settings(setting.Name).ToString())
                    Next
                End If
                sqlDataReader_Settings.Dispose()
            End Using
        End Sub

        Public Sub AddAuditing(ByVal Activity As String, ByVal Description As String, ByVal PasswordListID As Integer, ByVal PasswordID As Integer, ByVal Mobile As Integer)
            Execute("INSERT INTO [Auditing] (Activity, Description, PasswordListID, PasswordID, Mobile) VALUES (@p0, @p1, @p2, @p3, @p4)", Activity, Description, PasswordListID, PasswordID, Mobile)
        End Sub

        Public Function GetIPAddress() As String
            Return HttpContext.Current.Request.UserHostAddress
        End Function

        Public Sub SendFailedLoginAttemptAlert(ByVal UserID As String, ByVal Client As String)
            ' The address comes from HttpContext.Current, so this works only while a request is
            ' being handled.
            Execute("INSERT INTO [FailedLoginAlerts] (UserID, Client, IPAddress) VALUES (@p0, @p1, @p2)", UserID, Client, GetIPAddress)
        End Sub

        ''' <summary>
        ''' Runs a statement whose values stand in it as @p0, @p1 and on, in the order given.
        ''' </summary>
        Private Sub Execute(ByVal SqlString As String, ByVal ParamArray Values() As Object)
            ' Each call opens and closes its own connection, so two calls never share a
            ' transaction.
            Using sqlConnection As New SqlConnection(ConnectionString)
                sqlConnection.Open()
                Dim sqlCommand As New SqlCommand(SqlString, sqlConnection)
                For i = 0 To Values.Length - 1
                    ' Values(0) binds to @p0, Values(1) to @p1 and so on. AddWithValue infers the
                    ' SQL type from each value's runtime type, so AddAuditing's Integers go as int
                    ' and its Strings as nvarchar.
                    sqlCommand.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                sqlCommand.ExecuteNonQuery()
            End Using
        End Sub

    End Module
End Namespace
