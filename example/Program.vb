' Runs Alerter's call order on its arguments: connection string, query, output folder (with its
' trailing separator), file name, FTP host, port, user, password.
Module Program
    Sub Main(ByVal args As String())
        Dim alerter As New MSNAlerter.Alerter
        alerter.DBDefine(args(0), args(1))
        alerter.BuildDataSet()
        alerter.NofiticationDefine("utf-8", "Alerts", "http://localhost/", "The latest alerts", "en-us", "MSNAlerter")
        alerter.RSSForm()
        alerter.RSSFileDefine(args(3), args(2))
        alerter.RSSFileMakeup()
        alerter.PublishDefine(args(4), args(5), args(6), args(7))
        alerter.PublishFile()
    End Sub
End Module
