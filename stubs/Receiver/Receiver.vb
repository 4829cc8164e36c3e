' Stand-in for the satellite receiver's HTTP interface, not the device itself: it answers the
' program's requests (tune, key presses, what is tuned, mode) from its own state, on 127.0.0.1.
Public Class Receiver

    ' Each channel: major, minor, stationId, callsign, title and, for the music channel, the
    ' by, cd and title of its nested music object.
    Private Shared ReadOnly Lineup As String()() = {
        New String() {"231", "65535", "2310", "NEWS", "Evening News"},
        New String() {"505", "2", "5052", "SPORT2", "Match Highlights"},
        New String() {"851", "65535", "8510", "MUSIC", "Classic Rock", "The Band", "Long Road", "Open Sky"}}

    Public Major As Integer = 231
    Public Minor As Integer = 65535
    Public Mode As Integer = 0
    Public ReadOnly Keys As New List(Of String)
    Private ReadOnly listener As New HttpListener()

    Public Sub New(ByVal port As Integer)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
    End Sub

    ' Answers one request at a time for as long as the process runs.
    Public Sub Serve()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim query As Specialized.NameValueCollection = context.Request.QueryString
            Dim fields As New List(Of String)
            Console.WriteLine(context.Request.Url.PathAndQuery)
            Select Case context.Request.Url.AbsolutePath
                Case "/tv/tune"
                    Major = query("major")
                    Minor = query("minor")
                    fields.Add(Field("major", Major))
                    fields.Add(Field("minor", Minor))
                Case "/remote/processKey"
                    Dim key As String = query("key")
                    Keys.Add(key)
                    Select Case key
                        Case "poweron" : Mode = 0
                        Case "poweroff" : Mode = 1
                        Case "power" : Mode = 1 - Mode
                    End Select
                    fields.Add(Field("key", Quote(key)))
                Case "/tv/getTuned"
                    fields = Tuned()
                Case "/info/mode"
                    fields.Add(Field("mode", Mode))
                Case Else
                    context.Response.StatusCode = 404
            End Select
            Dim body As Byte() = Encoding.UTF8.GetBytes(Json(fields, ""))
            context.Response.ContentType = "application/json"
            context.Response.ContentLength64 = body.Length
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    ' The tuned channel from the lineup; one that is not in it is off the air.
    Private Function Tuned() As List(Of String)
        Dim channel As String() = Array.Find(Lineup, Function(c) c(0) = CStr(Major) And c(1) = CStr(Minor))
        Dim off_air As Boolean = channel Is Nothing
        If off_air Then channel = New String() {"0", "0", "0", "", ""}
        Dim fields As New List(Of String) From {
            Field("stationId", channel(2)), Field("contentId", Quote(channel(2) & Major)),
            Field("programId", Quote(channel(2) & "01")), Field("materialId", Quote("")),
            Field("startTime", 0), Field("duration", 3600), Field("major", Major), Field("minor", Minor),
            Field("callsign", Quote(channel(3))), Field("isOffAir", LCase(off_air)),
            Field("isVod", "false"), Field("isPpv", "false"), Field("isPurchased", "false"),
            Field("isRecording", "false"), Field("rating", Quote("TV-G")), Field("isPclocked", 1),
            Field("title", Quote(channel(4))), Field("uniqueId", Quote(channel(2) & Minor)),
            Field("keepUntilFull", "false"), Field("isViewed", "false"), Field("expiration", Quote("0")),
            Field("recType", 0), Field("findbyWord", Quote("")), Field("isPartial", "false"),
            Field("priority", Quote("")), Field("offset", 0)}
        If channel.Length > 5 Then
            fields.Add(Field("music", Json(New List(Of String) From {
                Field("by", Quote(channel(5))), Field("cd", Quote(channel(6))), Field("title", Quote(channel(7)))}, "  ")))
        End If
        Return fields
    End Function

    ' One key a line, two spaces of indent a level, as the program splits the answer.
    Private Shared Function Json(ByVal fields As List(Of String), ByVal indent As String) As String
        Return "{" & vbLf & indent & "  " & String.Join("," & vbLf & indent & "  ", fields) & vbLf & indent & "}"
    End Function

    Private Shared Function Field(ByVal key As String, ByVal value As Object) As String
        Return Quote(key) & ": " & value
    End Function

    Private Shared Function Quote(ByVal text As String) As String
        Return Chr(34) & text & Chr(34)
    End Function

End Class

Module Program
    ' Starts the stand-in on the port given as its first argument, 8080 by default.
    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8080)
        Dim receiver As New Receiver(port)
        Console.WriteLine("Receiver stand-in listening on http://127.0.0.1:" & port & "/")
        receiver.Serve()
    End Sub
End Module
