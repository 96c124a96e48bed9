Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml
Imports Xunit

' Runs the built EPGDownloader.exe under mono as a user does, against the guides of stubs/
' served on 127.0.0.1. The tests share the log file, so they stay in this one class and run in turn.
Public Class ProgramTests
    Implements IDisposable

    Private Shared ReadOnly Stubs As String = FindStubs()
    Private ReadOnly Server As New HttpListener()
    Private ReadOnly BaseUrl As String
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own empty working and temp
    ''' folders, and Dispose deletes them afterwards.
    ''' </summary>
    Private ReadOnly WorkDir As String = Directory.CreateTempSubdirectory("epg-work").FullName
    Private ReadOnly TempDir As String = Directory.CreateTempSubdirectory("epg-tmp").FullName

    Public Sub New()
        ' Binding to port 0 makes the system pick a free loopback port; the port number is read
        ' and the socket released so the HttpListener can take that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        BaseUrl = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Server.Prefixes.Add(BaseUrl)
        Server.Start()
        ' A background thread does not keep the test process alive while it waits in GetContext.
        Dim serve As New Thread(AddressOf ServeStubs) With {.IsBackground = True}
        serve.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes the pending GetContext throw, which ends the ServeStubs loop
        ' through its catch blocks.
        Server.Close()
        Directory.Delete(WorkDir, True)
        Directory.Delete(TempDir, True)
    End Sub

    ''' <summary>
    ''' Walks up from the test output folder through its parents until one contains stubs; if no
    ''' ancestor has one, dir becomes Nothing and the loop throws.
    ''' </summary>
    Private Shared Function FindStubs() As String
        Dim dir As New DirectoryInfo(AppContext.BaseDirectory)
        While Not Directory.Exists(Path.Combine(dir.FullName, "stubs"))
            dir = dir.Parent
        End While
        Return Path.Combine(dir.FullName, "stubs")
    End Function

    Private Sub ServeStubs()
        Try
            While True
                Dim context = Server.GetContext()
                ' Only the last path segment is kept, so /guide1.xml.gz maps to
                ' stubs/guide1.xml.gz and any folders in the request are ignored.
                Dim file = Path.Combine(Stubs, Path.GetFileName(context.Request.Url.AbsolutePath))
                If IO.File.Exists(file) Then
                    Dim data = IO.File.ReadAllBytes(file)
                    context.Response.OutputStream.Write(data, 0, data.Length)
                Else
                    ' The failure test depends on this status to find "(404)" in the program's
                    ' output and log.
                    context.Response.StatusCode = 404
                End If
                context.Response.Close()
            End While
        Catch ex As HttpListenerException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ' Writes each list file into the working folder, runs the program there with standard input
    ' closed, and returns what it printed.
    Private Function Run(ParamArray files As String()) As String
        ' Arguments come as name and content pairs, hence the step of 2: files(i) is the file name
        ' and files(i + 1) its text.
        For i = 0 To files.Length - 1 Step 2
            IO.File.WriteAllText(Path.Combine(WorkDir, files(i)), files(i + 1).Replace("{url}", BaseUrl))
        Next
        Dim start As New ProcessStartInfo("mono", Path.Combine(AppContext.BaseDirectory, "EPGDownloader.exe")) With {
            .WorkingDirectory = WorkDir, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' MONO_IOMAP=all makes mono map Windows-style paths, ignoring case and backslashes, when
        ' the program opens its list files.
        start.Environment("MONO_IOMAP") = "all"
        ' With TMPDIR pointing at this test's own folder, the check below can see whether the
        ' program left its EPGDownloader temp folder behind.
        start.Environment("TMPDIR") = TempDir
        Using program = Process.Start(start)
            ' Closing standard input means any console read returns at once instead of blocking
            ' the run.
            program.StandardInput.Close()
            ' Output is read to the end before waiting, so the program cannot stall on a full pipe
            ' while the test waits for it to exit.
            Dim output = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Assert.False(Directory.Exists(Path.Combine(TempDir, "EPGDownloader")), "temp folder left behind")
            Return output
        End Using
    End Function

    Private Function Saved(name As String) As XmlDocument
        ' With no resolver, Load does not try to fetch the xmltv.dtd named in the doctype.
        Dim doc As New XmlDocument With {.XmlResolver = Nothing}
        doc.Load(Path.Combine(WorkDir, name))
        Return doc
    End Function

    Private Shared Function Ids(doc As XmlDocument, xpath As String, attribute As String) As String()
        ' Distinct values sorted, so order and repeats don't matter; for example, five programmes
        ' on three channels give three ids.
        Return doc.SelectNodes(xpath).Cast(Of XmlElement)().Select(Function(e) e.GetAttribute(attribute)).Distinct().OrderBy(Function(s) s).ToArray()
    End Function

    ' The saved guide holds these channels and programmes of these channels only.
    Private Sub AssertOnlyChannels(ParamArray expected As String())
        Dim doc = Saved("out.xml")
        Assert.Equal(expected, Ids(doc, "/tv/channel", "id"))
        Assert.Equal(expected, Ids(doc, "/tv/programme", "channel"))
    End Sub

    ''' <summary>
    ''' Every line ends in vbLf, so a test can append more lines, as the first test adds a second
    ''' SAVETO.
    ''' </summary>
    Private Const TwoGuides As String = "DOWNLOAD={url}guide1.xml.gz" & vbLf & "DOWNLOAD={url}guide2.xml.gz" & vbLf & "SAVETO=out.xml" & vbLf

    <Fact>
    Public Sub MergesBothGuidesIntoEverySaveTo()
        Dim output = Run("CONFIG.txt", TwoGuides & "SAVETO=copy.xml")
        Assert.Contains("OK! COMPLETED SUCCESFUL.", output)
        Assert.Equal(IO.File.ReadAllText(Path.Combine(WorkDir, "out.xml")), IO.File.ReadAllText(Path.Combine(WorkDir, "copy.xml")))
        Dim doc = Saved("out.xml")
        Assert.IsType(Of XmlDeclaration)(doc.FirstChild)
        Assert.Equal("tv", doc.DocumentType.Name)
        Assert.Equal("xmltv.dtd", doc.DocumentType.SystemId)
        Assert.Equal("EPGDownloader", doc.DocumentElement.GetAttribute("generator-info-name"))
        Dim names = doc.DocumentElement.ChildNodes.Cast(Of XmlNode)().Select(Function(n) n.Name).ToArray()
        ' All three channels of the two guides come before all five programmes.
        Assert.Equal({"channel", "channel", "channel", "programme", "programme", "programme", "programme", "programme"}, names)
        ' three.example sorts before two.example because Ids orders the values.
        Assert.Equal({"one.example", "three.example", "two.example"}, Ids(doc, "/tv/channel", "id"))
    End Sub

    <Fact>
    Public Sub RenameLeavesOneDisplayName()
        ' The renamed channel must end with a single display-name holding the new name, while an
        ' unrenamed channel keeps its own.
        Run("CONFIG.txt", TwoGuides, "CHANNELRENAME.txt", "one.example=First")
        Dim doc = Saved("out.xml")
        Dim renamed = doc.SelectSingleNode("/tv/channel[@id='one.example']")
        Assert.Equal(1, renamed.ChildNodes.Count)
        Assert.Equal("<display-name>First</display-name>", renamed.InnerXml)
        Assert.Equal("<display-name>Channel Two</display-name>", doc.SelectSingleNode("/tv/channel[@id='two.example']").InnerXml)
    End Sub

    <Fact>
    Public Sub KeepListWinsOverRemoveList()
        ' one.example is in both lists and must survive, so the keep list decides and the remove
        ' list is ignored for it.
        Run("CONFIG.txt", TwoGuides, "CHANNELKEEP.txt", "one.example" & vbLf & "three.example", "CHANNELREMOVE.txt", "one.example")
        AssertOnlyChannels("one.example", "three.example")
    End Sub

    <Fact>
    Public Sub RemoveListTakesOutChannelAndProgrammes()
        Run("CONFIG.txt", TwoGuides, "CHANNELREMOVE.txt", "two.example")
        AssertOnlyChannels("one.example", "three.example")
    End Sub

    <Fact>
    Public Sub FailuresStopTheRunAndAreLogged()
        ' The log lives in common application data and is shared by every run.
        Dim log = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EPGDownloader", "log.txt")
        ' Each case pairs list files with text that must appear: a config line without "=", a
        ' rename of an unknown channel, and a download that gets 404.
        Dim cases = {
            ({"CONFIG.txt", "no equals sign" & vbLf & "SAVETO=out.xml"}, "Length cannot be less than zero"),
            ({"CONFIG.txt", TwoGuides, "CHANNELRENAME.txt", "nosuch.example=Name"}, "Object reference not set"),
            ({"CONFIG.txt", "DOWNLOAD={url}missing.xml.gz" & vbLf & "SAVETO=out.xml"}, "(404)")}
        For Each c In cases
            For Each f In Directory.GetFiles(WorkDir)
                IO.File.Delete(f)
            Next
            ' The log size before the run is recorded so only text appended by this run is read;
            ' it is 0 when no log exists yet.
            Dim logged = If(IO.File.Exists(log), New FileInfo(log).Length, 0)
            Dim output = Run(c.Item1)
            Dim logText As String
            Using reader As New FileStream(log, FileMode.Open, FileAccess.Read)
                reader.Seek(logged, SeekOrigin.Begin)
                logText = New StreamReader(reader).ReadToEnd()
            End Using
            For Each shown In {output, logText}
                Assert.Contains("     ERROR", shown)
                Assert.Contains(c.Item2, shown)
            Next
            Assert.Contains("ERROR! COULD NOT COMPLETE SUCCESFUL. CHECK LOG", output)
            ' Files were deleted at the start of each case, so an earlier case cannot leave an
            ' out.xml that hides a write by a failed run.
            Assert.False(IO.File.Exists(Path.Combine(WorkDir, "out.xml")))
        Next
    End Sub
End Class
