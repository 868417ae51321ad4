' Builds an RSS 2.0 feed from a database query, writes it to a local file and uploads that file
' over FTP. The caller first supplies settings through DBDefine, NofiticationDefine, RSSFileDefine
' and PublishDefine. BuildDataSet fills the shared DataSet, and RSSForm turns its first table into
' the XML string. RSSFileMakeup writes that string to disk, and PublishFile sends the file. Each
' step reads fields that the earlier steps set, so the calls must run in that order.
Imports KCommon.Net.FTP
Imports System.IO
Imports System.text


Public Class Alerter
    Dim mPrayerConn As New OleDb.OleDbConnection
    Dim mPrayerCmd As New OleDb.OleDbCommand

    Dim mDataReader As System.Data.OleDb.OleDbDataReader
    Dim mPrayerDataAdapter As New System.Data.OleDb.OleDbDataAdapter
    Dim mDataSet As New DataSet
        '----------------------------------------------------------------------------------------------
    Dim mXMLString As String
    Dim mNotifierEncoding As String
    Dim mNotifierTitle As String
    Dim mNotifierLink As String
    Dim mNotifierDescription As String
    Dim mNotifierLanguage As String
    Dim mNotifierGenerator As String
    '----------------------------------------------------------------------------------------------
    Dim mFilePath As String
    Dim mFileName As String
    '---------------------------------------------------------------------------------------------
    Dim mFile As FileStream
    '----------------------------------------------------------------------------------------------
    Dim mPublishHost As String
    Dim mPublishUser As String
    Dim mPublishPass As String
    Dim mPublishPort As String
    Dim mCounter As Integer


    Public Sub DBDefine(ByVal myconnectionstring, ByVal myconnectioncommand)
        mPrayerConn.ConnectionString = myconnectionstring
        mPrayerCmd.CommandText = myconnectioncommand
        mPrayerCmd.Connection = mPrayerConn

    End Sub
    Public Sub NofiticationDefine(ByVal myencoding, ByVal mytitle, ByVal mylink, ByVal mydescription, ByVal mylanguage, ByVal mygenerator)
        mNotifierEncoding = myencoding
        mNotifierTitle = mytitle
        mNotifierLink = mylink
        mNotifierLanguage = mylanguage
        mNotifierDescription = mydescription
        mNotifierGenerator = mygenerator
    End Sub
    ''' <summary>
    ''' Fill adds rows to whatever the DataSet already holds, so calling this twice adds the query's
    ''' rows again.
    ''' </summary>
    Public Sub BuildDataSet()
        mPrayerDataAdapter.SelectCommand = mPrayerCmd
        mPrayerDataAdapter.Fill(mDataSet)
    End Sub
    Public Property modDataSet()
        Get
            Return mDataSet
        End Get
        Set(ByVal value)
            ' Clear empties the current DataSet before the reference is replaced, so any other
            ' holder of the old object sees it empty.
            mDataSet.Clear()
            mDataSet = value
        End Set
    End Property
    ''' <summary>
    ''' Reads only Tables(0), which must have columns named title, link and time. An empty table
    ''' still produces a valid channel with no items.
    ''' </summary>
    Public Sub RSSForm()
        mXMLString = "<?xml version='1.0' encoding='" & mNotifierEncoding & "' ?><rss version='2.0'><channel><title>" & mNotifierTitle & "</title><link>" & mNotifierLink & "</link><description>" & mNotifierDescription & "</description><language>" & mNotifierLanguage & "</language><generator>" & mNotifierGenerator & "</generator><ttl>10</ttl>"
        mCounter = 0
        ' mCounter is a field, so its value is left at the row count after the loop.
        While mCounter < mDataSet.Tables(0).Rows.Count
            mXMLString = mXMLString & "<item>"
            ' Appending "" turns the column value into a String so SecurityElement.Escape can
            ' replace markup characters such as < and &.
            mXMLString = mXMLString & "<title>" & System.Security.SecurityElement.Escape(mDataSet.Tables(0).Rows(mCounter).Item("title") & "") & "</title>"
            mXMLString = mXMLString & "<link>" & System.Security.SecurityElement.Escape(mDataSet.Tables(0).Rows(mCounter).Item("link") & "") & "</link>"
            mXMLString = mXMLString & "<date>" & System.Security.SecurityElement.Escape(mDataSet.Tables(0).Rows(mCounter).Item("time") & "") & "</date>"
            mXMLString = mXMLString & "</item>"

            mCounter = mCounter + 1
        End While
        mXMLString = mXMLString & "</channel></rss>"
    End Sub

    Public Sub RSSFileDefine(ByVal myfilename, ByVal myfilepath)
        mFileName = myfilename
        ' No separator is added between the parts, so the path must end with one. For example,
        ' "C:\feeds\" and "news.xml" give "C:\feeds\news.xml".
        mFilePath = myfilepath + mFileName
    End Sub
    Public Sub RSSFileMakeup()
        If System.IO.File.Exists(mFilePath) Then
            System.IO.File.Delete(mFilePath)
        End If
        ' Runs only if the delete left no file, so Create starts from an empty file.
        If System.IO.File.Exists(mFilePath) = False Then
            mFile = System.IO.File.Create(mFilePath)

            ' Converts the string's UTF-16 bytes to the system default encoding before writing.
            Dim feedBytes As Byte() =  _
            System.Text.Encoding.Convert( _
                System.Text.Encoding.Unicode, _
                System.Text.Encoding.Default, _
                System.Text.Encoding.Unicode.GetBytes(mXMLString) _
            )
            mFile.Write(feedBytes, 0, feedBytes.Length)

            mFile.Close()
        End If

    End Sub
    Public Sub PublishDefine(ByVal myhost, ByVal myport, ByVal myuser, ByVal mypass)
        mPublishHost = myhost
        mPublishUser = myuser
        mPublishPass = mypass
        mPublishPort = myport
    End Sub
    Public Sub PublishFile()
        Dim ftpSession As New Session
        ftpSession.Server = mPublishHost
        ' The port is stored as a String and converted to the property's type when it is assigned.
        ftpSession.Port = mPublishPort

        ftpSession.Connect(mPublishUser, mPublishPass)

        ' Errors are ignored so that an upload still runs when no earlier copy exists on the
        ' server.
        Try
            ftpSession.CurrentDirectory.RemoveFile(mFileName)
        Catch ex As Exception
        End Try


        ftpSession.CurrentDirectory.PutFile(mFilePath)
        ftpSession.Close()

    End Sub

End Class
