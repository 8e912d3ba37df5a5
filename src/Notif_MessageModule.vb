' Sends queued push notifications from the database to a push service over HTTP and marks each
' posted recipient row as processed. Main runs SendNotif once and logs any exception that escapes
' it. SendNotif opens one database connection and loads the credentials for each app type. It then
' reads every recipient row still flagged LPROCESS = 0 and, for each one, builds a JSON payload,
' posts it, and after a successful response sets the row's flag to 1 so later runs skip it. Every
' query in the run shares that one connection, which a Finally block closes whether or not the run
' fails.
Imports System.Net

Module Notif_MessageModule

    ''' <summary>
    ''' Entry point for a single run; an exception raised by SendNotif, including one raised after
    ''' its connection is closed, is logged here instead of ending the process unhandled.
    ''' </summary>
    Sub Main()
        Try
            SendNotif()
        Catch ex As Exception
            Logger.Log.Error(ex)
        End Try
    End Sub

    Private Sub Notif()

        Dim request As System.Net.HttpWebRequest = WebRequest.Create("https://onesignal.com/api/v1/notifications")
        request.KeepAlive = True
        request.Method = "POST"
        request.ContentType = "application/json; charset=utf-8"
        request.Headers.Add("authorization", "Basic YOUR_REST_API_KEY")

        Dim strfilt As String = ""
        Dim playerid As String = "PLAYER_ID_1"
        Dim playerid2 As String = "PLAYER_ID_2"
        strfilt = strfilt & """" & playerid & ""","
        strfilt = strfilt & """" & playerid2 & ""","
        strfilt = Left(strfilt, Len(strfilt) - 1)
        Dim strNotif As String = "{""app_id"": ""YOUR_APP_ID"",""headings"": {""en"": ""Overtime Need Approval""},""small_icon"": ""appicon"",""large_icon"": ""appicon"",""android_group"": """",""url"": ""http://www.google.com"",""android_group_message"": {""en"": ""You have 3 new messages""},""contents"": {""en"": ""Emp 1 ada Overtime yang butuh di approve""},""data"": {""page"":""HOME"",""cref_no"":"""",""vibrate"":""0"",""tag"":""Invoice"",""id"":""c00821"",""force_show_in_foreground"":""True""},""include_player_ids"": [" & strfilt & "]}"
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(strNotif)

        Dim responseString As String = Nothing
        Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Works through the pending rows in the order the query returns them; a failed send or update
    ''' for one row is caught inside the loop, so the remaining rows are still attempted.
    ''' </summary>
    Private Sub SendNotif()
        Dim strNotif As String
        Dim lcQuery As String = ""

        Dim lotrans = New R_BackEnd.R_Db()
        Dim loConn As Common.DbConnection
        Dim loListNo As List(Of GetMobileNotificationMessageResultDTO)
        ' Collects errors from the status updates below; it is checked after each update and once
        ' more at the very end, after the connection has been released.
        Dim loException As New R_Common.R_Exception

        ' Opened once and passed to every query and update in this run; the Finally block releases
        ' it on every path, including the early Return.
        loConn = lotrans.GetConnection("")

        Logger.Log.Debug("Start")

        Try



            ' URL_NOTIF is the endpoint for every post, the icon values are copied into each
            ' payload unchanged, and CLOGIN_ID is written to CUPDATE_BY on each processed row.
            Dim CompanyId As String = System.Configuration.ConfigurationManager.AppSettings("COMPANY_ID")
            Dim URL_NOTIF As String = System.Configuration.ConfigurationManager.AppSettings("URL_NOTIF")
            Dim smalliconAppSet As String = System.Configuration.ConfigurationManager.AppSettings("SMALL_ICON")
            Dim largeiconappSet As String = System.Configuration.ConfigurationManager.AppSettings("LARGE_ICON")
            Dim lcUpdateBy As String = System.Configuration.ConfigurationManager.AppSettings("CLOGIN_ID")


            Dim loListAppId As New List(Of GetMobileNotificationMessageResultDTO)

            lcQuery = String.Format("SELECT * FROM GSM_MOBILE_APP_CONFIG ", CompanyId.Trim)

            ' All config rows are loaded once here, and each notification row searches this list
            ' in memory by CAPP_TYPE.
            loListAppId = lotrans.SqlExecObjectQuery(Of GetMobileNotificationMessageResultDTO)(lcQuery, loConn, False)

            ' With no config rows there is no key to authenticate with, so the run stops here, and
            ' Finally still closes the connection.
            If loListAppId.Count = 0 Then
                Logger.Log.Error("Company Id is invalid")
                Return
            End If

            ' Only rows with LPROCESS = 0 are read, so the status update below acts as the done
            ' marker; a row whose post throws stays at 0 and is read again on the next run.
            lcQuery = String.Format(" SELECT * FROM GSM_MOBILE_NOTIFICATION(NOLOCK) A " &
                                    "INNER JOIN GSM_MOBILE_NOTIFICATION_RECIPIENT(NOLOCK) B ON B.CPROPERTY_ID = A.CPROPERTY_ID AND B.CREF_NO = A.CREF_NO " &
                                    "WHERE B.LPROCESS = 0 ", CompanyId.Trim)

            loListNo = lotrans.SqlExecObjectQuery(Of GetMobileNotificationMessageResultDTO)(lcQuery, loConn, False)

            ' Both stay empty, so every payload carries an empty "url" and an empty "page".
            Dim urlimg As String = ""
            Dim pages As String = ""

            ' Sets TLS 1.2 for all HTTP connections this process opens, and must run before the
            ' first request below is created.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            If loListNo.Count > 0 Then
                For Each loList In loListNo
                    ' An ALL row with no member devices, or a row of another recipient type,
                    ' builds no payload, so its post is empty and is refused.
                    strNotif = ""

                    ' A row with a blank device ID gets no request and no update, so it stays
                    ' pending.
                    If loList.CFCM_ID.Trim <> "" Then

                        ' Each app type has its own key and app ID. A CAPP_TYPE with no config row
                        ' gives Nothing for both, so the service refuses that row's post and the
                        ' row stays unprocessed.
                        Dim hasilAUTH As String = (From DataForm In loListAppId
                                                   Where DataForm.CAPP_TYPE.Trim = loList.CAPP_TYPE.Trim
                                                   Select DataForm.CTOKEN_ID).FirstOrDefault
                        Dim hasilAPPID As String = (From DataForm In loListAppId
                                                    Where DataForm.CAPP_TYPE.Trim = loList.CAPP_TYPE.Trim
                                                    Select DataForm.CAPP_ID).FirstOrDefault

                        ' Each row gets a new request object, because an HttpWebRequest sends only
                        ' one body and receives only one response.
                        Dim request As System.Net.HttpWebRequest = WebRequest.Create(URL_NOTIF)
                        request.KeepAlive = True
                        request.Method = "POST"
                        request.ContentType = "application/json; charset=utf-8"
                        request.Headers.Add("authorization", "Basic " & hasilAUTH)


                        ' The payload shape depends on CRECIPIENT_TYPE. INDIVIDUAL targets only
                        ' this row's own device ID, and the first two characters of the trimmed
                        ' CAPP_TYPE choose the data tag: "OSAPP" gives "order", "PMAPP" gives
                        ' "package", and any other prefix gives no tag.
                        If loList.CRECIPIENT_TYPE.Trim = "INDIVIDUAL" Then
                            If Left(loList.CAPP_TYPE.Trim, 2) = "OS" Then
                                ' Text from the database passes through JavaScriptStringEncode so
                                ' quotes and backslashes can't end the JSON string early; for
                                ' example, a title Say "hi" goes out as Say \"hi\".
                                strNotif = "{""app_id"": """ & hasilAPPID & """,""headings"": {""en"": """ & HttpUtility.JavaScriptStringEncode(loList.CTITLE) & """},""small_icon"": """ & smalliconAppSet & """,""large_icon"": """ & largeiconappSet & """,""url"": """ & urlimg & """,""android_group"": """ & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE_GROUP) & """,""contents"": {""en"": """ & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE) & """},""data"": {""tag"":""order"",""page"":""" & pages & """,""cref_no"":""" & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE_REF_ID) & """},""include_player_ids"": [""" & HttpUtility.JavaScriptStringEncode(loList.CFCM_ID) & """]}"
                            ElseIf Left(loList.CAPP_TYPE.Trim, 2) = "PM" Then
                                strNotif = "{""app_id"": """ & hasilAPPID & """,""headings"": {""en"": """ & HttpUtility.JavaScriptStringEncode(loList.CTITLE) & """},""small_icon"": """ & smalliconAppSet & """,""large_icon"": """ & largeiconappSet & """,""url"": """ & urlimg & """,""android_group"": """ & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE_GROUP) & """,""contents"": {""en"": """ & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE) & """},""data"": {""tag"":""package"",""page"":""" & pages & """,""cref_no"":""" & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE_REF_ID) & """},""include_player_ids"": [""" & HttpUtility.JavaScriptStringEncode(loList.CFCM_ID) & """]}"
                            Else
                                strNotif = "{""app_id"": """ & hasilAPPID & """,""headings"": {""en"": """ & HttpUtility.JavaScriptStringEncode(loList.CTITLE) & """},""small_icon"": """ & smalliconAppSet & """,""large_icon"": """ & largeiconappSet & """,""url"": """ & urlimg & """,""android_group"": """ & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE_GROUP) & """,""contents"": {""en"": """ & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE) & """},""data"": {""page"":""" & pages & """,""cref_no"":""" & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE_REF_ID) & """},""include_player_ids"": [""" & HttpUtility.JavaScriptStringEncode(loList.CFCM_ID) & """]}"
                            End If
                        ElseIf loList.CRECIPIENT_TYPE.Trim = "ALL" Then
                            Dim loListAll As New List(Of GetMobileNotificationMessageResultDTO)
                            ' For ALL, the row's own device ID only lets the row into this block,
                            ' and the targets are every distinct non-empty device ID of members of
                            ' the configured company. Doubling single quotes keeps the company ID
                            ' inside its SQL literal, so A'B becomes A''B.
                            lcQuery = String.Format(" SELECT DISTINCT CFCM_ID FROM ESM_MEMBER(NOLOCK) WHERE CCOMPANY_ID = '{0}' " &
                            " AND CFCM_ID <> ''", CompanyId.Trim.Replace("'", "''"))

                            ' This runs once per ALL row on the shared connection, so the member
                            ' list is read at the moment that row is sent.
                            loListAll = lotrans.SqlExecObjectQuery(Of GetMobileNotificationMessageResultDTO)(lcQuery, loConn, False)

                            Dim strfilters As String = ""
                            If loListAll.Count > 0 Then
                                For Each crow In loListAll
                                    ' Each ID is wrapped in quotes and followed by a comma.
                                    strfilters = strfilters & """" & HttpUtility.JavaScriptStringEncode(crow.CFCM_ID) & ""","
                                Next
                                ' Removes the trailing comma, so for IDs x and y the text "x","y",
                                ' becomes "x","y". It runs only when at least one ID was added, so
                                ' the string is never empty here.
                                strfilters = Left(strfilters, Len(strfilters) - 1)
                                ' Uses the same fields as the untagged INDIVIDUAL payload, with
                                ' the member ID list as include_player_ids.
                                strNotif = "{""app_id"": """ & hasilAPPID & """,""headings"": {""en"": """ & HttpUtility.JavaScriptStringEncode(loList.CTITLE) & """},""small_icon"": """ & smalliconAppSet & """,""large_icon"": """ & largeiconappSet & """,""url"": """ & urlimg & """,""android_group"": """ & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE_GROUP) & """,""contents"": {""en"": """ & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE) & """},""data"": {""page"":""" & pages & """,""cref_no"":""" & HttpUtility.JavaScriptStringEncode(loList.CMESSAGE_REF_ID) & """},""include_player_ids"": [" & strfilters & "]}"
                            End If

                        End If
                        ' The exact body is logged before sending, which is the first place to
                        ' look when the service rejects a post.
                        Logger.Log.Debug(strNotif)
                        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(strNotif)
                        Dim responseString As String = Nothing
                        ' INDIVIDUAL rows take the first branch, and every other recipient type,
                        ' ALL included, takes the second.
                        If loList.CRECIPIENT_TYPE.Trim = "INDIVIDUAL" Then
                            If loList.CFCM_ID.Trim <> "" Then
                                Try

                                    ' The body must be written and its stream closed before
                                    ' GetResponse; an error status makes GetResponse throw a
                                    ' WebException, which skips the update so the row stays
                                    ' pending.
                                    Dim requestStream As IO.Stream = request.GetRequestStream()
                                    requestStream.Write(byteArray, 0, byteArray.Length)
                                    requestStream.Close()

                                    Dim response As System.Net.HttpWebResponse = request.GetResponse()
                                    Dim reader As New IO.StreamReader(response.GetResponseStream())
                                    responseString = reader.ReadToEnd()
                                    reader.Close()
                                    response.Close()
                                    Logger.Log.Debug(responseString)


                                    Try

                                        ' The update matches on CMESSAGE_ID, so every recipient
                                        ' row sharing this message ID is flagged, not only the
                                        ' current one. Single quotes in both values are doubled,
                                        ' as in the company query.
                                        lcQuery = "UPDATE GSM_MOBILE_NOTIFICATION_RECIPIENT " &
                                            "SET LPROCESS = 1 ," &
                                            "CUPDATE_BY = '" & Replace(lcUpdateBy, "'", "''") & "'," &
                                            "DUPDATE_DATE = GETDATE() " &
                                            "WHERE CMESSAGE_ID = '" & Replace(loList.CMESSAGE_ID, "'", "''") & "'"
                                        Logger.Log.Debug(lcQuery)
                                        lotrans.SqlExecNonQuery(lcQuery, loConn, False, 0)
                                    Catch ex As Exception
                                        loException.Add(ex)
                                    End Try

                                    loException.ThrowExceptionIfErrors()


                                Catch ex As Exception
                                    Logger.Log.Error("send Notif has Error Individual")
                                    Logger.Log.Error(ex)
                                End Try

                            End If
                        Else
                            Try
                                Logger.Log.Debug("mulai send")
                                ' The numbered debug lines show in the log how far a send got
                                ' before it failed.
                                Dim requestStream As IO.Stream = request.GetRequestStream()
                                Logger.Log.Debug("mulai send2")
                                requestStream.Write(byteArray, 0, byteArray.Length)
                                requestStream.Close()
                                Logger.Log.Debug("mulai send3")
                                Dim response As System.Net.HttpWebResponse = request.GetResponse()
                                Logger.Log.Debug("mulai send4")
                                Dim reader As New IO.StreamReader(response.GetResponseStream())
                                Logger.Log.Debug("mulai send5")
                                responseString = reader.ReadToEnd()
                                reader.Close()
                                response.Close()
                                Logger.Log.Debug("mulai send6")
                                Logger.Log.Debug(responseString)


                                Try

                                    ' This is the same status update as the INDIVIDUAL branch, so
                                    ' an ALL row is flagged after one post that covers all its
                                    ' member devices.
                                    lcQuery = "UPDATE GSM_MOBILE_NOTIFICATION_RECIPIENT " &
                                        "SET LPROCESS = 1 ," &
                                        "CUPDATE_BY = '" & Replace(lcUpdateBy, "'", "''") & "'," &
                                        "DUPDATE_DATE = GETDATE() " &
                                        "WHERE CMESSAGE_ID = '" & Replace(loList.CMESSAGE_ID, "'", "''") & "' "
                                    Logger.Log.Debug(lcQuery)
                                    lotrans.SqlExecNonQuery(lcQuery, loConn, False, 0)
                                Catch ex As Exception
                                    loException.Add(ex)
                                End Try

                                loException.ThrowExceptionIfErrors()
                            Catch ex As Exception
                                Logger.Log.Error("send Notif has Error all")
                                Logger.Log.Error(ex)
                            End Try
                        End If
                    End If

                Next
            End If


        Catch ex As Exception
            ' Errors outside the per-row Try blocks end up here and stop the loop, for example a
            ' failed query or a missing COMPANY_ID setting, since Trim on Nothing throws.
            Logger.Log.Error("Connection has Error")
            Logger.Log.Error(ex)
        Finally
            ' The connection is closed only if it is open, then disposed and cleared, so it is
            ' released on every path.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        Logger.Log.Debug("End")
        ' Runs after the connection is released, so anything raised here reaches Main's handler
        ' with no connection left open.
        loException.ThrowExceptionIfErrors()
    End Sub

End Module
