''' <summary>
''' Runs the scheduled job (Main) on the SQLite database of App.config, made anew from the shipped
''' schema for each test, with a listener on URL_NOTIF standing where the push service would be.
''' </summary>
Public Class NotifJobTests
    Implements IDisposable

    Private ReadOnly moDb As New R_BackEnd.R_Db
    Private ReadOnly moConn As Common.DbConnection
    Private ReadOnly moListener As New HttpListener
    ''' <summary>
    ''' Posts are queued by the listener thread in Answer while the test thread reads them once Main
    ''' returns. Each entry keeps the Authorization header and the parsed JSON body.
    ''' </summary>
    Private ReadOnly moPosts As New Concurrent.ConcurrentQueue(Of (Authorization As String, Body As JsonElement))
    Private ReadOnly moLog As New IO.StringWriter
    Private ReadOnly moConsole As IO.TextWriter = Console.Out
    ''' <summary>
    ''' This is the status Answer gives to a post that parses and has a non-empty app_id. A test
    ''' sets it to 400 to have those posts refused.
    ''' </summary>
    Private mnStatus As Integer = 200

    Shared Sub New()
        ' This points ConfigurationManager at the built PushNotifFENRATRA.dll.config, so Setting,
        ' GetConnection and Main read the same App.config settings. It runs before any instance is
        ' made.
        AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", IO.Path.Combine(AppContext.BaseDirectory, "PushNotifFENRATRA.dll.config"))
    End Sub

    Public Sub New()
        ' An empty name opens DefaultConnection. This one connection stays open for the whole
        ' test, because Execute passes plCloseConn as False.
        moConn = moDb.GetConnection("")
        ' Dropping the tables and then rerunning schema.sql gives each test empty tables.
        For Each lcTable In {"GSM_MOBILE_APP_CONFIG", "GSM_MOBILE_NOTIFICATION", "GSM_MOBILE_NOTIFICATION_RECIPIENT", "ESM_MEMBER"}
            Execute("DROP TABLE IF EXISTS " & lcTable)
        Next
        Execute(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        ' Each row maps an app type to an app id and a key. For example, OSAPP rows must post
        ' app_id "app-os" with the header "Basic key-os".
        Execute("INSERT INTO GSM_MOBILE_APP_CONFIG VALUES ('OSAPP', 'app-os', 'key-os'), ('PMAPP', 'app-pm', 'key-pm'), ('HRAPP', 'app-hr', 'key-hr')")
        ' HttpListener prefixes must end in "/".
        moListener.Prefixes.Add(Setting("URL_NOTIF") & "/")
        moListener.Start()
        ' Answer must already be listening when Main posts.
        Task.Run(AddressOf Answer)
        ' Whatever is written to the console during the test lands in moLog, where the assertions
        ' search it for log messages.
        Console.SetOut(moLog)
    End Sub

    <Fact>
    Public Sub IndividualPush_PostsTheRowToItsDevice_ThenMarksItProcessed()
        AddRecipient("M1", "INDIVIDUAL", "OSAPP", "device-1")
        Execute("UPDATE GSM_MOBILE_NOTIFICATION SET CTITLE = 'Say ""hi"" \' || char(10) || 'now'")

        Notif_MessageModule.Main()

        Dim loPost = Assert.Single(moPosts)
        Assert.Equal("Basic key-os", loPost.Authorization)
        Assert.Equal("app-os", loPost.Body.GetProperty("app_id").GetString())
        Assert.Equal("Say ""hi"" \" & vbLf & "now", loPost.Body.GetProperty("headings").GetProperty("en").GetString())
        Assert.Equal("Message M1", loPost.Body.GetProperty("contents").GetProperty("en").GetString())
        Assert.Equal("Group M1", loPost.Body.GetProperty("android_group").GetString())
        Assert.Equal("Ref M1", loPost.Body.GetProperty("data").GetProperty("cref_no").GetString())
        Assert.Equal({"device-1"}, PlayerIds(loPost.Body))
        ' (DUPDATE_DATE IS NOT NULL) gives 1 when a date was set. So "1|login|1" means the row was
        ' processed, stamped with CLOGIN_ID and dated.
        Assert.Equal("1|" & Setting("CLOGIN_ID") & "|1", Scalar("SELECT LPROCESS || '|' || CUPDATE_BY || '|' || (DUPDATE_DATE IS NOT NULL) FROM GSM_MOBILE_NOTIFICATION_RECIPIENT"))
    End Sub

    <Fact>
    Public Sub BroadcastPush_PostsOnceToEveryDistinctDeviceOfTheCompany_ThenMarksItProcessed()
        AddRecipient("M1", "ALL", "PMAPP", "all")
        Dim lcCompany = Setting("COMPANY_ID")
        ' U3 repeats device-1, U4 has a blank device and U5 belongs to another company. Only
        ' device-1 and device-2 may be posted, and since their order is not fixed they are sorted
        ' before the comparison.
        Execute($"INSERT INTO ESM_MEMBER VALUES ('{lcCompany}', 'U1', 'device-1'), ('{lcCompany}', 'U2', 'device-2'), ('{lcCompany}', 'U3', 'device-1'), ('{lcCompany}', 'U4', ''), ('OTHER', 'U5', 'device-9')")

        Notif_MessageModule.Main()

        Dim loPost = Assert.Single(moPosts)
        Assert.Equal("Basic key-pm", loPost.Authorization)
        Assert.Equal({"device-1", "device-2"}, PlayerIds(loPost.Body).OrderBy(Function(lcId) lcId))
        Assert.Equal("1|" & Setting("CLOGIN_ID"), Scalar("SELECT LPROCESS || '|' || CUPDATE_BY FROM GSM_MOBILE_NOTIFICATION_RECIPIENT"))
    End Sub

    <Fact>
    Public Sub Tag_IsOrderForOS_PackageForPM_AndNoneForOtherAppTypes()
        AddRecipient("M1", "INDIVIDUAL", "OSAPP", "device-1")
        AddRecipient("M2", "INDIVIDUAL", "PMAPP", "device-2")
        AddRecipient("M3", "INDIVIDUAL", "HRAPP", "device-3")

        Notif_MessageModule.Main()

        ' Posts are keyed by app_id. A post with no data.tag maps to Nothing.
        Dim loTags = moPosts.ToDictionary(Function(loPost) loPost.Body.GetProperty("app_id").GetString(),
                                          Function(loPost) If(loPost.Body.GetProperty("data").TryGetProperty("tag", Nothing), loPost.Body.GetProperty("data").GetProperty("tag").GetString(), Nothing))
        Assert.Equal("order", loTags("app-os"))
        Assert.Equal("package", loTags("app-pm"))
        Assert.Null(loTags("app-hr"))
    End Sub

    <Fact>
    Public Sub NoAppConfig_LogsCompanyIdInvalid_AndSendsNothing()
        Execute("DELETE FROM GSM_MOBILE_APP_CONFIG")
        AddRecipient("M1", "INDIVIDUAL", "OSAPP", "device-1")

        Notif_MessageModule.Main()

        Assert.Contains("Company Id is invalid", moLog.ToString())
        Assert.Empty(moPosts)
        Assert.Equal("0", Scalar("SELECT LPROCESS FROM GSM_MOBILE_NOTIFICATION_RECIPIENT"))
    End Sub

    <Fact>
    Public Sub BlankDeviceAndRefusedPost_LeaveTheirRowsForTheNextRun()
        AddRecipient("M1", "INDIVIDUAL", "OSAPP", "")
        AddRecipient("M2", "INDIVIDUAL", "OSAPP", "device-2")
        ' M1 has a blank device and is never posted. M2 is posted but refused with 400. Neither
        ' row is marked, so SUM(LPROCESS) is 0.
        mnStatus = 400

        Notif_MessageModule.Main()

        Assert.Equal({"device-2"}, PlayerIds(Assert.Single(moPosts).Body))
        Assert.Contains("send Notif has Error Individual", moLog.ToString())
        Assert.Equal("0", Scalar("SELECT SUM(LPROCESS) FROM GSM_MOBILE_NOTIFICATION_RECIPIENT"))
    End Sub

    <Fact>
    Public Sub RowsWithNoPayloadOrNoAppConfig_StayUnprocessed_AndDoNotStopLaterRows()
        ' XXAPP has no app config row. M3 is a broadcast with no ESM_MEMBER rows, so no post with
        ' key-pm may appear. Only M2 ends up processed.
        AddRecipient("M1", "INDIVIDUAL", "XXAPP", "device-9")
        AddRecipient("M2", "INDIVIDUAL", "OSAPP", "device-1")
        AddRecipient("M3", "ALL", "PMAPP", "all")

        Notif_MessageModule.Main()

        Assert.DoesNotContain(moPosts, Function(loPost) loPost.Authorization = "Basic key-pm")
        Assert.Equal("M2", Scalar("SELECT GROUP_CONCAT(CMESSAGE_ID) FROM GSM_MOBILE_NOTIFICATION_RECIPIENT WHERE LPROCESS = 1"))
    End Sub

    <Fact>
    Public Sub FailedQuery_IsLoggedWithItsCause()
        ' Without ESM_MEMBER the broadcast query fails, and SQLite's message must reach the log.
        Execute("DROP TABLE ESM_MEMBER")
        AddRecipient("M1", "ALL", "PMAPP", "all")

        Notif_MessageModule.Main()

        Assert.Contains("no such table: ESM_MEMBER", moLog.ToString())
    End Sub

    Private Sub AddRecipient(pcMessageId As String, pcRecipientType As String, pcAppType As String, pcFcmId As String)
        ' The message id doubles as CREF_NO, which ties each recipient row to its notification
        ' row.
        Execute($"INSERT INTO GSM_MOBILE_NOTIFICATION VALUES ('P01', '{pcMessageId}', 'Title {pcMessageId}', 'Message {pcMessageId}', 'Group {pcMessageId}', 'Ref {pcMessageId}')")
        Execute($"INSERT INTO GSM_MOBILE_NOTIFICATION_RECIPIENT (CPROPERTY_ID, CREF_NO, CMESSAGE_ID, CRECIPIENT_TYPE, CAPP_TYPE, CFCM_ID) VALUES ('P01', '{pcMessageId}', '{pcMessageId}', '{pcRecipientType}', '{pcAppType}', '{pcFcmId}')")
    End Sub

    Private Sub Answer()
        Try
            Do
                Dim loContext = moListener.GetContext()
                ' As the service does, a body that is not JSON or has no app_id is refused.
                Dim lnStatus = 400
                Try
                    Dim loBody = JsonDocument.Parse(loContext.Request.InputStream).RootElement
                    moPosts.Enqueue((loContext.Request.Headers("Authorization"), loBody))
                    If loBody.GetProperty("app_id").GetString() <> "" Then lnStatus = mnStatus
                Catch ex As JsonException
                End Try
                loContext.Response.StatusCode = lnStatus
                loContext.Response.Close()
            Loop
        Catch ex As Exception When Not moListener.IsListening
        End Try
    End Sub

    Private Shared Function PlayerIds(poBody As JsonElement) As IEnumerable(Of String)
        Return poBody.GetProperty("include_player_ids").EnumerateArray().Select(Function(loId) loId.GetString())
    End Function

    Private Shared Function Setting(pcKey As String) As String
        Return Configuration.ConfigurationManager.AppSettings(pcKey)
    End Function

    Private Sub Execute(pcSql As String)
        moDb.SqlExecNonQuery(pcSql, moConn, False, 0)
    End Sub

    Private Function Scalar(pcSql As String) As String
        Dim loCommand = moConn.CreateCommand()
        loCommand.CommandText = pcSql
        ' SQLite returns integers as Int64, so a flag comes back as "1" or "0", and a NULL result
        ' comes back as "".
        Return Convert.ToString(loCommand.ExecuteScalar())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener also stops Answer.
        Console.SetOut(moConsole)
        moListener.Close()
        moConn.Dispose()
    End Sub

End Class
