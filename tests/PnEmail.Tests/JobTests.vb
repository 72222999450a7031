Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

' Starts the SMTP stand-in once on 127.0.0.1:25 for all tests, with account "acc" and password "pw".
Public Class SmtpStubFixture
    Implements IDisposable

    ''' <summary>
    ''' Found by walking up from the test's output directory until src/PnEmail.vbproj exists; both
    ''' the stub and PnEmail.exe are located relative to it.
    ''' </summary>
    Public ReadOnly Root As String
    ''' <summary>
    ''' A fresh directory per fixture keeps .eml files from earlier runs out of Received.
    ''' </summary>
    Public ReadOnly MailDir As String = Path.Combine(Path.GetTempPath(), "pnemail-mail-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Stub As Process

    Public Sub New()
        Root = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(Root, "src", "PnEmail.vbproj"))
            ' BaseDirectory ends with a separator, so without TrimEnd the first GetDirectoryName
            ' would only drop that separator; from "/r/tests/bin/" the next step is "/r/tests".
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        ' The order is account, password, MailDir, as the stub's Main reads them; the stub must
        ' already be built under bin/Debug/net10.0.
        For Each arg In {Path.Combine(Root, "stubs", "SmtpStub", "bin", "Debug", "net10.0", "SmtpStub.dll"), "acc", "pw", MailDir}
            info.ArgumentList.Add(arg)
        Next
        Stub = Process.Start(info)
        ' Blocks until the stub prints its first line, which it writes after calling StartAsync,
        ' so tests do not connect before it listens.
        Stub.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The stub's Main waits on the server forever, so it has to be killed.
        Stub.Kill()
        Stub.WaitForExit()
    End Sub
End Class

Public Class JobTests
    Implements IClassFixture(Of SmtpStubFixture)

    Private ReadOnly Smtp As SmtpStubFixture
    ''' <summary>
    ''' xUnit builds a new JobTests for each test, so each test gets its own empty working
    ''' directory.
    ''' </summary>
    Private ReadOnly WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "pnemail-wd-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub New(fixture As SmtpStubFixture)
        Smtp = fixture
    End Sub

    ' Runs the real PnEmail.exe under mono in this test's own working directory; returns what it printed.
    Private Function RunPnEmail(ParamArray args As String()) As String
        ' PnEmail's working directory is WorkDir; the tests expect it to place the attachment copy
        ' there.
        Dim info As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True, .WorkingDirectory = WorkDir}
        info.Environment("MONO_IOMAP") = "all"
        info.ArgumentList.Add(Path.Combine(Smtp.Root, "src", "bin", "Debug", "net48", "PnEmail.exe"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Using p = Process.Start(info)
            ' Reading all output before WaitForExit keeps a full pipe from stalling the child.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Private Function MailArgs(subject As String, password As String, ParamArray rest As String()) As String()
        ' Arguments are server, account, password, sender, recipient, subject and body; rest adds
        ' source path, attachment name and the "Yes" flag. The umlauts check that the body goes
        ' out as UTF-8.
        Return {"127.0.0.1", "acc", password, "from@example.com", "to@example.com", subject, "Grüße aus dem Test"}.Concat(rest).ToArray()
    End Function

    ' The .eml files that the stand-in holds with this subject.
    Private Function Received(subject As String) As String()
        ' All tests share the stub's MailDir, so subjects must be unique; the trailing CRLF stops
        ' "Subject: plain" from matching a longer subject.
        Return Directory.GetFiles(Smtp.MailDir).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("Subject: " & subject & vbCrLf)).ToArray()
    End Function

    ' Decodes the first base64 part whose headers match the pattern.
    Private Shared Function Part(eml As String, headerPattern As String) As Byte()
        ' Matches the header pattern, the rest of its line, any further header lines, the blank
        ' line, then base64 text up to the first other character, such as the "-" of the next
        ' boundary.
        Dim m = Regex.Match(eml, "(?i)" & headerPattern & "[^\r\n]*(?:\r\n[^\r\n]+)*\r\n\r\n([A-Za-z0-9+/=\r\n]+)")
        Assert.True(m.Success, "no part matches " & headerPattern)
        Return Convert.FromBase64String(Regex.Replace(m.Groups(1).Value, "\s", ""))
    End Function

    <Fact>
    Public Sub SendsMail()
        Assert.Equal("", RunPnEmail(MailArgs("plain", "pw")))
        Dim mail = Assert.Single(Received("plain"))
        Assert.Contains("From: from@example.com" & vbCrLf, mail)
        Assert.Contains("To: to@example.com" & vbCrLf, mail)
        ' The decoded body may begin with a byte order mark.
        Assert.Equal("Grüße aus dem Test", Encoding.UTF8.GetString(Part(mail, "text/plain; charset=utf-8")).TrimStart(ChrW(&HFEFF)))
    End Sub

    <Fact>
    Public Sub MissingArgumentsSendNothing()
        Assert.Equal("", RunPnEmail())
        ' An empty body with "Yes" still prints nothing, unlike the empty-attachment case in
        ' ReportsOutcome.
        Assert.Equal("", RunPnEmail("127.0.0.1", "acc", "pw", "from@example.com", "to@example.com", "empty body", "", "", "", "Yes"))
        Assert.Empty(Received("empty body"))
    End Sub

    <Fact>
    Public Sub SendsMailWithFile()
        Dim source = Path.Combine(Directory.CreateDirectory(Path.Combine(WorkDir, "in")).FullName, "data.bin")
        File.WriteAllBytes(source, {1, 2, 3, 250, 10, 13})
        RunPnEmail(MailArgs("with file", "pw", source, "report.bin"))
        Dim mail = Assert.Single(Received("with file"))
        ' The part is named after the fifth argument, not the source file.
        Assert.Equal(New Byte() {1, 2, 3, 250, 10, 13}, Part(mail, "name=report\.bin"))
        ' The copy made in the working directory is deleted after sending.
        Assert.False(File.Exists(Path.Combine(WorkDir, "report.bin")))
    End Sub

    <Fact>
    Public Sub FileErrorPaths()
        ' A path to no file: the mail goes without attachment, and a file of that name is left alone.
        File.WriteAllText(Path.Combine(WorkDir, "missing.bin"), "mine")
        RunPnEmail(MailArgs("no file", "pw", Path.Combine(WorkDir, "in", "missing.bin"), "missing.bin"))
        Assert.DoesNotContain("missing.bin", Assert.Single(Received("no file")))
        Assert.True(File.Exists(Path.Combine(WorkDir, "missing.bin")))
        ' A file of that name already in the working directory: the copy throws, nothing is sent.
        Dim source = Path.Combine(Directory.CreateDirectory(Path.Combine(WorkDir, "in")).FullName, "data.txt")
        File.WriteAllText(source, "new")
        File.WriteAllText(Path.Combine(WorkDir, "report.txt"), "old")
        Assert.StartsWith("Fehler: ", RunPnEmail(MailArgs("name taken", "pw", source, "report.txt", "Yes")))
        Assert.Empty(Received("name taken"))
        ' A failed send still deletes the copy.
        Assert.StartsWith("Fehler: ", RunPnEmail(MailArgs("failed", "bad", source, "copy.txt", "Yes")))
        Assert.False(File.Exists(Path.Combine(WorkDir, "copy.txt")))
    End Sub

    <Fact>
    Public Sub ReportsOutcome()
        Assert.Equal("Email erfolgreich verschickt" & Environment.NewLine, RunPnEmail(MailArgs("reported", "pw", "", "", "Yes")))
        Assert.Single(Received("reported"))
        Assert.StartsWith("Fehler: ", RunPnEmail(MailArgs("wrong password", "bad", "", "", "Yes")))
        ' "yes" in lower case suppresses the report, so the flag is matched case-sensitively.
        Assert.Equal("", RunPnEmail(MailArgs("wrong password", "bad", "", "", "yes")))
        Assert.Empty(Received("wrong password"))
    End Sub
End Class
