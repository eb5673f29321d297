' Shows live dive meet results from an XML meet file whose path is the first command-line
' argument. On load the form checks that path, marks which monitor buttons have a screen, binds
' the file's event and diver tables to two grids, and points a file-system watcher at the file's
' folder. Each Changed event from the watcher rebinds the grids, and deleting or renaming the
' bound file closes the form. BindGrid reloads the whole document each time, then FormatGrid and
' FitGridsToFonts style and size the grids. The CellFormatting handlers turn raw row values into
' names, images, letters and colours as cells are drawn. The path in _sFile is the shared state:
' Load sets it once, and every watcher handler reads it.
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms.Screen

Public Class AdvLdrBoard
    ''' <summary>
    ''' Full path of the bound meet file. It is assigned only in Load after the file is found to
    ''' exist, and the watcher handlers reload from it or compare their event names against it.
    ''' </summary>
    Dim _sFile As String

    Private Sub AdvLdrBoard_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'Set the initial font to be a reasonable size
        udFontSize.Value = 10

        'Load the data and bind to the data grid
        Dim args() As String = Environment.GetCommandLineArgs()
        ' Element 0 of GetCommandLineArgs is the program itself, so args(1) is the first user
        ' argument. AndAlso short-circuits, so args(1) is never read when only the program path is
        ' present.
        If args IsNot Nothing AndAlso args.Count > 1 AndAlso ArgFileExists(args(1)) Then
            _sFile = args(1)

            UpdateToolbar()
            BindGrid(_sFile)

            'Update the version text
            lblVersion.Text = String.Format("Advanced Leaderboard Version {0}", Application.ProductVersion)
            'Add a filesystemwatcher to monitor if a meet changes (saved)
            Dim meetFile As DirectoryInfo = New DirectoryInfo(_sFile)
            ' DirectoryInfo on a file path still gives the containing folder as Parent. The
            ' watcher therefore covers the whole folder, not just this file, which is why the
            ' Deleted and Renamed handlers compare file names.
            fswLeaderboard.Path = meetFile.Parent.FullName()
        Else
            ' Closing inside Load ends the form before it is ever shown, so a bad or missing
            ' argument leaves no window behind.
            MsgBox("Unable to launch the advanced leader board because the parameters are incorrect.", MsgBoxStyle.Critical, "Incorrect Parameters")
            Close()
        End If


    End Sub


    ''' <summary>
    ''' Sets the title from meetname and the header label from eventname, both taken from the first
    ''' row of the meet table. Any read error is swallowed, leaving the default title and an empty
    ''' header set just below.
    ''' </summary>
    Private Sub DisplayMeetEvent(ByVal sFile As String)

        Dim ds As DataSet
        ds = New DataSet()

        Text = "Live Meet Results"
        lblEventHeader.Text = ""

        Try

            If ArgFileExists(sFile) Then
                ' ReadXml infers one DataTable per repeating element name, which is how the meet
                ' table becomes available by the name "meet".
                ds.ReadXml(sFile)

                'Set some form objects with data from the saved meet
                Dim meetTbl As DataTable = ds.Tables("meet")
                If meetTbl IsNot Nothing AndAlso meetTbl.Rows.Count <> 0 Then
                    Dim meetRow As DataRow = meetTbl.Rows(0)

                    If (Not meetRow Is Nothing) Then
                        Text = String.Format("Live Event Results for {0}", meetRow("meetname").ToString)
                        lblEventHeader.Text = meetRow("eventname").ToString
                    End If
                End If
            End If

        Catch ex As Exception
            'Do nothing for now
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the whole meet file and rebinds both grids. A missing file changes nothing, and any
    ''' exception during the load leaves the previous binding in place.
    ''' </summary>
    Private Sub BindGrid(ByVal sFile As String)
        Dim ds As DataSet
        ds = New DataSet()

        Try
            If ArgFileExists(sFile) Then
                Dim sMeetName As String

                Dim doc As New System.Xml.XmlDocument()
                doc.Load(sFile)

                Using xmlFile As New XmlNodeReader(doc)
                    ds.ReadXml(xmlFile)
                End Using

                Dim meetTbl As DataTable = ds.Tables("meet")
                ' Rows(0) throws when the meet table is empty, and a missing table makes meetTbl
                ' Nothing; in both cases the catch below reports the failure in the title.
                sMeetName = meetTbl.Rows(0).Item("meetname")

                Text = String.Format("Live Event Results for {0}", sMeetName)

                'Table entries that may be needed...
                Dim sMeetGuid As String = meetTbl.Rows(0).Item("meetguid")
                ' A missing column in this lookup throws, so a meet file without these fields
                ' fails the whole rebind through the catch.
                Dim sGoverningBody As String = meetTbl.Rows(0).Item("govbody")
                Dim sState As String = meetTbl.Rows(0).Item("curstate")
                Dim sCity As String = meetTbl.Rows(0).Item("city")


                'Set the list of events
                Dim eventsTbl As DataTable = ds.Tables("event")
                'Hide all the columns for the events and the diver
                gvLeaderBoard.Columns.Item("colEventRank").Visible = (eventsTbl.Rows.Count > 1)   'gvoptEvent
                ' More than one event shows the per-event rank and letter columns, while exactly
                ' one event shows the overall place instead. With zero events all three columns
                ' are hidden.
                gvLeaderBoard.Columns.Item("colEventLabel").Visible = (eventsTbl.Rows.Count > 1)   'gvoptEvent
                ' If the file has no event elements, eventsTbl is Nothing, and reading Rows here
                ' throws into the catch.
                gvLeaderBoard.Columns.Item("colCurrentPlace").Visible = (eventsTbl.Rows.Count = 1)   'gvoptOverall

                'Finally set the event header data 
                gvEvents.Columns.Item("colLabel").Visible = (eventsTbl.Rows.Count > 1)

                ' With no diver elements this is Nothing, and binding Nothing below empties the
                ' leaderboard.
                Dim diversTbl As DataTable = ds.Tables("diver")

                'Format the grid and events list
                FormatGrid()

                ' FormatGrid has already turned off AutoGenerateColumns, so binding keeps the
                ' designer columns instead of adding one column per table field.
                gvEvents.DataSource = eventsTbl
                gvLeaderBoard.DataSource = diversTbl
                ' Row heights can only be set on rows that exist, so sizing has to wait until both
                ' data sources are bound.
                FitGridsToFonts()
                'Clear any selections on the grids
                gvEvents.ClearSelection()
                gvLeaderBoard.ClearSelection()

            End If


        Catch ex As Exception
            ' The grids keep the previous load, and the title tells that the file could not be read.
            Text = String.Format("Unable to read {0}: {1}", Path.GetFileName(sFile), ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the path names an existing file. A null, empty or invalid path
    ''' returns False rather than raising an error, and the Try turns any unexpected exception into
    ''' False as well.
    ''' </summary>
    Private Function ArgFileExists(ByVal sFile As String) As Boolean
        Try
            If File.Exists(sFile) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            'swallow it and return false - program will let the user know!
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only swaps button images; all three buttons stay visible and clickable, and DisplayOnMonitor
    ''' reports a missing screen. For example, one screen marks buttons 2 and 3 as missing, while
    ''' two screens mark only button 3.
    ''' </summary>
    Private Sub UpdateToolbar()
        Dim monitors() As Screen = AllScreens()

        'We'll show the button that a monitor exists (the primary monitor of course always exists, but best to check!
        btnMonitor1.Visible = True

        If monitors.Count < 2 Then
            'Remove the image for monitor 2 and 3
            btnMonitor2.Image = My.Resources.ResourceFile.Monitor2_missing
            btnMonitor3.Image = My.Resources.ResourceFile.Monitor3_missing
        ElseIf monitors.Count < 3 Then
            'Remove the image for monitor 3
            btnMonitor3.Image = My.Resources.ResourceFile.Monitor3_missing
        End If

    End Sub

    ''' <summary>
    ''' Sets styling that does not depend on the data. Every column is made unsortable so header
    ''' clicks cannot reorder the standings, and columns not named in the cases below keep their
    ''' designer alignment.
    ''' </summary>
    Private Sub FormatGrid()

        gvLeaderBoard.AutoGenerateColumns = False
        'Take the current font size and make everything bold (cool!)
        gvLeaderBoard.ColumnHeadersDefaultCellStyle.Font = New System.Drawing.Font(gvLeaderBoard.ColumnHeadersDefaultCellStyle.Font.FontFamily, udFontSize.Value, System.Drawing.FontStyle.Bold)
        gvLeaderBoard.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.[False]

        For Each col As DataGridViewColumn In gvLeaderBoard.Columns
            col.SortMode = DataGridViewColumnSortMode.NotSortable

            Select Case col.Name
                Case "colCurrentPlace", "colEventRank"
                    col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

                Case "colOrder"
                    col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

                Case "colDiverName"
                    col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

                Case "colTotalScore"
                    col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                Case "colPtsBehindFirst"
                    col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                Case "colTeamA"
                    col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            End Select
        Next

        'Now the events grid
        gvEvents.AutoGenerateColumns = False
        gvEvents.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.[False]
        ' Event rows are identified by their coloured letter and name alone, so the events grid
        ' shows no headers.
        gvEvents.ColumnHeadersVisible = False

        For Each col As DataGridViewColumn In gvEvents.Columns
            col.SortMode = DataGridViewColumnSortMode.NotSortable

            Select Case col.Name
                Case "colEventName"
                    col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

            End Select
        Next

    End Sub


    ''' <summary>
    ''' Rebuilds only the leaderboard's header and cell fonts; the events grid keeps its own font
    ''' but is still refitted below.
    ''' </summary>
    Private Sub udFontSize_ValueChanged(sender As Object, e As EventArgs) Handles udFontSize.ValueChanged
        'Reset the font size on the leaderboard
        gvLeaderBoard.ColumnHeadersDefaultCellStyle.Font = New System.Drawing.Font(gvLeaderBoard.ColumnHeadersDefaultCellStyle.Font.FontFamily, udFontSize.Value, System.Drawing.FontStyle.Bold)
        gvLeaderBoard.DefaultCellStyle.Font = New System.Drawing.Font(gvLeaderBoard.DefaultCellStyle.Font.FontFamily, udFontSize.Value)
        FitGridsToFonts()

    End Sub

    ''' <summary>
    ''' Mono's grid applies none of the designer's auto-size modes by itself, and its text needs the
    ''' cell padding and 4 more pixels of height, or it is not drawn: size rows, headers and columns
    ''' for the fonts in use.
    ''' </summary>
    Private Sub FitGridsToFonts()
        For Each grid As DataGridView In {gvEvents, gvLeaderBoard}
            ' Measures the height of "A" in each column's own font, falling back to the grid font
            ' when a column has none, and keeps the tallest. DefaultIfEmpty yields 0 for a grid
            ' without columns, so Max does not throw.
            Dim fontHeight As Integer = grid.Columns.Cast(Of DataGridViewColumn).Select(Function(c) TextRenderer.MeasureText("A", If(c.DefaultCellStyle.Font, grid.DefaultCellStyle.Font)).Height).DefaultIfEmpty().Max()
            For Each row As DataGridViewRow In grid.Rows
                ' For example, a tallest font measuring 20 px with 2 px of vertical padding gives
                ' rows 26 px high.
                row.Height = fontHeight + grid.RowsDefaultCellStyle.Padding.Vertical + 4
            Next
            grid.ColumnHeadersHeight = TextRenderer.MeasureText("A", grid.ColumnHeadersDefaultCellStyle.Font).Height + 8
            grid.AutoResizeColumns()
        Next
    End Sub

    Private Sub gvLeaderBoard_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles gvLeaderBoard.CellFormatting
        ' The row's DataRowView exposes the bound diver row, so fields can be read by column name,
        ' including ones that have no grid column.
        Dim drvRow As DataRowView = gvLeaderBoard.Rows(e.RowIndex).DataBoundItem
        Try
                Select Case gvLeaderBoard.Columns(e.ColumnIndex).Name
                    Case "colDiverName"
                        ' A Diver B name that is blank or exactly "[]" means a single diver.
                        ' Otherwise the pair is shown as, for example, "Ann \ Bea".
                        If (drvRow("DiverBName").ToString = "[]" OrElse drvRow("DiverBName").ToString.Trim.Length = 0) Then
                            e.Value = drvRow("DiverAName")
                        Else
                            e.Value = String.Format("{0} \ {1}", drvRow("DiverAName"), drvRow("DiverBName"))
                        End If

                        ' Only the exact lowercase text "true" counts as exhibition, and it adds
                        ' the prefix, e.g. "(exh) Ann".
                        If (drvRow("isexh").ToString = "true") Then
                            e.Value = String.Format("(exh) {0}", e.Value)
                        End If

                    Case "colAlreadyDove"
                        ' Two flags choose among four images. iscurrent picks between the current
                        ' and normal image sets, and alreadydove = "-1" picks the first image of
                        ' each pair, so a diver who is neither current nor has a value other than
                        ' -1 gets the transparent image.
                        If (drvRow("iscurrent") = "true") Then
                            If (drvRow("alreadydove") = "-1") Then
                                e.Value = My.Resources.ResourceFile.current_diver
                            Else
                                e.Value = My.Resources.ResourceFile.LdrBrd_current
                            End If
                        Else
                            If (drvRow("alreadydove") = "-1") Then
                                e.Value = My.Resources.ResourceFile.transparent
                            Else
                                e.Value = My.Resources.ResourceFile.LdrBrd
                            End If
                        End If

                    Case "colEventLabel"
                        Dim sEventLabel As String = drvRow("eventlabel")
                        e.CellStyle.SelectionBackColor = Color.Transparent
                        ' The numeric label becomes a letter: "0" gives A and "2" gives C. A label
                        ' that is not a number throws, and the catch leaves the cell's value as it
                        ' was.
                        e.Value = Chr(65 + CShort(sEventLabel))

                        e.CellStyle.BackColor = GetColorForEvent(sEventLabel)

                End Select

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Five fixed colours for the ids "0" to "4", and Magenta for any other text. The match is on
    ''' the string, so "00" or " 1" also falls to Magenta.
    ''' </summary>
    Private Function GetColorForEvent(ByVal sID As String) As Color
        Dim varColor As Color

        Select Case sID
            Case "0"
                varColor = Color.LightPink
            Case "1"
                varColor = Color.LightGreen
            Case "2"
                varColor = Color.LightBlue
            Case "3"
                varColor = Color.LightSalmon
            Case "4"
                varColor = Color.LightYellow
            Case Else
                varColor = Color.Magenta
        End Select

        Return varColor

    End Function

    Private Sub btnConfigure_Click(sender As Object, e As EventArgs) Handles btnConfigure.Click
        ' Toggles the settings panel; choosing a monitor hides it again.
        pnlConfigure.Visible = Not (pnlConfigure.Visible)
    End Sub

    Private Sub btnMonitor1_Click(sender As Object, e As EventArgs) Handles btnMonitor1.Click
        DisplayOnMonitor(1)
    End Sub

    Private Sub btnMonitor2_Click(sender As Object, e As EventArgs) Handles btnMonitor2.Click
        DisplayOnMonitor(2)
    End Sub

    Private Sub btnMonitor3_Click(sender As Object, e As EventArgs) Handles btnMonitor3.Click
        DisplayOnMonitor(3)
    End Sub

    ''' <summary>
    ''' iMonitor is 1-based and is matched against the order of AllScreens, so button 2 uses
    ''' monitors(1).
    ''' </summary>
    Private Sub DisplayOnMonitor(ByVal iMonitor As Int16)
        Dim monitors() As Screen = AllScreens()

        Try
            ' With fewer screens than requested, the form stays where it is and only the message
            ' is shown.
            If monitors.Count >= iMonitor Then
                'Display the Advanced leader board on the indicated monitor
                Me.StartPosition = FormStartPosition.Manual
                Me.Location = New Point(monitors(iMonitor - 1).Bounds.Left, (monitors(iMonitor - 1).Bounds.Top))
                ' Restoring to Normal first lets the new Location take effect, so that maximising
                ' then fills the screen the form has just been moved to.
                Me.WindowState = FormWindowState.Normal
                Me.WindowState = FormWindowState.Maximized

                'Hide pnlConfigure
                pnlConfigure.Visible = False
            Else
                MsgBox(String.Format("A monitor {0} was not found.", iMonitor), MsgBoxStyle.Exclamation, "No Monitor Found")
            End If
        Catch ex As Exception
            'Reset to the first monitor
            Dim iLoop As Int16
            ' There is no Exit in the loop, so every screen is checked, and only the one flagged
            ' Primary moves the form. The message below is shown whether or not a primary screen
            ' was found.
            For iLoop = 0 To monitors.Count - 1
                If monitors(iLoop).Primary Then
                    'Display the Advanced leader board on the primary monitor
                    Me.StartPosition = FormStartPosition.Manual
                    Me.Location = New Point(monitors(iLoop).Bounds.Left, (monitors(iLoop).Bounds.Top))
                    Me.WindowState = FormWindowState.Normal
                    Me.WindowState = FormWindowState.Maximized

                    'Hide pnlConfigure
                    pnlConfigure.Visible = False
                End If
            Next iLoop

            MsgBox(String.Format("There was a problem trying to find a monitor {0}. The leader board has been adjusted to display on the primary monitor.", iMonitor), MsgBoxStyle.Exclamation, "Problem Finding Monitor")
        End Try
    End Sub

    Private Sub fswLeaderboard_Changed(sender As Object, e As System.IO.FileSystemEventArgs) Handles fswLeaderboard.Changed
        ' Any change reported in the watched folder reloads the bound file. A read that happens
        ' while the file is still being written fails into BindGrid's catch, which keeps the
        ' previous standings.
        BindGrid(_sFile)
    End Sub

    Private Sub gvEvents_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles gvEvents.CellFormatting
        ' Uses the same letter and colour mapping as the leaderboard's event-label cells, so each
        ' diver row's colour matches its event row.
        Dim drvRow As DataRowView = gvEvents.Rows(e.RowIndex).DataBoundItem
        Try
            Select Case gvEvents.Columns(e.ColumnIndex).Name
                Case "colLabel"
                    Dim sEventLabel As String = drvRow("eventlabel")
                    e.CellStyle.SelectionBackColor = Color.Transparent
                    e.Value = Chr(65 + CShort(sEventLabel))

                    e.CellStyle.BackColor = GetColorForEvent(sEventLabel)
            End Select

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deleting the bound meet file closes the board; other .live files in the folder leave it open.
    ''' The watcher covers that one folder only, so the file names are compared.
    ''' </summary>
    Private Sub fswLeaderboard_Deleted(sender As Object, e As FileSystemEventArgs) Handles fswLeaderboard.Deleted
        ' Applying GetFileName to both sides compares bare names, case-insensitively, so
        ' "Meet1.LIVE" matches a bound path ending in "meet1.live".
        If String.Equals(Path.GetFileName(e.Name), Path.GetFileName(_sFile), StringComparison.OrdinalIgnoreCase) Then Close()
    End Sub

    ''' <summary>
    ''' Renaming the bound meet file also closes the board, because the board keeps reading the path
    ''' it was given at start.
    ''' </summary>
    Private Sub fswLeaderboard_Renamed(sender As Object, e As RenamedEventArgs) Handles fswLeaderboard.Renamed
        ' Only the old name is checked, so renaming some other file to the bound name does not
        ' close the board.
        If String.Equals(Path.GetFileName(e.OldName), Path.GetFileName(_sFile), StringComparison.OrdinalIgnoreCase) Then Close()
    End Sub
End Class
