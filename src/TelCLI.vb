' Runs a scripted Telnet session from the command line. Main reads a host and dash options, checks
' an optional registration key file against a machine id from getmac, and connects over TCP. It
' then answers the server's Telnet option requests and walks the steps that ReadActions loaded
' from a script file, either sending a line or waiting for expected text. Host, Port, Timeout,
' Username, Password, Freeware and Actions are module-level state that Main fills before the
' session reads them. The key check must run before ReadActions, because ReadActions reads
' Freeware to cap the number of steps.
Imports System.Reflection
Imports System.IO
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Management

Module TelCLI
    ''' <summary>
    ''' One script step: Action is either a line to send (with a newline appended) or lowercase text
    ''' to wait for; Send picks which, and Show echoes the exchanged text to the console.
    ''' </summary>
    Private Structure ActionItem
        Dim Action As String
        Dim Send As Boolean
        Dim Show As Boolean
    End Structure

    Dim Version As String = My.Application.Info.Version.ToString.Substring(0, 3)
    ''' <summary>
    ''' Captured at startup so every coloured message can put the console colour back afterwards.
    ''' </summary>
    Dim oldcolor As ConsoleColor = Console.ForegroundColor
    ''' <summary>
    ''' Starts False and is set True in the shown code only when the key's end date has passed; it
    ''' gates the single-instance mutex and the three-step cap in ReadActions.
    ''' </summary>
    Dim Freeware As Boolean = False
    ''' <summary>
    ''' Keys are Integer step numbers from 0 upward in script order, which lets the session loop
    ''' fetch each step with Actions(ActionIndex).
    ''' </summary>
    Dim Actions As Hashtable = New Hashtable
    ''' <summary>
    ''' Port and Timeout are strings taken straight from the options; Timeout holds seconds, and the
    ''' Integer 30 is converted to "30" here.
    ''' </summary>
    Dim Host As String = "", Port As String = "", Timeout As String = 30
    Dim Username As String = "", Password As String = ""
    ''' <summary>
    ''' Written as the very first bytes after connecting, before anything from the server is read;
    ''' it has the same 255, 253 shape that the negotiation scan treats as a request.
    ''' </summary>
    Dim Negotiation As Byte() = {&HFF, &HFD, &H3}

    ''' <summary>
    ''' Registered first in Main, so any exception that escapes every Try prints its text and ends
    ''' the process with exit code 1.
    ''' </summary>
    Private Sub UnhandledExceptionTrapper(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Console.WriteLine("Unhandled error; " & e.ExceptionObject.ToString())
        Environment.Exit(1)
    End Sub

    ''' <summary>
    ''' Poll waits 1000 microseconds for readability; a readable socket with zero bytes available
    ''' means the peer closed, so that case returns False, while "not readable" or "has data"
    ''' returns True. Any exception, such as on a closed socket, also counts as disconnected.
    ''' </summary>
    Private Function SocketConnected(ByVal s As Socket) As Boolean
        Try
            Return Not (s.Poll(1000, SelectMode.SelectRead) AndAlso (s.Available = 0))
        Catch e As Exception
            Console.WriteLine("(SocketConnected) : " & e.Message & ControlChars.NewLine)
            Return False
        End Try
    End Function

    Sub Main()
        Const DateFormat = "dd.MM.yyyy HH:mm:ss.fff"
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionTrapper
        ' The session path needs a first argument that does not start with "-"; "telcli" alone or
        ' "telcli -u x" shows the usage screen instead.
        If (Environment.GetCommandLineArgs().Length > 1 AndAlso Not Environment.GetCommandLineArgs()(1).Chars(0) = "-") Then
            If Environment.GetCommandLineArgs().Length > 1 Then
                Dim ass As Assembly = Assembly.GetExecutingAssembly()
                Dim CurrentDir As String = Directory.GetCurrentDirectory()
                Dim CmdArray As String() = Regex.Split(Environment.CommandLine, "\s\-")
                Dim CmdHash As New Hashtable
                ' Dir returns an empty string when the key file is absent, so the whole key check
                ' is skipped and Freeware keeps its default.
                If Dir(My.Application.Info.DirectoryPath & "\Registration.Key") <> "" Then
                    Dim sr As StreamReader = New StreamReader(My.Application.Info.DirectoryPath & "\Registration.Key", System.Text.Encoding.ASCII)
                    Dim line() As String = Regex.Split(sr.ReadToEnd, "\r\n")
                    If line.Length > 1 AndAlso line(0) <> "" AndAlso line(1) <> "" Then
                        ' getmac returns an empty string when hashing the serial numbers failed,
                        ' which skips the check.
                        Dim Mac As String = getmac()
                        If Mac <> "" Then
                            Dim s As System.IO.Stream = ass.GetManifestResourceStream("TelCLI.TelCLI.ico")
                            ' The upper bound is s.Length, so kul has one more element than the
                            ' resource holds.
                            Dim kul(CInt(s.Length)) As Byte
                            s.Read(kul, 0, CInt(s.Length))
                            s.Close()
                            ReDim Preserve kul(4000 + line(0).Length + 17)
                            Array.Copy(System.Text.Encoding.ASCII.GetBytes(CStr(line(0) & "TelCLI" & getmac).ToLowerInvariant), 0, kul, kul.Length - (line(0).Length + 18), line(0).Length + 18)
                            If GeneratehashII(kul) = line(1) Then
                                Freeware = False
                            End If
                            ' Freeware is still False at this point in every shown path, so the
                            ' end-date check runs whether or not the hash matched.
                            If Not Freeware Then
                                Dim df As String = "\s(\d{2})\.(\d{2})\.(\d{4})$"
                                If Regex.IsMatch(line(0), df) Then
                                    Dim rEnd As DateTime = New DateTime(CInt(Regex.Match(line(0), df).Groups(3).Value), CInt(Regex.Match(line(0), df).Groups(2).Value), CInt(Regex.Match(line(0), df).Groups(1).Value))
                                    Dim resultDate As TimeSpan = (rEnd.Subtract(Now))
                                    ' rEnd is midnight at the start of the given day, so the key
                                    ' counts as expired from the first moment of that day.
                                    If (resultDate.TotalSeconds <= 0D) Then
                                        Freeware = True
                                        Console.ForegroundColor = ConsoleColor.Yellow
                                        Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - Evaluation period is expired.")
                                        Console.ForegroundColor = oldcolor
                                    End If
                                End If
                            End If
                        End If
                    End If
                    sr.Close()
                End If
                If Freeware Then
                    Dim m As Mutex = Nothing
                    Try
                        Dim bNew As Boolean
                        ' The named mutex is created without ownership; bNew is False when another
                        ' process already created one with the name "telcli", and that second
                        ' instance exits with code 3. Any exception here is ignored and the run
                        ' goes on.
                        m = New Mutex(False, "telcli", bNew)
                        If Not bNew Then
                            Console.WriteLine(ControlChars.NewLine & "Free version allows running only a single instance of TelCLI.")
                            Environment.Exit(3)
                        End If
                        GC.KeepAlive(m)
                    Catch
                    End Try
                End If
                ' The host is the first argument, already checked at the top of Main not to begin
                ' with "-".
                Host = Environment.GetCommandLineArgs()(1)
                Dim i As Integer
                ' Starts at 1 to skip the piece holding the program and host.
                For i = 1 To CmdArray.Length - 1
                    ' A piece with exactly two tokens is "letter value", for example "u admin"
                    ' gives command "u" and value "admin"; values containing spaces produce more
                    ' tokens and take the other branch.
                    If CmdArray(i).Trim().Split(" "c).Length = 2 Then
                        Dim command As String = CmdArray(i).Trim().Split(" "c)(0).Trim().ToLowerInvariant()
                        Dim value As String = ""
                        If command = "s" Then
                            ' The greedy pattern spans from the first to the last double quote
                            ' in this option's own piece of the command line.
                            If Regex.Match(CmdArray(i), """.+""").Success Then
                                ' Quotes are stripped from the captured text, so "-s "C:\a b.txt""
                                ' stores C:\a b.txt.
                                value = Regex.Match(CmdArray(i), """(.+)""").Groups(1).Value.Replace("""", "")
                            ElseIf Regex.Match(Environment.CommandLine, "\-s\s.+").Success Then
                                ' Without quotes, the path runs from "-s " to the next " -" or the
                                ' end of the line.
                                value = Regex.Match(Environment.CommandLine, "\-s\s(.+?)(\s\-|$)").Groups(1).Value.Trim.Replace("""", "")
                            End If
                            ' A path that is not found as given is retried relative to the current
                            ' directory; if that also fails, the value is cleared so -s is not
                            ' stored.
                            If Not My.Computer.FileSystem.FileExists(value) Then
                                value = CurrentDir.TrimEnd("\"c) & "\" & value
                                If Not My.Computer.FileSystem.FileExists(value) Then
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - Script file not found; " & value)
                                    Console.ForegroundColor = oldcolor
                                    value = ""
                                End If
                            End If
                        Else
                            value = CmdArray(i).Trim().Split(" "c)(1).Trim()
                        End If
                        ' A repeated option overwrites the earlier one, so "-u a -u b" leaves "b".
                        If value <> "" Then
                            If Not CmdHash.ContainsKey(command) Then
                                CmdHash.Add(command, value)
                            Else
                                CmdHash(command) = value
                            End If
                        Else
                            ' Also reached when a -s script file could not be found, since value
                            ' was cleared above.
                            Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - Parameter is missing for '" & command & "'")
                        End If
                    ElseIf CmdArray(i).Trim().Split(" "c).Length > 2 Then
                        Dim command As String = CmdArray(i).Trim().Split(" "c)(0).Trim().ToLowerInvariant()
                        If command = "s" Then
                            Dim value As String = CmdArray(i).Trim()
                            ' Only a warning: when no quoted part is found, the failed match below
                            ' yields an empty string and that is still stored for "s".
                            If Not Regex.Match(value, ".\s"".+""").Success Then
                                Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - Required parameter is missing")
                            End If
                            ' Group 1 spans from the first to the last quote in the piece, and any
                            ' inner quotes are removed.
                            value = Regex.Match(value, """(.+)""").Groups(1).Value.Replace("""", "")
                            If Not CmdHash.ContainsKey(command) Then
                                CmdHash.Add(command, value)
                            Else
                                CmdHash(command) = value
                            End If
                        End If
                    End If
                Next
                ' Letters other than u, p, r, t and s stay in CmdHash and are not used.
                If CmdHash.ContainsKey("u") Then
                    Username = CmdHash("u")
                End If
                If CmdHash.ContainsKey("p") Then
                    Password = CmdHash("p")
                End If
                If CmdHash.ContainsKey("r") Then
                    Port = CmdHash("r")
                End If
                If CmdHash.ContainsKey("t") Then
                    Timeout = CmdHash("t")
                End If
                ' Without a -s script, nothing connects and Main ends quietly.
                If CmdHash.ContainsKey("s") Then
                    Try
                        ' The Boolean result of ReadActions is not used; Actions.Count decides
                        ' whether to go on.
                        ReadActions(CmdHash("s"))
                        If Actions.Count = 0 Then
                            Console.ForegroundColor = ConsoleColor.Red
                            Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - No valid action found in script file")
                            Console.ForegroundColor = oldcolor
                            Exit Sub
                        End If
                        ''Start TELNET session
                        Dim client As New TcpClient
                        Dim netStream As NetworkStream = Nothing
                        Dim Capture As String = ""
                        Dim ActionIndex As Integer = 0
                        ' Defaults apply after parsing, so "-r abc" falls back to port 23 and a
                        ' non-numeric -t to 30 seconds.
                        If Not IsNumeric(Port) Then
                            Port = 23
                        End If
                        If Not IsNumeric(Timeout) Then
                            Timeout = 30
                        End If
                        ' A failed connect throws and is reported by the outer catch with the
                        ' "[o]" tag.
                        client.Connect(Host, CInt(Port))
                        netStream = client.GetStream()
                        ' Negotiation and the script run only when the socket still looks
                        ' connected and the stream can both read and write; otherwise Main falls
                        ' through to the end.
                        If SocketConnected(client.Client) AndAlso netStream.CanRead AndAlso netStream.CanWrite Then
                            Dim buffer(127) As Byte
                            Dim bytesread As Integer = 0
                            Dim DataSend As Byte() = {}
                            netStream.Write(Negotiation, 0, Negotiation.Length)
                            netStream.Flush()
                            ' Each pass reads one burst; a burst starting with 255 is parsed as
                            ' Telnet commands and answered, and the first burst starting with any
                            ' other byte is kept as text and ends the loop.
                            Do
                                buffer = New Byte(127) {}
                                DataSend = {}
                                ' A timeout of -1 makes Poll block until data or a close arrives,
                                ' so this loop has no time limit.
                                If client.Client.Poll(-1, SelectMode.SelectRead) Then
                                    bytesread = netStream.Read(buffer, 0, buffer.Length)
                                    ' A full buffer grows while more is queued, so a burst longer
                                    ' than 128 bytes is parsed whole.
                                    While bytesread = buffer.Length AndAlso netStream.DataAvailable
                                        ReDim Preserve buffer(buffer.Length + 127)
                                        ' Each extra read fills only the newly added space; for
                                        ' example 128 bytes read plus 60 more gives bytesread 188
                                        ' in a 256-byte buffer.
                                        bytesread += netStream.Read(buffer, bytesread, buffer.Length - bytesread)
                                    End While
                                End If
                                ' A Byte above 254 can only be 255, the Telnet command byte. A
                                ' closed connection reads 0 bytes, leaves buffer(0) at 0, and so
                                ' takes the text branch with an empty Capture.
                                If buffer(0) > 254 Then
                                    ' Trimming to the bytes actually read lets the scan stop at
                                    ' the data end.
                                    ReDim Preserve buffer(bytesread - 1)
                                    ' Walks the burst one command at a time, appending each reply
                                    ' to DataSend so all replies for the burst go out in one
                                    ' write.
                                    Dim Index As Integer = 0
                                    Do
                                        If buffer(Index) = 255 Then
                                            Index += 1
                                            ' 253 is a request for this side to enable an option;
                                            ' the listed options get the replies their names give,
                                            ' and options not listed get no reply.
                                            If buffer(Index) = 253 Then
                                                Index += 1
                                                Select Case buffer(Index)
                                                    Case &H1
                                                        ReDim Preserve DataSend(DataSend.Length + 2)
                                                        Dim WontEcho As Byte() = {255, 252, 1}
                                                        Array.Copy(WontEcho, 0, DataSend, DataSend.Length - 3, 3)
                                                    Case &H18
                                                        ReDim Preserve DataSend(DataSend.Length + 2)
                                                        Dim WillTermType As Byte() = {255, 251, 24}
                                                        Array.Copy(WillTermType, 0, DataSend, DataSend.Length - 3, 3)
                                                    Case &H1F
                                                        ' The 12-byte window-size reply is a WILL followed
                                                        ' by a subnegotiation carrying width and height as
                                                        ' two bytes each, here 0, 80 and 0, 80, closed by
                                                        ' 255, 240.
                                                        ReDim Preserve DataSend(DataSend.Length + 11)
                                                        Dim WillWindowSize As Byte() = {&HFF, &HFB, &H1F, &HFF, &HFA, &H1F, 0, 80, 0, 80, &HFF, &HF0}
                                                        Array.Copy(WillWindowSize, 0, DataSend, DataSend.Length - 12, 12)
                                                    Case &H20
                                                        ReDim Preserve DataSend(DataSend.Length + 2)
                                                        Dim WontTerminalSpeed As Byte() = {&HFF, &HFC, &H20}
                                                        Array.Copy(WontTerminalSpeed, 0, DataSend, DataSend.Length - 3, 3)
                                                    Case &H21
                                                        ReDim Preserve DataSend(DataSend.Length + 2)
                                                        Dim WillFlowControl As Byte() = {&HFF, &HFB, &H21}
                                                        Array.Copy(WillFlowControl, 0, DataSend, DataSend.Length - 3, 3)
                                                    Case &H23
                                                        ReDim Preserve DataSend(DataSend.Length + 2)
                                                        Dim WontXDisplayLocation As Byte() = {&HFF, &HFC, &H23}
                                                        Array.Copy(WontXDisplayLocation, 0, DataSend, DataSend.Length - 3, 3)
                                                    Case &H27
                                                        ReDim Preserve DataSend(DataSend.Length + 2)
                                                        Dim WontNewEnvironment As Byte() = {&HFF, &HFC, &H27}
                                                        Array.Copy(WontNewEnvironment, 0, DataSend, DataSend.Length - 3, 3)
                                                End Select
                                                ' Steps past the option byte so the scan resumes at
                                                ' the next command.
                                                Index += 1
                                            ElseIf buffer(Index) = 250 Then
                                                Index += 1
                                                ' 250 opens a subnegotiation; for option 24 the
                                                ' fixed 11-byte TermTypeAnswer is queued.
                                                If buffer(Index) = 24 Then
                                                    ReDim Preserve DataSend(DataSend.Length + 10)
                                                    Dim TermTypeAnswer As Byte() = {255, 250, 24, 0, 118, 116, 49, 48, 48, 255, 240}
                                                    Array.Copy(TermTypeAnswer, 0, DataSend, DataSend.Length - 11, 11)
                                                End If
                                                ' From the option byte, moving 4 places skips the
                                                ' option, its request byte and the closing 255, 240;
                                                ' for 255, 250, 24, 1, 255, 240 the index goes from
                                                ' 2 to 6, just past the end.
                                                Index += 4
                                            ElseIf buffer(Index) = 251 Then
                                                Index += 1
                                                ' 251 is the server offering to enable an option;
                                                ' offers for options 1 and 5 are refused with the
                                                ' replies named below, and others get no reply.
                                                Select Case buffer(Index)
                                                    Case &H1
                                                        ReDim Preserve DataSend(DataSend.Length + 2)
                                                        Dim DontEcho As Byte() = {255, 254, 1}
                                                        Array.Copy(DontEcho, 0, DataSend, DataSend.Length - 3, 3)
                                                    Case &H5
                                                        ReDim Preserve DataSend(DataSend.Length + 2)
                                                        Dim DontStatus As Byte() = {255, 254, 5}
                                                        Array.Copy(DontStatus, 0, DataSend, DataSend.Length - 3, 3)
                                                End Select
                                                Index += 1
                                            Else
                                                ' Any other byte after 255 is skipped by itself, and
                                                ' the scan continues with the byte that follows.
                                                Index += 1
                                            End If
                                        Else
                                            ' Bytes outside a command sequence inside a command
                                            ' burst are passed over and not kept as text.
                                            Index += 1
                                        End If

                                    Loop While Index < buffer.Length
                                Else
                                    ' Only the bytesread bytes are decoded as UTF-8, and trailing
                                    ' nulls are trimmed; this first text is kept for the first
                                    ' wait step.
                                    Capture = System.Text.Encoding.UTF8.GetString(buffer, 0, bytesread).Trim(ControlChars.NullChar)
                                    Exit Do
                                End If
                                ' Bursts that had no recognised request send nothing.
                                If DataSend.Length > 0 Then
                                    netStream.Write(DataSend, 0, DataSend.Length)
                                    netStream.Flush()
                                End If
                            Loop
                            ' Steps run strictly in script order; the first wait step whose text
                            ' is not found stops the rest.
                            For ActionIndex = 0 To Actions.Count - 1
                                Try
                                    Dim action As ActionItem = CType(Actions(ActionIndex), ActionItem)
                                    If action.Send Then
                                        ' ReadActions has lowercased the step text, so
                                        ' "%USERNAME%" in the script also becomes "%username%" and
                                        ' is replaced; the username and password keep their case,
                                        ' while the rest of a sent line is lowercase.
                                        Dim send As String = action.Action.Replace("%username%", Username).Replace("%password%", Password)
                                        netStream.Write(System.Text.Encoding.Default.GetBytes(send), 0, send.Length)
                                        netStream.Flush()
                                        If action.Show Then
                                            Console.Write(send)
                                        End If
                                        ' A send step leaves Capture as it is, so text kept from
                                        ' negotiation is still there for the next wait step.
                                        Continue For
                                    End If
                                    ' Capture is non-empty here only while it still holds the
                                    ' first text from negotiation, so the first wait step is
                                    ' checked against that text without reading more.
                                    If Capture = "" Then
                                        If netStream.CanRead Then
                                            'Reading data
                                            buffer = New Byte(4095) {}
                                            Dim strBuilder As New StringBuilder()
                                            ' Int drops fractional seconds, so "2.5" gives 2000
                                            ' ms; Poll takes microseconds, hence tout * 1000. A
                                            ' timeout above 2147 seconds overflows that product,
                                            ' and the step ends through the general catch.
                                            Dim tout As Integer = CInt(Int(Timeout) * 1000)
                                            Dim DelayBegin As Date = Now
                                            ' The loop ends when the expected text has arrived and
                                            ' nothing more is queued, or when tout milliseconds
                                            ' pass after the last time data was still queued.
                                            While True
                                                If client.Client.Poll(tout * 1000, SelectMode.SelectRead) AndAlso netStream.DataAvailable Then
                                                    bytesread = netStream.Read(buffer, 0, buffer.Length)
                                                Else
                                                    bytesread = 0
                                                End If
                                                strBuilder.Append(System.Text.Encoding.Default.GetString(buffer, 0, bytesread))
                                                Dim elapsed As TimeSpan = Now - DelayBegin
                                                If elapsed.TotalMilliseconds > tout Then
                                                    Exit While
                                                ElseIf netStream.DataAvailable Then
                                                    ' The timer restarts only while more data is
                                                    ' waiting, so a steady stream keeps the wait going
                                                    ' past tout.
                                                    DelayBegin = Now
                                                End If
                                                ' The comparison uses the lowercased output,
                                                ' matching the lowercased step text.
                                                If strBuilder.ToString.ToLowerInvariant.Contains(action.Action) AndAlso Not netStream.DataAvailable Then
                                                    Exit While
                                                End If
                                            End While
                                            ' Colour sequences are removed first, then any
                                            ' remaining ESC plus its next two characters, so the
                                            ' match runs on plain text.
                                            Capture = Regex.Replace(strBuilder.ToString.Trim(ControlChars.NullChar), "\u001B\[3[2-6][;1]*m", String.Empty)
                                            Capture = Regex.Replace(Capture, "\u001B..", String.Empty)
                                        Else
                                            Capture = ""
                                        End If
                                    End If
                                    If action.Show Then
                                        Console.Write(Capture)
                                    End If
                                    ' Matching is a case-insensitive substring test; a miss stops
                                    ' the whole script, and a hit clears Capture so the next wait
                                    ' step reads fresh data.
                                    If Not Capture.ToLowerInvariant.Contains(action.Action) Then
                                        Console.ForegroundColor = ConsoleColor.Red
                                        Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - Host does not returned expected string (" & action.Action & ")...")
                                        Console.ForegroundColor = oldcolor
                                        Exit For
                                    Else
                                        Capture = ""
                                    End If
                                Catch AE As ArgumentException
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - " & AE.Message & " (" & CmdHash("s") & ") [i]")
                                    Console.ForegroundColor = oldcolor
                                    Exit Try
                                Catch ex As Exception
                                    Console.ForegroundColor = ConsoleColor.Red
                                    Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - " & ex.Message & " [i]")
                                    Console.ForegroundColor = oldcolor
                                    Exit For
                                End Try
                            Next
                            Try
                                ' The stream and sockets are closed only if the peer still looks
                                ' connected.
                                If SocketConnected(client.Client) Then
                                    netStream.Close()
                                    client.Client.Close()
                                    client.Close()
                                End If
                            Catch
                            End Try
                        End If
                    Catch AE As ArgumentException
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - " & AE.Message & " (" & CmdHash("s") & ") [o]")
                        Console.ForegroundColor = oldcolor
                        Exit Sub
                    Catch ex As Exception
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine(ControlChars.NewLine & Date.Now.ToString(DateFormat) & " - " & ex.Message & " [o]")
                        Console.ForegroundColor = oldcolor
                        Exit Sub
                    End Try
                End If
            End If
        Else
            ' The usage screen ends with the getmac id, the same value that is mixed into the key
            ' check.
            Console.ForegroundColor = ConsoleColor.Red
            Console.Write(ControlChars.NewLine & "Telnet C")
            Console.ForegroundColor = ConsoleColor.DarkRed
            Console.Write("ommand ")
            Console.ForegroundColor = ConsoleColor.Red
            Console.Write("L")
            Console.ForegroundColor = ConsoleColor.DarkRed
            Console.Write("ine ")
            Console.ForegroundColor = ConsoleColor.Red
            Console.Write("I")
            Console.ForegroundColor = ConsoleColor.DarkRed
            Console.WriteLine("nterface (c) SolteLin, All rights reserved. v " & Version & IIf(Freeware, " [F]", " [U]") & ControlChars.NewLine)
            Console.ForegroundColor = ConsoleColor.White
            Console.Write(" Usage : ")
            Console.ForegroundColor = oldcolor
            Console.WriteLine("telcli host_address -[u|p|s]" & ControlChars.NewLine)
            Console.ForegroundColor = ConsoleColor.White
            Console.Write("    -r : ")
            Console.ForegroundColor = oldcolor
            Console.WriteLine("Port")
            Console.ForegroundColor = ConsoleColor.White
            Console.Write("    -u : ")
            Console.ForegroundColor = oldcolor
            Console.WriteLine("Username")
            Console.ForegroundColor = ConsoleColor.White
            Console.Write("    -p : ")
            Console.ForegroundColor = oldcolor
            Console.WriteLine("Password")
            Console.ForegroundColor = ConsoleColor.White
            Console.Write("    -s : ")
            Console.ForegroundColor = oldcolor
            Console.WriteLine("Absolute path of script file")
            Console.ForegroundColor = ConsoleColor.White
            Console.Write("Sample : ")
            Console.ForegroundColor = oldcolor
            Console.WriteLine("telcli 192.168.1.1 -u admin -p test -s C:\test.txt" & ControlChars.NewLine)
            Console.ForegroundColor = ConsoleColor.DarkRed
            Console.Write("Sys. Id: ")
            Console.ForegroundColor = oldcolor
            Console.WriteLine(getmac())
        End If
    End Sub

    ''' <summary>
    ''' Builds a machine id from the BIOS serial, the baseboard serial and the serial of the disk
    ''' holding the system directory. It MD5-hashes the joined text through Generatehash, uppercases
    ''' the hex and keeps the first 12 characters. It returns an empty string when hashing fails.
    ''' Failures in the BIOS and baseboard queries are ignored, but the disk queries are outside any
    ''' Try, so their exceptions reach the caller.
    ''' </summary>
    Private Function getmac() As String
        Dim singleton As String = ""
        Dim Biosn As String: Biosn = ""
        Dim Mobon As String: Mobon = ""
        Dim Lploc As String: Lploc = ""

        Dim Hin As String: Hin = ""
        Try
            Using wmiBIOS As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_BIOS")

                For Each oMgmtObjBios As ManagementObject In wmiBIOS.Get()
                    ' When several BIOS objects are returned, the last serial read wins; the
                    ' baseboard loop below works the same way.
                    Biosn = CStr(oMgmtObjBios("SerialNumber"))
                Next
            End Using
        Catch
        End Try
        Try
            Using wmi As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_baseboard")
                For Each oManagementObject As ManagementObject In wmi.Get()
                    Mobon = CStr(oManagementObject("SerialNumber"))
                Next
            End Using
        Catch
        End Try

        ' Path.GetPathRoot gives a root like "C:\" ("/" where SystemDirectory is empty), and the
        ' trailing backslash is removed to get the DeviceID form "C:".
        Dim systemdrive As String = Path.GetPathRoot(Environment.SystemDirectory & Path.DirectorySeparatorChar)
        ' For a system directory under C:\, systemdrive is "C:\" and driveletter becomes "C:", the
        ' form the WMI query expects.
        Dim driveletter As String = systemdrive.TrimEnd("\"c)

        ' Get partition of the logical disk where system root directory resides.
        Using wmiq1 As ManagementObjectSearcher = New ManagementObjectSearcher("ASSOCIATORS OF {Win32_LogicalDisk.DeviceID='" + driveletter + "'} WHERE ResultClass=Win32_DiskPartition")
            For Each mo1 As ManagementObject In wmiq1.Get()
                ' Get physical device which accommodates that partition.
                Using wmiq2 As ManagementObjectSearcher = New ManagementObjectSearcher("ASSOCIATORS OF {Win32_DiskPartition.DeviceID='" _
                                             + mo1("DeviceID").ToString() + "'} WHERE ResultClass=Win32_DiskDrive")
                    For Each mo2 As ManagementObject In wmiq2.Get()
                        Lploc = CStr(mo2("SerialNumber"))
                        Exit For
                    Next
                    ' Both loops exit after their first result, so only the first partition's
                    ' first disk supplies the serial.
                    Exit For
                End Using
            Next
        End Using

        Try
            ' A Nothing serial joins as an empty string, so a missing value simply shortens the
            ' hashed text; Substring throws when the hex is shorter than 12 characters, and the
            ' empty Catch then leaves Hin empty.
            Hin = Generatehash(singleton & Biosn & Mobon & Lploc, True).ToUpperInvariant.Substring(0, 12)
        Catch
        End Try
        Return Hin
    End Function

    ''' <summary>
    ''' Hashes the raw bytes and returns the whole digest as lowercase hex, two characters per byte
    ''' with the dashes removed.
    ''' </summary>
    Private Function GeneratehashII(ByVal Source As Byte()) As String
        Return BitConverter.ToString(getMd5Hash(Source)).Replace("-", "").ToLower
    End Function

    Private Function Generatehash(ByVal SourceText As String, ByVal Full As Boolean) As String
        ' Full picks the first 16 digest bytes (32 hex characters) or the first 8 (16 characters);
        ' GetBytes throws if the digest is shorter than the count asked for.
        Return BitConverter.ToString(GetBytes(getMd5Hash(Encoding.UTF8.GetBytes(SourceText)), 0, CInt(IIf(Full, 16, 8)))).Replace("-", "").ToLower
    End Function

    ''' <summary>
    ''' Hands the input to an MD5 object through ValueAsByte and returns whatever its FingerPrint
    ''' property gives back.
    ''' </summary>
    Private Function getMd5Hash(ByVal input() As Byte) As Byte()
        Dim hasher As New MD5
        hasher.ValueAsByte = input
        Dim byteLink() As Byte = hasher.FingerPrint
        hasher = Nothing
        Return byteLink
    End Function

    Private Function GetBytes(ByVal input() As Byte, ByVal start As Integer, ByVal length As Integer) As Byte()
        ' A length of 0 gives an empty array, since the upper bound is then -1; Array.Copy throws
        ' if input has fewer than start + length bytes.
        Dim RetByte(length - 1) As Byte
        Array.Copy(input, start, RetByte, 0, length)
        Return RetByte
    End Function

    ''' <summary>
    ''' Reads a script whose lines take the form "text","send or wait","yes or no" and adds one
    ''' ActionItem per valid line to Actions. It returns True when Actions ends up non-empty. It
    ''' returns False when the file cannot be opened or read.
    ''' </summary>
    Private Function ReadActions(ByVal ScenarioFile As String) As Boolean
        Try
            Dim sr As StreamReader = New StreamReader(ScenarioFile)
            ' Lines are split on CRLF only, and empty lines are skipped below.
            Dim lines As String() = Regex.Split(sr.ReadToEnd(), "\r\n")
            Dim splitter As Regex = New Regex(""",""")
            Dim actioncount As Integer = 0
            sr.Close()
            For Each line As String In lines
                If line <> "" Then
                    ' Splitting on the three characters "," breaks "login:","wait","yes" into
                    ' "login:, wait and yes", each still carrying the outer quote at one end.
                    Dim actionLine As String() = splitter.Split(line)
                    Dim action As String, send As String, show As String
                    If actionLine.Length > 1 Then
                        Try
                            action = actionLine(0).TrimStart(""""c).Trim.ToLowerInvariant
                            send = actionLine(1).TrimStart(""""c).Trim.ToLowerInvariant
                            ' Only the third field keeps its case, so "Yes" does not switch
                            ' echoing on; a line with fewer than three fields throws here and is
                            ' skipped by the empty Catch.
                            show = actionLine(2).TrimEnd(""""c).Trim
                            Dim item As ActionItem = Nothing
                            ' Any word other than "send" in the second field makes the step a wait
                            ' step.
                            If send = "send" Then
                                item.Send = True
                            Else
                                item.Send = False
                            End If
                            If show = "yes" Then
                                item.Show = True
                            Else
                                item.Show = False
                            End If
                            If item.Send Then
                                ' ControlChars.NewLine is CR LF, so each sent line ends with both
                                ' characters.
                                item.Action = action & ControlChars.NewLine
                            Else
                                item.Action = action
                            End If
                            ' actioncount rises only after a successful Add, so skipped lines
                            ' leave no gaps and the keys run 0, 1, 2, and so on.
                            Actions.Add(actioncount, item)
                            ' In the freeware case, reading stops once three steps are stored and
                            ' the rest of the script is ignored.
                            If Freeware AndAlso Actions.Count = 3 Then
                                Console.ForegroundColor = ConsoleColor.Yellow
                                Console.WriteLine(ControlChars.NewLine & Date.Now.ToString("dd.MM.yyyy HH:mm:ss.fff") & " - Freeware edition supports max. 3 actions per scenario.")
                                Console.ForegroundColor = oldcolor
                                Exit For
                            End If
                            actioncount += 1
                        Catch
                        End Try
                    End If
                End If
            Next
            ' Because Actions is module-level, this count also includes any steps added before the
            ' call.
            If Actions.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function
End Module
