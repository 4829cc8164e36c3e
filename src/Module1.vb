' Parses slash-prefixed command-line switches and controls a receiver over HTTP at a given IP and
' port: it tunes a channel, presses remote keys, prints fields of the tuned program, or prints the
' receiver mode. Main splits the command line, checks each switch, and dispatches to exactly one
' of Change_Channel, Send_Command, Get_Responses or Get_Info, depending on which action switch was
' given. Each of those builds a URL from the IP and port, sends GET requests through WebRequest
' and then ends the process with End. Any failed check or error handler calls Usage, which prints
' help and also ends the process, so no failure path ever returns to its caller.
Option Explicit On
Imports System.Net
Imports System.IO
Module Module1

    Sub Main()

        Dim switch As Array
        Dim chan As String = Nothing
        Dim send As String = Nothing
        Dim fetch As String = Nothing
        Dim comm_ip As String = "127.0.0.1"
        Dim comm_port As String = "8080"

        Dim mode_temp As String = Nothing
        On Error GoTo SwitchValueError

        switch = Split(Command(), "/")
        For i = 1 To UBound(switch)
            switch(i) = "/" & switch(i)
        Next i

        ' With no slash on the command line UBound is 0, and Usage ends the program here.
        If UBound(switch) < 1 Then
            Console.Write(vbCrLf & "Please make sure you use the proper commands and options" & vbCrLf)
            Usage()
        End If

        For i = 1 To UBound(switch)
            ' InStr returning 1 means the switch starts with that text. Switches that match no
            ' branch are silently ignored, and a repeated switch keeps its last value.
            If InStr(switch(i), "/c") = 1 Then
                ' Mid from position 3 drops the two-character switch prefix and keeps the value.
                chan = Trim(Mid(switch(i), 3))
                If IsNumeric(chan) = False Then
                    Console.Write(vbCrLf & "CHANNEL: " & chan & " is not valid, please check channel setting" & vbCrLf)
                    Usage()
                Else
                    ' Implicit numeric conversion is used here: the test allows channels from 1 up
                    ' to 9999.9.
                    If chan * 10 > 99999.9 Or chan < 1 Then
                        Console.Write(vbCrLf & "CHANNEL: " & chan & " is not valid, please check channel setting" & vbCrLf)
                        Usage()
                    End If
                End If
                ' Truncates to one decimal place, and Str adds a leading space for positive
                ' numbers: "202.15" gives 2021.5, then Int gives 2021, then 202.1, then " 202.1".
                chan = Str(Int(chan * 10) / 10)
            ElseIf InStr(switch(i), "/g") = 1 Then
                ' The leading space makes Split in Get_Responses put an empty element at index 0,
                ' so the options start at index 1, which is where its loops begin.
                fetch = " " & Trim(Mid(switch(i), 3))
            ElseIf InStr(switch(i), "/i") = 1 Then
                comm_ip = Trim(Mid(switch(i), 3))
                If IsValidIP(comm_ip) Then
                Else
                    Console.Write(vbCrLf & "IP: " & comm_ip & " is not valid, please check IP settings" & vbCrLf)
                    Usage()
                End If
            ElseIf InStr(switch(i), "/m") = 1 Then
                ' /m takes no value; it selects the fixed info path "mode?".
                mode_temp = "mode?"
            ElseIf InStr(switch(i), "/p") = 1 Then
                comm_port = Trim(Mid(switch(i), 3))
                If IsNumeric(comm_port) = False Then
                    ' A non-numeric port ends the program through Usage without a specific
                    ' message.
                    Usage()
                ElseIf comm_port > 65535 Or comm_port < 0 Then
                    Console.Write(vbCrLf & "PORT: " & comm_port & " is not valid, please check PORT setting" & vbCrLf)
                    Usage()
                End If
            ElseIf InStr(switch(i), "/s") = 1 Then
                send = " " & Trim(Mid(switch(i), 3))
            End If

        Next i

        ' /i and /p only modify the target. Exactly one of the four action variables must be set,
        ' otherwise Usage ends the program.
        If chan = Nothing And send = Nothing And fetch = Nothing And mode_temp = Nothing Then
            Console.Write(vbCrLf & "User must enter at least one /c OR one /g OR one /m OR one /s entry" & vbCrLf)
            Usage()
        ElseIf chan <> Nothing And send = Nothing And fetch = Nothing And mode_temp = Nothing Then
            Change_Channel(comm_ip, comm_port, chan)
        ElseIf send <> Nothing And chan = Nothing And fetch = Nothing And mode_temp = Nothing Then
            Send_Command(comm_ip, comm_port, send)
        ElseIf fetch <> Nothing And chan = Nothing And send = Nothing And mode_temp = Nothing Then
            Get_Responses(comm_ip, comm_port, fetch)
        ElseIf mode_temp <> Nothing And chan = Nothing And send = Nothing And fetch = Nothing Then
            Get_Info(comm_ip, comm_port, mode_temp)
        Else
            'If you get here it means user probably tried sending 2 options to a receiver accidentally
            Console.Write(vbCrLf & "User must enter only one /c OR one /g OR one /m OR one /s entry at once" & vbCrLf)
            Usage()
        End If

        End

' Reached on any runtime error in Main, for example a failed conversion while the channel or port
' is compared.
SwitchValueError:
        Console.Write(vbCrLf & "Please make sure you use the proper commands and options" & vbCrLf)
        Usage()
    End Sub


    ''' <summary>
    ''' Splits my_chan into major and minor parts and tunes with a single /tv/tune request.
    ''' </summary>
    Sub Change_Channel(ByVal my_ip As String, ByVal my_port As String, ByVal my_chan As String)

        On Error GoTo ChanInputError

        Dim majr_chan As String
        Dim minor_chan As String

        'Check for sub channel of 0
        If my_chan <> Int(my_chan) Then
            ' After Main's one-decimal truncation, the last character is the single decimal digit:
            ' " 202.1" gives minor "1" and major 202.
            minor_chan = Strings.Right(my_chan, 1)
            majr_chan = Int(my_chan)
        Else
            'Looks like there is no sub channel, Let's set it to 65535
            minor_chan = 65535
            ' A whole channel such as 202 is sent with minor 65535, the same value Get_Responses
            ' reads back as "no subchannel".
            majr_chan = Int(my_chan)
        End If

        Dim myurl As String = "http://" & my_ip & ":" & my_port & "/tv/tune?major=" & majr_chan & "&minor=" & minor_chan
        Dim req As HttpWebRequest = System.Net.WebRequest.Create(myurl)

        ' The tune happens through the request itself. An unreachable host or an HTTP error status
        ' makes GetResponse throw, which jumps to ChanInputError.
        If req.GetResponse().ContentLength > 0 Then
            ' Read the content using some reader object
            Dim strm As StreamReader = _
                New StreamReader(req.GetResponse().GetResponseStream())

            strm.Close()

        End If
        End
ChanInputError:
        Console.Write(vbCrLf & "There was an issue sending channel to receiver, please check CHANNEL, IP and PORT settings" & vbCrLf)
        Usage()

    End Sub
    ''' <summary>
    ''' Checks every space-separated key name before sending any of them, then presses each key in
    ''' the given order with one request per key.
    ''' </summary>
    Sub Send_Command(ByVal my_ip As String, ByVal my_port As String, ByVal my_comm As String)

        On Error GoTo SendCommError

        ' 43 entries, indexes 0 to 42. They mirror the SEND list printed by Usage, and matching
        ' against them is exact and case-sensitive.
        Dim valid_commands(42) As String
        valid_commands(0) = "power"
        valid_commands(1) = "poweron"
        valid_commands(2) = "poweroff"
        valid_commands(3) = "format"
        valid_commands(4) = "pause"
        valid_commands(5) = "rew"
        valid_commands(6) = "replay"
        valid_commands(7) = "stop"
        valid_commands(8) = "advance"
        valid_commands(9) = "ffwd"
        valid_commands(10) = "record"
        valid_commands(11) = "play"
        valid_commands(12) = "active"
        valid_commands(13) = "list"
        valid_commands(14) = "guide"
        valid_commands(15) = "menu"
        valid_commands(16) = "info"
        valid_commands(17) = "back"
        valid_commands(18) = "exit"
        valid_commands(19) = "up"
        valid_commands(20) = "down"
        valid_commands(21) = "left"
        valid_commands(22) = "right"
        valid_commands(23) = "select"
        valid_commands(24) = "red"
        valid_commands(25) = "green"
        valid_commands(26) = "yellow"
        valid_commands(27) = "blue"
        valid_commands(28) = "chanup"
        valid_commands(29) = "chandown"
        valid_commands(30) = "prev"
        valid_commands(31) = "0"
        valid_commands(32) = "1"
        valid_commands(33) = "2"
        valid_commands(34) = "3"
        valid_commands(35) = "4"
        valid_commands(36) = "5"
        valid_commands(37) = "6"
        valid_commands(38) = "7"
        valid_commands(39) = "8"
        valid_commands(40) = "9"
        valid_commands(41) = "dash"
        valid_commands(42) = "enter"


        Dim one_comm As Array
        ' my_comm starts with the space Main added, so element 0 is empty and skipped. " up up
        ' select" yields up, up, select, and the repeated key is sent twice.
        one_comm = Split(my_comm, " ")

        For i = 1 To UBound(one_comm)
            one_comm(i) = Trim(one_comm(i))
            ' The Nothing test catches the empty elements left by consecutive spaces, such as "up
            ' select".
            If (Not valid_commands.Contains(one_comm(i))) Or (one_comm(i) = Nothing) Then
                Console.Write(vbCrLf & "COMMAND: " & one_comm(i) & " is not valid, please check command setting" & vbCrLf)
                Usage()
            End If
        Next i

        Dim req As HttpWebRequest
        Dim one_get As String


        For i = 1 To UBound(one_comm)


            one_get = "http://" & my_ip & ":" & my_port & "/remote/processKey?key=" & one_comm(i) & "&hold=keyPress"
            req = System.Net.WebRequest.Create(one_get)

            If req.GetResponse().ContentLength > 0 Then
                ' Read the content using some reader object
                Dim strm As StreamReader = _
                    New StreamReader(req.GetResponse().GetResponseStream())

                strm.Close()

            Else
                ' A response with no content is still closed, so its connection is released before
                ' the next key.
                req.GetResponse().Close()
            End If

        Next i

        End
SendCommError:
        Console.Write(vbCrLf & "There was an issue sending command to receiver, please check COMMAND, IP and PORT settings" & vbCrLf)
        Usage()

    End Sub

    ''' <summary>
    ''' Checks the requested field names, fetches /tv/getTuned once, flattens the JSON text and
    ''' prints each requested field in the order given.
    ''' </summary>
    Sub Get_Responses(ByVal my_ip As String, ByVal my_port As String, ByVal my_get As String)




        ' 31 field names, indexes 0 to 30. They match the GET list in Usage, where all and channel
        ' are handled specially below.
        Dim valid_commands(30) As String
        valid_commands(0) = "stationId"
        valid_commands(1) = "contentId"
        valid_commands(2) = "programId"
        valid_commands(3) = "materialId"
        valid_commands(4) = "startTime"
        valid_commands(5) = "duration"
        valid_commands(6) = "major"
        valid_commands(7) = "minor"
        valid_commands(8) = "callsign"
        valid_commands(9) = "isOffAir"
        valid_commands(10) = "isVod"
        valid_commands(11) = "isPpv"
        valid_commands(12) = "isPurchased"
        valid_commands(13) = "isRecording"
        valid_commands(14) = "rating"
        valid_commands(15) = "isPclocked"
        valid_commands(16) = "title"
        valid_commands(17) = "uniqueId"
        valid_commands(18) = "keepUntilFull"
        valid_commands(19) = "isViewed"
        valid_commands(20) = "expiration"
        valid_commands(21) = "recType"
        valid_commands(22) = "findbyWord"
        valid_commands(23) = "isPartial"
        valid_commands(24) = "priority"
        valid_commands(25) = "by"
        valid_commands(26) = "cd"
        valid_commands(27) = "song"
        valid_commands(28) = "offset"
        valid_commands(29) = "all"
        valid_commands(30) = "channel"

        Dim my_title As String = Nothing
        Dim my_major_chan As String = Nothing
        Dim my_minor_chan As String = Nothing

        Dim one_comm As Array
        one_comm = Split(my_get, " ")

        For i = 1 To UBound(one_comm)
            one_comm(i) = Trim(one_comm(i))
            If (Not valid_commands.Contains(one_comm(i))) Or (one_comm(i) = Nothing) Then
                Console.Write(vbCrLf & "GET: " & one_comm(i) & " is not valid, please check GET setting" & vbCrLf)
                Usage()
            End If
        Next i

        ' The error handler is set only after validation; an invalid name has already ended the
        ' program through Usage.
        On Error GoTo GetRespError

        Dim req As HttpWebRequest

        Dim response_str As String
        Dim one_get As String


        one_get = "http://" & my_ip & ":" & my_port & "/tv/getTuned"

        req = System.Net.WebRequest.Create(one_get)

        If req.GetResponse().ContentLength > 0 Then
            ' Read the content using some reader object
            Dim strm As StreamReader = _
                    New StreamReader(req.GetResponse().GetResponseStream())

            Dim response_big_skinned As Array

            ' The prepended line break makes the "all" output start on a fresh line.
            response_str = vbCrLf & strm.ReadToEnd()

            ' These replaces strip braces, quotes and commas, so each line reads like "  major:
            ' 202".
            response_str = Replace(response_str, "{", "")
            response_str = Replace(response_str, "}", "")
            response_str = Replace(response_str, Chr(34), "")
            response_str = Replace(response_str, ",", "")
            ' Any title key indented by four spaces is reported under the name song.
            response_str = Replace(response_str, "    title", "    song")
            ' Splitting on two spaces removes the indentation, so each key/value pair begins an
            ' element. This depends on the response being indented with space pairs.
            response_big_skinned = Split(response_str, "  ")
            strm.Close()

            System.Console.Write(vbCrLf)

            For i = 1 To UBound(one_comm)

                ' "all" prints the whole flattened response, and it can be combined with other
                ' options.
                If one_comm(i) = "all" Then
                    System.Console.Write(response_str)
                ElseIf one_comm(i) = "channel" Then

                    For j = 1 To UBound(response_big_skinned)
                        If InStr(response_big_skinned(j), "major") = 1 Then
                            ' Takes the text from the space after the colon, passes it through Str
                            ' and Trim, and strips a carriage return, leaving the bare major
                            ' number.
                            my_major_chan = Trim(Str(Mid(response_big_skinned(j), (InStr(response_big_skinned(j), ": ") + 1))))
                            my_major_chan = Replace(my_major_chan, Chr(13), "")
                        ElseIf InStr(response_big_skinned(j), "minor") = 1 Then
                            my_minor_chan = Trim(Str(Mid(response_big_skinned(j), (InStr(response_big_skinned(j), ": ") + 1))))
                            ' 65535 marks "no subchannel": major 202 with minor 65535 prints
                            ' "202", and minor 1 prints "202.1".
                            If my_minor_chan = "65535" Then
                                my_minor_chan = ""
                            Else
                                my_minor_chan = "." & my_minor_chan
                            End If
                        End If
                    Next j
                    ' If the response lacks major or minor, the variables stay Nothing and only
                    ' "channel: " is printed.
                    System.Console.Write(one_comm(i) & ": " & my_major_chan & my_minor_chan & vbCrLf)
                Else

                    For j = 1 To UBound(response_big_skinned)

                        ' Matching is by prefix, so an element counts when it begins with the
                        ' option name. The value is printed from just after the colon, trimmed of
                        ' spaces.
                        If InStr(response_big_skinned(j), one_comm(i)) = 1 Then
                            System.Console.Write(one_comm(i) & ": " & Trim(Mid(response_big_skinned(j), (InStr(response_big_skinned(j), ": ") + 1))))
                        End If

                    Next j

                End If

            Next i
        End If

        End

' Reached when the request or the parsing throws, for example when the receiver is unreachable.
GetRespError:
        Console.Write(vbCrLf & "There was an issue sending get to receiver, please check GET, IP and PORT settings" & vbCrLf)
        Usage()
        End

    End Sub

    ''' <summary>
    ''' Requests /info/ followed by my_info, which Main always sets to "mode?", and prints one
    ''' character of the reply.
    ''' </summary>
    Sub Get_Info(ByVal my_ip As String, ByVal my_port As String, ByVal my_info As String)

        On Error GoTo GetInfoError
        Dim req As HttpWebRequest

        Dim response_str As String
        Dim one_get As String


        one_get = "http://" & my_ip & ":" & my_port & "/info/" & my_info

        req = System.Net.WebRequest.Create(one_get)

        If req.GetResponse().ContentLength > 0 Then
            ' Read the content using some reader object
            Dim strm As StreamReader = _
                    New StreamReader(req.GetResponse().GetResponseStream())

            response_str = vbCrLf & strm.ReadToEnd()

            response_str = Replace(response_str, "{", "")
            response_str = Replace(response_str, "}", "")
            response_str = Replace(response_str, Chr(34), "")
            response_str = Replace(response_str, ",", "")
            strm.Close()
            ' Prints the single character after the first ": ", so a reply whose first field is
            ' "mode: 1" prints "1". Per Usage, 0 means active and 1 means standby.
            Console.Write(Trim(Mid(response_str, (InStr(response_str, ": ") + 2), 1)))

        End If

        End
GetInfoError:
        Console.Write(vbCrLf & "There was an issue sending get to receiver, please check INFO, IP and PORT settings" & vbCrLf)
        Usage()
        End

    End Sub

    Function IsValidIP(ByVal my_test_ip As String) As Boolean
        If my_test_ip.Length = 0 Then Return False  'empty string means unassigned
        Dim Result As Boolean = False   'start assuming valid value is false
        Dim Addr As System.Net.IPAddress = Nothing
        Dim Success As Boolean = System.Net.IPAddress.TryParse(my_test_ip, _
            Addr)   'if success, Address is now an IPAddress object
        If Success Then
            ' The round-trip comparison is ordinal, so any difference from the canonical text,
            ' including IPv6 letter case or zero compression, fails.
            If Success And Addr.ToString.CompareTo(my_test_ip) = 0 Then
                Result = True
            Else
                Result = False
            End If
            Addr = Nothing  'done with this
        Else    'conversion failed
            Return False
        End If
        Return Result
    End Function


    ''' <summary>
    ''' Prints the help text and then calls End, which terminates the process. Code after any Usage
    ''' call therefore never runs.
    ''' </summary>
    Private Sub Usage()

        Console.Write("                                                                               " & vbCrLf &
        "Usage: dtvipcontrol /options                                                   " & vbCrLf &
        "Options:                                                                       " & vbCrLf &
        "   /c <channel>            Tune to channel.sub number format:[####.#]          " & vbCrLf &
        "   /g <opt1 opt2 ...>      Get tuned information                               " & vbCrLf &
        "                                                                               " & vbCrLf &
        "               Available GET options:                                          " & vbCrLf &
        "               stationId, contentId, programId, materialId, startTime,         " & vbCrLf &
        "               duration, major, minor, callsign, isOffAir, isVod, isPpv,       " & vbCrLf &
        "               isPurchased, isRecording, rating, isPclocked, title,            " & vbCrLf &
        "               uniqueId, keepUntilFull, isViewed, expiration, recType,         " & vbCrLf &
        "               findbyWord, isPartial, priority, by, cd, song, offset,          " & vbCrLf &
        "               all, channel                                                    " & vbCrLf &
        "                                                                               " & vbCrLf &
        "   /i <ip adress>          ip address for directv receiver (default 127.0.0.1) " & vbCrLf &
        "   /m                      return current mode of receiver (active=0, standy=1)" & vbCrLf &
        "   /p <port>               ip port for directv receiver (default 8080)         " & vbCrLf &
        "   /s <cmd1 cmd2 ...>      Send command(s) or button press(es)                 " & vbCrLf &
        "                                                                               " & vbCrLf &
        "               Available SEND commands:                                        " & vbCrLf &
        "               power, poweron, poweroff, format                                " & vbCrLf &
        "               pause, rew, replay, stop, advance, ffwd, record, play           " & vbCrLf &
        "               active, list, guide, menu, info, back, exit                     " & vbCrLf &
        "               up, down, left, right, select                                   " & vbCrLf &
        "               red, green, yellow, blue                                        " & vbCrLf &
        "               chanup, chandown, prev                                          " & vbCrLf &
        "               0, 1, 2, 3, 4, 5, 6, 7, 8, 9, dash, enter                       " & vbCrLf &
        "                                                                               " & vbCrLf &
        "   DirecTV control utility ver. 1.4                                            " & vbCrLf &
        "   created by Rob Dorvira, December 1,2011                                      " & vbCrLf)

        End

    End Sub

End Module
