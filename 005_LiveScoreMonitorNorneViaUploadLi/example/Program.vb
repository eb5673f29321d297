Imports System.IO
Imports System.Threading

'Does the host's part with the live-results client: sends an XML results file to the service
'that App.config names and prints each reply. Arguments: the results file, and optionally the
'meet's and the event's GUIDs.
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: UploadLiveScoresExample.exe <results.xml> [meet GUID] [event GUID]")
            Return 1
        End If
        Dim xml As String = File.ReadAllText(args(0))
        Dim meetGuid As String = If(args.Length > 1, args(1), Guid.NewGuid().ToString())
        Dim eventGuid As String = If(args.Length > 2, args(2), Guid.NewGuid().ToString())

        Dim service As New PostLiveResults()
        Console.WriteLine("Service: " & service.Url)
        Console.WriteLine("CheckConnection: " & service.CheckConnection("hello"))
        Console.WriteLine("UploadEventResults: " & service.UploadEventResults(meetGuid, eventGuid, "Winter Invitational", "Women 1 Meter", "Meet desk", xml))
        Console.WriteLine("PostResults: " & service.PostResults(xml, meetGuid, xml.Length))

        Dim done As New ManualResetEvent(False)
        AddHandler service.CheckConnectionCompleted, Sub(sender, e)
                                                          Console.WriteLine("CheckConnectionCompleted: " & e.Result)
                                                          done.Set()
                                                      End Sub
        service.CheckConnectionAsync("hello again")
        done.WaitOne()
        Return 0
    End Function

End Module
