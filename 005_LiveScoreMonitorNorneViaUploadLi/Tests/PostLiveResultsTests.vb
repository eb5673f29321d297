Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Threading

'Starts the live-results service stand-in on the port that the example's App.config names,
'storing in a new folder, for the tests of one class.
Public NotInheritable Class ServiceStandIn
    Implements IDisposable

    ''' <summary>
    ''' Public, so the tests can read the files the service stores here.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "liveresults-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _process As Process

    Public Sub New()
        ' Port 8089 and the storage folder go as arguments; the folder is quoted because the temp
        ' path may hold spaces.
        _process = Start("LiveResultsService.exe", "8089 """ & Folder & """")
        ' Reading the first line blocks until the service reports it is listening, so no test
        ' connects too early.
        Assert.StartsWith("Listening", _process.StandardOutput.ReadLine())
    End Sub

    ''' <summary>
    ''' Runs a program from the test output directory under mono; UseShellExecute must be False for
    ''' standard output to be redirected.
    ''' </summary>
    Public Shared Function Start(program As String, arguments As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, program) & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting for the exit frees the port and the folder's files before the folder is deleted.
        _process.Kill()
        _process.WaitForExit()
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' xUnit creates one ServiceStandIn for all tests of this class and disposes it after the last one.
''' </summary>
Public Class PostLiveResultsTests
    Implements IClassFixture(Of ServiceStandIn)

    Private Const StandIn As String = "http://localhost:8089/PostLiveResults.asmx"
    Private Const Xml As String = "<meetdata><meet><meetname>Winter Invitational</meetname></meet><diver><DiverAName>Ann Lee</DiverAName></diver></meetdata>"
    Private ReadOnly _service As ServiceStandIn

    Public Sub New(service As ServiceStandIn)
        _service = service
    End Sub

    'Mono reads application settings from the entry program's configuration file only, which for
    'a test is the test host's: the client is pointed at the stand-in through Url.
    Private Shared Function NewClient() As PostLiveResults
        Return New PostLiveResults() With {.Url = StandIn}
    End Function

    'Runs an ...Async call and returns the event arguments its ...Completed event carries.
    Private Shared Function Completed(Of T As ComponentModel.AsyncCompletedEventArgs)(start As Action(Of Action(Of Object, T))) As T
        ' The caller gets a handler, attaches it to the Completed event and starts the call; the
        ' result is set on another thread and read only after the wait, which fails the test after
        ' ten seconds.
        Dim result As T = Nothing
        Dim done As New ManualResetEvent(False)
        start(Sub(sender, e)
                  result = e
                  done.Set()
              End Sub)
        Assert.True(done.WaitOne(10000))
        Return result
    End Function

    <Fact>
    Public Sub CheckConnectionAnswersWithTheValueGiven()
        Dim client As PostLiveResults = NewClient()
        Assert.Equal("Connected: ping", client.CheckConnection("ping"))

        Dim e As CheckConnectionCompletedEventArgs = Completed(Of CheckConnectionCompletedEventArgs)(
            Sub(handler)
                ' A lambda adapts the event's delegate type to the plain Action the helper passes
                ' in.
                AddHandler client.CheckConnectionCompleted, Sub(s, args) handler(s, args)
                client.CheckConnectionAsync("pong")
            End Sub)
        Assert.Null(e.Error)
        Assert.Equal("Connected: pong", e.Result)
    End Sub

    <Fact>
    Public Sub UploadEventResultsStoresTheXmlUnderTheGuids()
        Dim client As PostLiveResults = NewClient()
        ' A new meet GUID for each run keeps stored files apart in the shared folder.
        Dim meet As String = Guid.NewGuid().ToString()
        Dim reply As String = client.UploadEventResults(meet, "event-1", "Winter Invitational", "Women 1 Meter", "Meet desk", Xml)
        ' The reply names the stored file by a path relative to the service's folder: meet GUID,
        ' then event id plus ".xml".
        Assert.Equal("Stored Women 1 Meter of Winter Invitational, posted by Meet desk, as " & Path.Combine(meet, "event-1.xml"), reply)
        Assert.Equal(Xml, File.ReadAllText(Path.Combine(_service.Folder, meet, "event-1.xml")))

        Dim e As UploadEventResultsCompletedEventArgs = Completed(Of UploadEventResultsCompletedEventArgs)(
            Sub(handler)
                AddHandler client.UploadEventResultsCompleted, Sub(s, args) handler(s, args)
                client.UploadEventResultsAsync(meet, "event-2", "Winter Invitational", "Synchro 3 Meter", "Meet desk", Xml.Replace("Ann Lee", "Kim Park"))
            End Sub)
        Assert.EndsWith(Path.Combine(meet, "event-2.xml"), e.Result)
        Assert.Equal(Xml.Replace("Ann Lee", "Kim Park"), File.ReadAllText(Path.Combine(_service.Folder, meet, "event-2.xml")))
    End Sub

    <Fact>
    Public Sub PostResultsStoresTheXmlUnderItsId()
        Dim client As PostLiveResults = NewClient()
        ' The file is named after the id; the check number only comes back in the reply.
        Assert.Equal("Stored results 4711 (check 99) as 4711.xml", client.PostResults(Xml, "4711", 99L))
        Assert.Equal(Xml, File.ReadAllText(Path.Combine(_service.Folder, "4711.xml")))

        Dim e As PostResultsCompletedEventArgs = Completed(Of PostResultsCompletedEventArgs)(
            Sub(handler)
                AddHandler client.PostResultsCompleted, Sub(s, args) handler(s, args)
                ' 5000000000 is beyond Int32, so the reply shows that the Long value arrives
                ' intact.
                client.PostResultsAsync("<results/>", "4712", 5000000000L)
            End Sub)
        Assert.Equal("Stored results 4712 (check 5000000000) as 4712.xml", e.Result)
        Assert.Equal("<results/>", File.ReadAllText(Path.Combine(_service.Folder, "4712.xml")))
    End Sub

    <Fact>
    Public Sub AddressComesFromTheHostsSettingAndFailuresReachTheCaller()
        ' The example is the entry program here, so its own configuration gives the address;
        ' /dev/null gives it an empty results file, and meet-9 and event-9 stand as its GUIDs.
        Dim example As Process = ServiceStandIn.Start("UploadLiveScoresExample.exe", "/dev/null meet-9 event-9")
        Dim output As String = example.StandardOutput.ReadToEnd()
        example.WaitForExit()
        Assert.Contains("Service: " & StandIn, output)
        Assert.Contains("CheckConnectionCompleted: Connected: hello again", output)
        Assert.True(File.Exists(Path.Combine(_service.Folder, "meet-9", "event-9.xml")))

        Dim client As PostLiveResults = NewClient()
        ' Nothing listens on 8090, so every call fails to connect.
        client.Url = "http://localhost:8090/PostLiveResults.asmx"
        Assert.Throws(Of WebException)(Function() client.CheckConnection("ping"))
        Dim e As CheckConnectionCompletedEventArgs = Completed(Of CheckConnectionCompletedEventArgs)(
            Sub(handler)
                AddHandler client.CheckConnectionCompleted, Sub(s, args) handler(s, args)
                client.CheckConnectionAsync("ping")
            End Sub)
        ' The asynchronous call does not throw; the failure arrives in Error.
        Assert.IsType(Of WebException)(e.Error)
        ' Result rethrows Error wrapped in a TargetInvocationException.
        Assert.Throws(Of Reflection.TargetInvocationException)(Function() e.Result)
    End Sub
End Class
