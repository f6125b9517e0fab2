Imports System.IO
Imports Microsoft.Data.Sqlite
Imports netDumbster.smtp
Imports R_Common
Imports R_EmailEngine
Imports Xunit

''' <summary>
''' Each test gets its own SQLite database and netDumbster SMTP server. R_DB_CONNECTION is shared, so
''' the tests stay in this one class, which xunit runs one at a time.
''' </summary>
Public Class R_SenderTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID-named file in the temp folder, so each test instance starts from an empty
    ''' database; Dispose deletes it.
    ''' </summary>
    Private ReadOnly mcDbFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
    ''' <summary>
    ''' The server's Configuration.Port is written into the LOCAL config row by the constructor,
    ''' which is how R_Sender reaches it.
    ''' </summary>
    Private ReadOnly moSmtp As SimpleSmtpServer = SimpleSmtpServer.Start()
    ''' <summary>
    ''' Same yyyyMMdd text form as CVALID_UNTIL and CPROCESS_DATE, so the value can be stored in
    ''' those columns as it is.
    ''' </summary>
    Private ReadOnly mcYesterday As String = Today.AddDays(-1).ToString("yyyyMMdd")

    Public Sub New()
        ' This has to be set before any R_Sender call, because the stub's GetConnection reads it
        ' on every call. Pooling=False lets a closed connection release the file, so File.Delete
        ' in Dispose can remove it.
        Environment.SetEnvironmentVariable("R_DB_CONNECTION", "Data Source=" & mcDbFile & ";Pooling=False")
        ' The schema script is read from the test output folder and must run before any Insert.
        Exec(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "EmailOutbox.sql")))
        ' LOCAL is the CSMTP_ID that Queue gives every message unless a test overrides it.
        Insert("GSM_SMTP_CONFIG", "CSMTP_ID", "LOCAL", "CSMTP_SERVER", "localhost",
               "CSMTP_PORT", moSmtp.Configuration.Port.ToString(), "CSMTP_CREDENTIAL_USER", "mailer")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moSmtp.Stop()
        File.Delete(mcDbFile)
    End Sub

    <Fact>
    Public Sub SendAll_SendsEachMessage_AndMarksOneThatFails_WithoutStopping()
        ' M1 lists two recipients separated by "; " and has a CC. M3, with an empty To, is
        ' expected to fail while M1 and M2 are still sent.
        Queue("M1", "CEMAIL_TO", "ann@example.com; bob@example.com", "CEMAIL_CC", "cy@example.com")
        Insert("GST_EMAIL_ATTACHMENT", "CEMAIL_ID", "M1", "CFILE_NAME", "report", "CFILE_EXTENSION", "pdf", "OFILE", New Byte() {1})
        Insert("GST_EMAIL_ATTACHMENT", "CEMAIL_ID", "M1", "CFILE_NAME", "notes", "CFILE_EXTENSION", ".txt", "OFILE", New Byte() {2})
        Queue("M2")
        Insert("GST_EMAIL_EMBEDDED", "CEMAIL_ID", "M2", "CFILE_ID", "logo", "OFILE", New Byte() {3})
        Queue("M3", "CEMAIL_TO", "")

        Call New R_Sender().R_SendAll()

        Assert.Equal({"Subject M1", "Subject M2"}, moSmtp.ReceivedEmail.Select(Function(m) m.Subject).OrderBy(Function(s) s))
        Dim loM1 = moSmtp.ReceivedEmail.Single(Function(m) m.Subject = "Subject M1")
        Assert.Equal({"ann@example.com", "bob@example.com"}, loM1.ToAddresses.Select(Function(a) a.Address))
        Assert.Equal("cy@example.com", loM1.CcAddresses.Single().Address)
        ' Attachment names are expected as "n of total_name.ext", numbered in insert order.
        Assert.Contains("name=""1 of 2_report.pdf""", loM1.Data)
        Assert.Contains("name=""2 of 2_notes.txt""", loM1.Data)
        ' Only M3 should remain, with status 00, the error flag and its message; sent rows are
        ' expected to be removed.
        Assert.Equal("M3|00|1|Empty Email To field", Scalar("select group_concat(CEMAIL_ID || '|' || CSTATUS || '|' || LFLAG_ERROR || '|' || CERROR_MESSAGE) from GST_EMAIL_OUTBOX"))
        ' The attachment and embedded rows of sent messages are expected to be deleted too; M3 had
        ' none, so the total is 0.
        Assert.Equal("0", Scalar("select (select count(*) from GST_EMAIL_ATTACHMENT) + (select count(*) from GST_EMAIL_EMBEDDED)"))
    End Sub

    <Fact>
    Public Sub SendAll_JustPriority_SendsOnlyThePriorityMessage()
        Queue("P", "LFLAG_PRIORITY", 1)
        Queue("N")

        Call New R_Sender().R_SendAll(True)

        Assert.Equal("Subject P", moSmtp.ReceivedEmail.Single().Subject)
        ' N is left queued and untouched, still 00.
        Assert.Equal("N|00", Scalar("select group_concat(CEMAIL_ID || '|' || CSTATUS) from GST_EMAIL_OUTBOX"))
    End Sub

    <Fact>
    Public Sub SendById_Html_SendsTheEmbeddedImageAsLinkedResource()
        Queue("H", "LFLAG_HTML", 1, "CEMAIL_BODY", "<img src=""cid:logo"">")
        Insert("GST_EMAIL_EMBEDDED", "CEMAIL_ID", "H", "CFILE_ID", "logo", "OFILE", New Byte() {1, 2, 3})

        Call New R_Sender().R_SendById("H")

        Dim lcData = moSmtp.ReceivedEmail.Single().Data
        Assert.Contains("multipart/related", lcData)
        Assert.Contains("Content-Type: text/html", lcData)
        Assert.Contains("Content-ID: <logo>", lcData)
    End Sub

    <Fact>
    Public Sub Expired_And_InactiveOfAnEarlierDay_AreDeletedUnsent_InactiveOfToday_Stays()
        Queue("EXPIRED", "CVALID_UNTIL", mcYesterday)
        ' This format lets SQLite's strftime, which the stub puts in place of convert(…, 112),
        ' parse the date. NEW below keeps the table's own DCREATE_DATE.
        Queue("OLD", "LFLAG_ACTIVE", 0, "DCREATE_DATE", Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss"))
        Queue("NEW", "LFLAG_ACTIVE", 0)

        Call New R_Sender().R_SendAll()

        Assert.Equal(0, moSmtp.ReceivedEmailCount)
        ' Only NEW should survive, unsent: it is inactive but was created today.
        Assert.Equal("NEW|00", Scalar("select group_concat(CEMAIL_ID || '|' || CSTATUS) from GST_EMAIL_OUTBOX"))
    End Sub

    <Fact>
    Public Sub Status_ClaimedToday_OrOther_IsSkipped_ClaimOfAnEarlierDay_IsSent()
        Queue("TODAY", "CSTATUS", "01", "CPROCESS_DATE", Today.ToString("yyyyMMdd"))
        Queue("OTHER", "CSTATUS", "02")
        Queue("STALE", "CSTATUS", "01", "CPROCESS_DATE", mcYesterday)

        Call New R_Sender().R_SendAll()

        Assert.Equal("Subject STALE", moSmtp.ReceivedEmail.Single().Subject)
        ' The subquery is ordered by id so that the concatenated string comes out in a fixed order
        ' for the comparison.
        Assert.Equal("OTHER|02,TODAY|01", Scalar("select group_concat(CEMAIL_ID || '|' || CSTATUS) from (select * from GST_EMAIL_OUTBOX order by CEMAIL_ID)"))
    End Sub

    <Fact>
    Public Sub MissingMessage_Or_MissingConfig_RaisesAndMarksTheRow()
        ' NONE has no GSM_SMTP_CONFIG row.
        Queue("NOCONFIG", "CSMTP_ID", "NONE")

        ' ABSENT has no outbox row at all.
        Assert.Throws(Of R_Exception)(Sub() Call New R_Sender().R_SendById("ABSENT"))
        Dim loEx = Assert.Throws(Of R_Exception)(Sub() Call New R_Sender().R_SendById("NOCONFIG"))

        Assert.Contains("Config with Id NONE not found", loEx.Message)
        Assert.Equal("00|1|Config with Id NONE not found", Scalar("select CSTATUS || '|' || LFLAG_ERROR || '|' || CERROR_MESSAGE from GST_EMAIL_OUTBOX"))
    End Sub

    <Fact>
    Public Sub SmtpServerNotAnswering_RaisesAndMarksTheRow()
        Queue("M")
        ' With the server stopped, the SMTP connection fails during the send.
        moSmtp.Stop()

        Assert.Throws(Of R_Exception)(Sub() Call New R_Sender().R_SendById("M"))

        ' (CERROR_MESSAGE <> '') gives 1 for any stored message, so the assert does not rely on
        ' the socket error's wording.
        Assert.Equal("00|1|1", Scalar("select CSTATUS || '|' || LFLAG_ERROR || '|' || (CERROR_MESSAGE <> '') from GST_EMAIL_OUTBOX"))
    End Sub

    <Fact>
    Public Sub SendById_RowClaimedByAnotherRunAfterItWasRead_IsNotSent()
        Queue("M")
        ' Hooks OnClaim into the log4net repository of R_Sender's assembly. When R_Sender logs a
        ' message starting with "Set Process", the update marks the row as claimed today by
        ' another run, after R_Sender has already read it.
        log4net.Config.BasicConfigurator.Configure(log4net.LogManager.GetRepository(GetType(R_Sender).Assembly),
            New OnClaim With {.Run = Sub() Exec("update GST_EMAIL_OUTBOX set CSTATUS='01', CPROCESS_DATE=@p0", Today.ToString("yyyyMMdd"))})

        Call New R_Sender().R_SendById("M")

        Assert.Equal(0, moSmtp.ReceivedEmailCount)
    End Sub

    ''' <summary>Runs Run once when R_Sender is about to claim a row, as another run's claim.</summary>
    Private Class OnClaim
        Inherits log4net.Appender.AppenderSkeleton
        Public Run As Action
        Protected Overrides Sub Append(ByVal poEvent As log4net.Core.LoggingEvent)
            ' In a single-line If, both statements belong to Then, so Run is cleared only after
            ' its one call and later log messages do nothing.
            If poEvent.RenderedMessage.StartsWith("Set Process") Then Run?.Invoke() : Run = Nothing
        End Sub
    End Class

    ''' <summary>Queues a sendable message; paColumnValues (name, value, …) overrides or adds columns.</summary>
    Private Sub Queue(ByVal pcId As String, ByVal ParamArray paColumnValues() As Object)
        Insert("GST_EMAIL_OUTBOX", New Object() {"CEMAIL_ID", pcId, "CSMTP_ID", "LOCAL", "CEMAIL_FROM", "shop@example.com",
               "CEMAIL_TO", "ann@example.com", "CEMAIL_SUBJECT", "Subject " & pcId, "CEMAIL_BODY", "Body"}.Concat(paColumnValues).ToArray())
    End Sub

    Private Sub Insert(ByVal pcTable As String, ByVal ParamArray paColumnValues() As Object)
        Dim loColumns As New Dictionary(Of String, Object)
        ' Values are read as name/value pairs; an odd count would index past the end.
        For lnIdx = 0 To paColumnValues.Length - 1 Step 2
            loColumns(paColumnValues(lnIdx)) = paColumnValues(lnIdx + 1)
        Next
        ' Placeholders @p0… follow the key order, and Values enumerates in that same order, so
        ' each value binds to its column.
        Exec(String.Format("insert into {0} ({1}) values ({2})", pcTable, String.Join(",", loColumns.Keys),
                           String.Join(",", loColumns.Keys.Select(Function(c, i) "@p" & i))), loColumns.Values.ToArray())
    End Sub

    Private Function Scalar(ByVal pcQuery As String) As String
        Return CStr(Exec(pcQuery))
    End Function

    Private Function Exec(ByVal pcQuery As String, ByVal ParamArray paValues() As Object) As Object
        ' This opens its own connection instead of going through the stub, so the queries are
        ' plain SQLite and are not rewritten.
        Using loConn As New SqliteConnection("Data Source=" & mcDbFile & ";Pooling=False")
            loConn.Open()
            Dim loCmd = loConn.CreateCommand()
            loCmd.CommandText = pcQuery
            For lnIdx = 0 To paValues.Length - 1
                loCmd.Parameters.AddWithValue("@p" & lnIdx, paValues(lnIdx))
            Next
            Return loCmd.ExecuteScalar()
        End Using
    End Function

End Class
