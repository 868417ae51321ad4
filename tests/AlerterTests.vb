''' <summary>
''' Tests drive MSNAlerter.Alerter through its call order and compare each written feed with an
''' expected string built from Channel and Item. The feed rows come either from a SQLite database
''' through DBDefine and BuildDataSet, or from a DataSet assigned to modDataSet directly; RSSForm
''' and RSSFileMakeup then write the file. Each test instance gets its own temporary folder, so
''' feed.xml and feed.db don't collide between tests. The publishing test runs a local pyftpdlib
''' server and checks the remote copy.
''' </summary>
Public Class AlerterTests
    ''' <summary>
    ''' Matches the header produced from NewAlerter's NofiticationDefine arguments; the ttl of 10
    ''' comes from no argument here.
    ''' </summary>
    Const Channel = "<?xml version='1.0' encoding='utf-8' ?><rss version='2.0'><channel><title>News</title><link>http://localhost/</link><description>Latest</description><language>en-us</language><generator>tests</generator><ttl>10</ttl>"
    ''' <summary>
    ''' Ends with "/" because RSSFileDefine takes the folder with its trailing separator, and the
    ''' tests append file names directly.
    ''' </summary>
    Private ReadOnly mFolder As String = Directory.CreateTempSubdirectory().FullName & "/"

    Private Function NewAlerter() As MSNAlerter.Alerter
        Dim alerter As New MSNAlerter.Alerter
        alerter.NofiticationDefine("utf-8", "News", "http://localhost/", "Latest", "en-us", "tests")
        alerter.RSSFileDefine("feed.xml", mFolder)
        Return alerter
    End Function

    ''' <summary>
    ''' Columns follow the order the first test's query selects; with no titles the result is one
    ''' empty table.
    ''' </summary>
    Private Shared Function Feed(ParamArray titles As String()) As DataSet
        Dim table As New DataTable
        table.Columns.Add("title")
        table.Columns.Add("link")
        table.Columns.Add("time")
        For Each title In titles
            table.Rows.Add(title, "http://localhost/" & title, "2026-12-16")
        Next
        Dim rows As New DataSet
        rows.Tables.Add(table)
        Return rows
    End Function

    ''' <summary>
    ''' The expected text for one Feed row; the time column is written as a date element.
    ''' </summary>
    Private Shared Function Item(ByVal title As String) As String
        Return "<item><title>" & title & "</title><link>http://localhost/" & title & "</link><date>2026-12-16</date></item>"
    End Function

    <Fact>
    Public Sub WritesTheDatabaseRowsAsItemsInOrderOverTheOldFile()
        Using connection As New SqliteConnection("Data Source=" & mFolder & "feed.db")
            connection.Open()
            Dim command = connection.CreateCommand()
            command.CommandText = "CREATE TABLE news (title TEXT, link TEXT, time TEXT)"
            command.ExecuteNonQuery()
            command.CommandText = "INSERT INTO news VALUES ($title, 'http://localhost/' || $title, '2026-12-16')"
            command.Parameters.Add("$title", SqliteType.Text)
            For Each title In {"First", "Q&A <2>"}
                command.Parameters(0).Value = title
                command.ExecuteNonQuery()
            Next
        End Using
        ' Longer than nothing, so the exact equality below also shows that none of the old text
        ' remains.
        File.WriteAllText(mFolder & "feed.xml", "old feed, longer than nothing")
        Dim alerter = NewAlerter()
        alerter.DBDefine("Data Source=" & mFolder & "feed.db", "SELECT title, link, time FROM news")
        alerter.BuildDataSet()
        alerter.RSSForm()
        alerter.RSSFileMakeup()
        ' Rows keep their insertion order: the second inserted title is row 1.
        Assert.Equal("Q&A <2>", CStr(alerter.modDataSet.Tables(0).Rows(1)("title")))
        Assert.Equal(Channel & Item("First") & Item("Q&amp;A &lt;2&gt;") & "</channel></rss>", File.ReadAllText(mFolder & "feed.xml"))
    End Sub

    <Fact>
    Public Sub AnEmptyTableHandedInGivesAChannelWithNoItems()
        Dim alerter = NewAlerter()
        alerter.modDataSet = Feed()
        alerter.RSSForm()
        alerter.RSSFileMakeup()
        Assert.Equal(Channel & "</channel></rss>", File.ReadAllText(mFolder & "feed.xml"))
    End Sub

    <Fact>
    Public Sub PublishingAgainReplacesTheRemoteFeed()
        ' Port 0 makes the OS choose a free port; the listener is stopped so the FTP server can
        ' bind it.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim remote = Directory.CreateTempSubdirectory().FullName
        Using server = Process.Start("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {port} -w -d {remote} -u feed -P secret")
            Try
                ' Waits up to 50 tries of 100 ms each, about five seconds, for the server to
                ' accept connections; after that the test goes on anyway.
                For attempt = 1 To 50
                    Try
                        Using probe As New Net.Sockets.TcpClient("127.0.0.1", port)
                        End Using
                        Exit For
                    Catch ex As Net.Sockets.SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Next
                Dim alerter = NewAlerter()
                alerter.PublishDefine("127.0.0.1", port.ToString(), "feed", "secret")
                ' Publishing twice with the same file name must leave only the second feed on the
                ' server.
                For Each title In {"First", "Second"}
                    alerter.modDataSet = Feed(title)
                    alerter.RSSForm()
                    alerter.RSSFileMakeup()
                    alerter.PublishFile()
                Next
                Assert.Equal(Channel & Item("Second") & "</channel></rss>", File.ReadAllText(Path.Combine(remote, "feed.xml")))
            Finally
                server.Kill()
            End Try
        End Using
    End Sub
End Class
