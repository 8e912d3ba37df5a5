' Stand-in for the push service's REST "notifications" endpoint, which is an outside server.
' It listens on 127.0.0.1 at the address given (URL_NOTIF of src/App.config), checks each post as
' the service would and answers it; it sends nothing on to any device.
Module PushService

    Sub Main(args As String())
        Dim loListener As New HttpListener
        loListener.Prefixes.Add(args(0).TrimEnd("/"c) & "/")
        loListener.Start()
        Console.WriteLine("Listening on " & args(0))
        Do
            Dim loContext = loListener.GetContext()
            Dim lcBody = New IO.StreamReader(loContext.Request.InputStream).ReadToEnd()
            Dim loErrors = Check(loContext.Request.Headers("Authorization"), lcBody)
            Dim lcAnswer As String
            If loErrors.Count = 0 Then
                lcAnswer = JsonSerializer.Serialize(New With {.id = Guid.NewGuid().ToString(),
                    .recipients = JsonDocument.Parse(lcBody).RootElement.GetProperty("include_player_ids").GetArrayLength()})
                Console.WriteLine("Accepted: " & lcBody)
            Else
                loContext.Response.StatusCode = 400
                lcAnswer = JsonSerializer.Serialize(New With {.errors = loErrors})
                Console.WriteLine("Refused: " & String.Join("; ", loErrors))
            End If
            Dim laAnswer = Text.Encoding.UTF8.GetBytes(lcAnswer)
            loContext.Response.ContentType = "application/json; charset=utf-8"
            loContext.Response.OutputStream.Write(laAnswer, 0, laAnswer.Length)
            loContext.Response.Close()
        Loop
    End Sub

    ''' <summary>The reasons the service would refuse this post; none when it is accepted.</summary>
    Private Function Check(pcAuthorization As String, pcBody As String) As List(Of String)
        Dim loErrors As New List(Of String)
        If pcAuthorization Is Nothing OrElse Not pcAuthorization.StartsWith("Basic ") OrElse pcAuthorization.Substring(6).Trim() = "" Then
            loErrors.Add("authorization must be Basic with a REST API key")
        End If
        Dim loBody As JsonElement
        Try
            loBody = JsonDocument.Parse(pcBody).RootElement
        Catch ex As JsonException
            loErrors.Add("the body is not JSON: " & ex.Message)
            Return loErrors
        End Try
        Dim loValue As JsonElement
        If Not loBody.TryGetProperty("app_id", loValue) OrElse loValue.ValueKind <> JsonValueKind.String OrElse loValue.GetString() = "" Then
            loErrors.Add("app_id is missing")
        End If
        If Not loBody.TryGetProperty("include_player_ids", loValue) OrElse loValue.ValueKind <> JsonValueKind.Array OrElse loValue.GetArrayLength() = 0 Then
            loErrors.Add("include_player_ids must list at least one player")
        End If
        Return loErrors
    End Function

End Module
