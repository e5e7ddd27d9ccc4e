Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Runs the built TelCLI.exe under mono, as a user does, against a FakeDevice.
''' </summary>
Public Class TelCLITests
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test output folder, then into src/bin/&lt;configuration&gt;/net48,
    ''' where the configuration is the name of the output folder's parent: a base of
    ''' X/tests/bin/Debug/&lt;target&gt;/ gives X/src/bin/Debug/net48.
    ''' </summary>
    Private Shared ReadOnly BuildFolder As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin", New DirectoryInfo(AppContext.BaseDirectory).Parent.Name, "net48"))
    ''' <summary>
    ''' Each test gets a new temporary folder, which is also the program's working directory, so a
    ''' relative script name such as script.txt resolves there.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("telcli").FullName

    ''' <summary>Runs TelCLI.exe from programFolder in the test's own folder; returns its output.</summary>
    Private Function Run(ByVal programFolder As String, ByVal arguments As String, Optional ByRef exitCode As Integer = 0) As String
        ' The exe path is quoted so that a program folder with a space, such as "tel cli", reaches
        ' mono as one argument.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(programFolder, "TelCLI.exe") & """ " & arguments) With {
            .WorkingDirectory = Folder, .RedirectStandardOutput = True, .UseShellExecute = False}
        ' Lets mono resolve Windows-style paths, such as the backslash path checked in
        ' ScriptProblemsAreReported.
        start.Environment("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(start)
            ' Output is read to the end before waiting, so a full pipe cannot stall the child; a
            ' hang past 30 seconds fails the test.
            Dim output As String = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(30000))
            exitCode = p.ExitCode
            Return output
        End Using
    End Function

    Private Sub Script(ByVal ParamArray lines As String())
        ' Each row is quoted text, action and a yes/no flag; the trailing CRLF ends the last row
        ' too.
        File.WriteAllText(Path.Combine(Folder, "script.txt"), String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recursive, so copies, scripts and symlinks made by a test go with the folder.
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Latin1 maps each byte 0–255 to the character of the same code, so telnet bytes compare
    ''' exactly with ReceivedText.
    ''' </summary>
    Private Shared Function Bytes(ByVal ParamArray codes As Byte()) As String
        Return Encoding.Latin1.GetString(codes)
    End Function

    <Fact>
    Public Sub UsageShowsVersionAndSystemId()
        For Each arguments As String In {"", "-h"}
            Dim exitCode As Integer = -1
            Dim output As String = Run(BuildFolder, arguments, exitCode)
            Assert.Equal(0, exitCode)
            Assert.Contains("Usage : telcli host_address", output)
            Assert.Contains("v 1.0 [U]", output)
            ' The system id must be exactly 12 uppercase hex digits.
            Assert.Matches("Sys\. Id: [0-9A-F]{12}\r?\n", output)
        Next
    End Sub

    <Fact>
    Public Sub ScriptedSessionNegotiatesAndSubstitutes()
        ' DO TTYPE, SB TTYPE SEND, DO NAWS, WILL ECHO; the client answers with 29 bytes.
        Dim device As New FakeDevice({255, 253, 24, 255, 250, 24, 1, 255, 240, 255, 253, 31, 255, 251, 1}, 29,
                                     "login: ", "Password: ", "$ ", "Firmware Version 1.2" & vbCrLf & "$ ")
        ' %username% and %password% become the -u and -p values, as the final assertion on sent
        ' text shows.
        Script("""login:"",""expect"",""yes""", """%username%"",""send"",""no""", """password:"",""expect"",""no""",
               """%password%"",""send"",""no""", """$"",""expect"",""no""", """Show Version"",""send"",""yes""",
               """version 1.2"",""expect"",""yes""")
        Dim output As String = Run(BuildFolder, "127.0.0.1 -r " & device.Port & " -u Admin -p Pa55 -t 5 -s script.txt")
        Dim text As String = device.ReceivedText()
        ' The client opens with IAC DO SUPPRESS-GO-AHEAD; these are the 3 bytes FakeDevice waits
        ' for before negotiating.
        Assert.StartsWith(Bytes(255, 253, 3), text)
        ' The 29 reply bytes are WILL TTYPE (3), the vt100 subnegotiation (11), WILL NAWS plus an
        ' 80 by 80 window size (12), and an answer to WILL ECHO (3).
        Assert.Contains(Bytes(255, 251, 24), text)
        Assert.Contains(Bytes(255, 250, 24, 0) & "vt100" & Bytes(255, 240), text)
        Assert.Contains(Bytes(255, 251, 31, 255, 250, 31, 0, 80, 0, 80, 255, 240), text)
        ' EndsWith proves nothing follows the last command, which is sent in lower case.
        Assert.EndsWith("Admin" & vbCrLf & "Pa55" & vbCrLf & "show version" & vbCrLf, text)
        Assert.Contains("login:", output)
        Assert.Contains("show version", output)
        Assert.Contains("Firmware Version 1.2", output)
        ' The password prompt and the user name stay out of the output.
        Assert.DoesNotContain("Password:", output)
        Assert.DoesNotContain("Admin", output)

        ' A quoted program path, the script before other options, and 129 bytes of WILL STATUS.
        Dim willStatus As Byte() = Enumerable.Repeat(New Byte() {255, 251, 5}, 43).SelectMany(Function(b) b).ToArray()
        ' 43 repeats of 3 bytes give the 129 bytes the device then waits for.
        device = New FakeDevice(willStatus, 129, "$ ")
        Directory.CreateSymbolicLink(Path.Combine(Folder, "tel cli"), BuildFolder)
        Script("""$"",""expect"",""no""", """exit"",""send"",""no""")
        ' -s comes before -r here, so option order must not matter.
        Run(Path.Combine(Folder, "tel cli"), "127.0.0.1 -s script.txt -r " & device.Port & " -t 5")
        ' Exact match: each WILL STATUS is refused with DONT STATUS, and no TTYPE or NAWS is
        ' offered unasked.
        Assert.Equal(Bytes(255, 253, 3) & String.Concat(Enumerable.Repeat(Bytes(255, 254, 5), 43)) & "exit" & vbCrLf, device.ReceivedText())
    End Sub

    <Fact>
    Public Sub MissingExpectedTextStopsTheScript()
        Dim device As New FakeDevice({}, 0, "hello" & vbCrLf)
        Script("""hello"",""expect"",""no""", """prompt>"",""expect"",""no""", """later"",""send"",""no""")
        ' With -t 1, the second expect times out and the script stops.
        Dim output As String = Run(BuildFolder, "127.0.0.1 -r " & device.Port & " -t 1 -s script.txt")
        Assert.Contains("Host does not returned expected string (prompt>)...", output)
        Assert.DoesNotContain("later", device.ReceivedText())
    End Sub

    <Fact>
    Public Sub ScriptProblemsAreReported()
        Dim output As String = Run(BuildFolder, "127.0.0.1 -s missing.txt")
        ' The missing file is reported by its full path in the working folder.
        Assert.Matches("Script file not found; " & Regex.Escape(Folder & "\missing.txt") & "\r?\n.*\r?\n.* - Parameter is missing for 's'", output)
        ' Rows with only two fields yield no action.
        Script("""login:"",""expect""", """admin"",""send""")
        Assert.Contains("No valid action found in script file", Run(BuildFolder, "127.0.0.1 -s script.txt"))
    End Sub

    <Fact>
    Public Sub RegistrationKeyEndDate()
        ' A private copy lets each run write its own Registration.Key without touching the build
        ' output.
        Dim programFolder As String = Path.Combine(Folder, "program")
        Directory.CreateDirectory(programFolder)
        For Each f As String In Directory.GetFiles(BuildFolder)
            File.Copy(f, Path.Combine(programFolder, Path.GetFileName(f)))
        Next
        Script("""login:"",""expect"",""no""", """one"",""send"",""no""", """two"",""send"",""no""", """three"",""send"",""no""", """four"",""send"",""no""")
        For Each endDate As String In {"01.01.2020", Date.Today.AddYears(1).ToString("dd.MM.yyyy")}
            Dim expired As Boolean = endDate = "01.01.2020"
            File.WriteAllText(Path.Combine(programFolder, "Registration.Key"), "Test User " & endDate & vbCrLf & New String("0"c, 32) & vbCrLf)
            Dim device As New FakeDevice({}, 0, "login: ")
            Dim output As String = Run(programFolder, "127.0.0.1 -r " & device.Port & " -s script.txt")
            Assert.Equal(expired, output.Contains("Evaluation period is expired."))
            Assert.Equal(expired, output.Contains("Freeware edition supports max. 3 actions per scenario."))
            ' Substring(3) skips the opening DO; an expired key allows 3 actions, the expect plus
            ' two sends.
            Assert.Equal(If(expired, "one" & vbCrLf & "two" & vbCrLf, "one" & vbCrLf & "two" & vbCrLf & "three" & vbCrLf & "four" & vbCrLf), device.ReceivedText().Substring(3))
        Next
    End Sub
End Class
