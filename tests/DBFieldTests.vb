''' <summary>
''' Starts SqlServerStandIn.Serve on a loopback listener in a background thread and fills a users
''' table with four rows through SqlClient. It then runs CSecurity.SHA1CopyDBField and reads every
''' row back, checking each hash column against SHA1ComputeHash.
''' </summary>
Public Class DBFieldTests
    <Fact>
    Public Sub SHA1CopyDBFieldHashesEveryNonNullRow()
        ' Port 0 lets the operating system pick a free port, which the connection string reads
        ' back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim server As New Threading.Thread(Sub() SqlServerStandIn.Serve(listener))
        server.IsBackground = True
        server.Start()
        Dim conn As String = "Data Source=127.0.0.1," & CType(listener.LocalEndpoint, IPEndPoint).Port & ";User ID=sa;Password=x;Encrypt=false"
        Using c As New SqlClient.SqlConnection(conn)
            c.Open()
            Call New SqlClient.SqlCommand("create table users (pwd nvarchar(50), pwdhash nvarchar(50)); " &
                "insert into users (pwd) values ('a'), ('b'), ('a'), (NULL)", c).ExecuteNonQuery()
        End Using
        ' Three of the four rows have a non-null pwd, the duplicate 'a' included, so 3 counts
        ' those rows.
        Assert.Equal(3, CSecurity.SHA1CopyDBField(conn, "pwd", "pwdhash", "users"))
        Using c As New SqlClient.SqlConnection(conn)
            c.Open()
            Dim rd As SqlClient.SqlDataReader = New SqlClient.SqlCommand("select pwd, pwdhash from users", c).ExecuteReader()
            Dim rows As Integer = 0
            While rd.Read()
                rows += 1
                ' The NULL row must keep a NULL hash.
                If IsDBNull(rd("pwd")) Then
                    Assert.True(IsDBNull(rd("pwdhash")))
                Else
                    Assert.Equal(CSecurity.SHA1ComputeHash(CStr(rd("pwd"))), rd("pwdhash"))
                End If
            End While
            Assert.Equal(4, rows)
        End Using
    End Sub
End Class
