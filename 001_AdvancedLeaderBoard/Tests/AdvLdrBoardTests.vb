Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports AdvancedLeaderBoard.My.Resources

'The board is a Windows Forms window: these tests run under a display (xvfb-run), one at a time.
Public Class AdvLdrBoardTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder for each test instance; the "N" format gives the GUID without hyphens, so
    ''' separate runs never share a folder.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "board-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The sample meet file is expected beside the test assembly; tests that change a meet file
    ''' work on a copy in _folder instead.
    ''' </summary>
    Private ReadOnly _sample As String = Path.Combine(AppContext.BaseDirectory, "SampleMeet.live")

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes every file a test wrote or renamed in the folder.
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' Looks up a non-public instance method by name and runs it on the board, so the form's
    ''' private steps and handlers can be driven directly.
    ''' </summary>
    Private Shared Function CallPrivate(board As AdvLdrBoard, name As String, ParamArray args() As Object) As Object
        Return GetType(AdvLdrBoard).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(board, args)
    End Function

    'Load reads the program's command line, which here is the test host's: the board is opened
    'with Load's own steps for the given file.
    Private Shared Function OpenBoard(file As String) As AdvLdrBoard
        Dim board As New AdvLdrBoard()
        ' CreateDelegate builds a delegate for the same target and method as the one wired to
        ' Load, so RemoveHandler finds and removes it before Show raises the event.
        RemoveHandler board.Load, CType([Delegate].CreateDelegate(GetType(EventHandler), board, "AdvLdrBoard_Load"), EventHandler)
        board.Show()
        ' The file name goes into the private field first, and then the Load steps run in their
        ' order: toolbar, grid binding, then the watcher.
        GetType(AdvLdrBoard).GetField("_sFile", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(board, file)
        CallPrivate(board, "UpdateToolbar")
        CallPrivate(board, "BindGrid", file)
        ' Pointing the watcher at the file's folder is what lets the board react when the file is
        ' saved, deleted or renamed.
        board.fswLeaderboard.Path = Path.GetDirectoryName(file)
        ' Pending messages are handled so the grids have finished binding before the asserts read
        ' them.
        Application.DoEvents()
        Return board
    End Function

    ''' <summary>
    ''' Builds the event arguments that painting would pass and calls the grid's own CellFormatting
    ''' handler, named after the grid (for example "gvEvents_CellFormatting"), then returns them so
    ''' a test reads the Value and CellStyle the handler set. The style is a copy of the inherited
    ''' one, so the handler cannot change the grid's style through it.
    ''' </summary>
    Private Shared Function Formatted(board As AdvLdrBoard, grid As DataGridView, row As Integer, column As String) As DataGridViewCellFormattingEventArgs
        Dim cell As DataGridViewCell = grid.Rows(row).Cells(column)
        Dim e As New DataGridViewCellFormattingEventArgs(cell.ColumnIndex, row, cell.Value, GetType(String), New DataGridViewCellStyle(cell.InheritedStyle))
        CallPrivate(board, grid.Name & "_CellFormatting", grid, e)
        Return e
    End Function

    ''' <summary>
    ''' Images are compared by their top-left pixel rather than as objects.
    ''' </summary>
    Private Shared Function Pixel(image As Object) As Color
        Return CType(image, Bitmap).GetPixel(0, 0)
    End Function

    ''' <summary>
    ''' Polls up to 100 times, 100 ms apart (about ten seconds), handling the form's messages
    ''' between checks so the board can respond to file changes; one last check follows the loop.
    ''' </summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 100
            If condition() Then Return True
            Application.DoEvents()
            Thread.Sleep(100)
        Next
        Return condition()
    End Function

    <Fact>
    Public Sub BoardShowsTheMeetItsEventsAndDivers()
        Using board As AdvLdrBoard = OpenBoard(_sample)
            Assert.Equal("Live Event Results for Winter Invitational", board.Text)

            Assert.Equal(2, board.gvEvents.Rows.Count)
            ' Row 1 is the second of the two events: its label is B on light green.
            Dim b As DataGridViewCellFormattingEventArgs = Formatted(board, board.gvEvents, 1, "colLabel")
            Assert.Equal("B", b.Value)
            Assert.Equal(Color.LightGreen, b.CellStyle.BackColor)
            Assert.Equal("Synchro 3 Meter", board.gvEvents.Rows(1).Cells("colEventName").FormattedValue)

            Dim grid As DataGridView = board.gvLeaderBoard
            Assert.Equal(4, grid.Rows.Count)
            ' With two events, the event rank and label columns are shown and the overall place is
            ' hidden; the one-event test checks the reverse.
            Assert.True(grid.Columns("colEventRank").Visible AndAlso grid.Columns("colEventLabel").Visible)
            Assert.False(grid.Columns("colCurrentPlace").Visible)
            ' Names come from the formatting handler: a synchro pair is joined with " \ ", and an
            ' exhibition diver gets the "(exh) " prefix.
            Assert.Equal({"Ann Lee", "Kim Park \ Joy Park", "Bea Roe", "(exh) Cal Fox"},
                         Enumerable.Range(0, 4).Select(Function(i) CStr(Formatted(board, grid, i, "colDiverName").Value)))
            Dim a As DataGridViewCellFormattingEventArgs = Formatted(board, grid, 2, "colEventLabel")
            Assert.Equal("A", a.Value)
            Assert.Equal(Color.LightPink, a.CellStyle.BackColor)
            ' The leader's row has a total with two decimals and is 0.00 points behind first.
            Assert.Equal({"1", "2", "152.35", "NSC", "0.00"}, {"colEventRank", "colOrder", "colTotalScore", "colTeamA", "colPtsBehindFirst"}.Select(Function(c) CStr(grid.Rows(0).Cells(c).FormattedValue)))
            ' Each row's dive-status image depends on the row: rows 0, 1 and 2 each give a
            ' different image.
            Assert.Equal(Pixel(ResourceFile.LdrBrd), Pixel(Formatted(board, grid, 0, "colAlreadyDove").Value))
            Assert.Equal(Pixel(ResourceFile.current_diver), Pixel(Formatted(board, grid, 1, "colAlreadyDove").Value))
            Assert.Equal(Pixel(ResourceFile.transparent), Pixel(Formatted(board, grid, 2, "colAlreadyDove").Value))
        End Using
    End Sub

    <Fact>
    Public Sub OneEventShowsTheOverallRankOnly()
        Dim file As String = Path.Combine(_folder, "one.live")
        Dim doc As XDocument = XDocument.Load(_sample)
        ' Dropping the last event element leaves a meet with one event.
        doc.Root.Elements("event").Last().Remove()
        doc.Save(file)
        Using board As AdvLdrBoard = OpenBoard(file)
            Assert.True(board.gvLeaderBoard.Columns("colCurrentPlace").Visible)
            Assert.False(board.gvLeaderBoard.Columns("colEventRank").Visible OrElse board.gvLeaderBoard.Columns("colEventLabel").Visible OrElse board.gvEvents.Columns("colLabel").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub OnlyAnExistingFileIsAccepted()
        Using board As New AdvLdrBoard()
            Assert.True(CBool(CallPrivate(board, "ArgFileExists", _sample)))
            Assert.False(CBool(CallPrivate(board, "ArgFileExists", Path.Combine(_folder, "missing.live"))))
        End Using
    End Sub

    <Fact>
    Public Sub SavedMeetFileIsShownAgainAndDeletingOrRenamingItClosesTheBoard()
        Dim file As String = Path.Combine(_folder, "meet.live")
        ' A copy, so that rewriting, deleting and renaming never touch the sample.
        IO.File.Copy(_sample, file)
        Dim board As AdvLdrBoard = OpenBoard(file)
        ' Rewrites the meet name and the first total score; the board reloads only through the
        ' watcher, so the test waits for the new title.
        IO.File.WriteAllText(file, IO.File.ReadAllText(_sample).Replace("Winter Invitational", "Spring Open").Replace("<totalscore>152.35", "<totalscore>160.00"))
        Assert.True(WaitFor(Function() board.Text = "Live Event Results for Spring Open"))
        Assert.Equal("160.00", board.gvLeaderBoard.Rows(0).Cells("colTotalScore").FormattedValue)

        IO.File.Delete(file)
        ' No Using here: deleting the file makes the board dispose itself.
        Assert.True(WaitFor(Function() board.IsDisposed))

        IO.File.Copy(_sample, file)
        board = OpenBoard(file)
        ' A rename also counts as the file going away.
        IO.File.Move(file, Path.Combine(_folder, "renamed.live"))
        Assert.True(WaitFor(Function() board.IsDisposed))
    End Sub

    <Fact>
    Public Sub GearShowsTheSettingsAndTextSizeChangesTheGridFonts()
        Using board As AdvLdrBoard = OpenBoard(_sample)
            board.btnConfigure.PerformClick()
            Assert.True(board.pnlConfigure.Visible)

            ' One step up from the starting size gives 12-point grid text.
            board.udFontSize.UpButton()
            Assert.Equal(12, board.gvLeaderBoard.DefaultCellStyle.Font.Size)
            ' Stepping up from 30 leaves 30, so 30 is the top of the control's range; the header
            ' font follows at the same size and stays bold.
            board.udFontSize.Value = 30
            board.udFontSize.UpButton()
            Assert.Equal(30, board.gvLeaderBoard.DefaultCellStyle.Font.Size)
            Assert.Equal(30, board.gvLeaderBoard.ColumnHeadersDefaultCellStyle.Font.Size)
            Assert.True(board.gvLeaderBoard.ColumnHeadersDefaultCellStyle.Font.Bold)
            'Mono draws a cell's text only where the row holds it with the padding and 4 pixels more.
            Assert.True(board.gvLeaderBoard.Rows(0).Height >= TextRenderer.MeasureText("A", board.gvLeaderBoard.DefaultCellStyle.Font).Height + 8)

            board.btnConfigure.PerformClick()
            Assert.False(board.pnlConfigure.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub MonitorButtonMovesTheBoardAndMissingMonitorsShowTheirImage()
        Using board As AdvLdrBoard = OpenBoard(_sample)
            'Xvfb gives one screen: the buttons of monitors 2 and 3 show the missing-monitor images.
            Assert.Single(Screen.AllScreens)
            Assert.Equal(Pixel(ResourceFile.Monitor2_missing), Pixel(board.btnMonitor2.Image))
            Assert.Equal(Pixel(ResourceFile.Monitor3_missing), Pixel(board.btnMonitor3.Image))

            ' The board is moved away from the screen's corner, so the monitor button's move can
            ' be seen.
            board.Location = New Point(40, 30)
            board.btnConfigure.PerformClick()
            ' Monitor 1 is screen 0: the board goes to its top-left corner, and the settings panel
            ' is closed.
            board.btnMonitor1.PerformClick()
            'Without a window manager under Xvfb, the window state stays Normal: the move is checked.
            Assert.Equal(Screen.AllScreens(0).Bounds.Location, board.Location)
            Assert.False(board.pnlConfigure.Visible)
        End Using
    End Sub
End Class
