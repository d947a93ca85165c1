' Shows a full-window reference with one tab button per rules topic, a back button and page
' controls, all placed on a fixed 1000 by 620 design canvas that is scaled and centred into the
' window. Selecting a tab reloads its entries, groups them, wraps each entry's text and splits
' every group into pages. Row heights are computed once at load time, so drawing and the page and
' group buttons only read the current page list. LoadTopic must therefore run before any draw, and
' the constructor calls it once every button exists.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>Rules and developer reference with tabbed, paged entries.</summary>
Friend NotInheritable Class RulesWindow : Inherits WindowClass
    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    Private ReadOnly returnTo As ScreenClass
    ''' <summary>
    ''' Filled in RulesReference.Titles order, so a tab's index is also its RulesTopic value;
    ''' OnButtonActivated, UpdateButtons and the gold marker all rely on that match.
    ''' </summary>
    Private ReadOnly tabs As New List(Of ButtonSubPartClass)
    Private ReadOnly back, previousPage, nextPage, nextGroup, refresh As ButtonSubPartClass
    Private topic As RulesTopic
    Private page As Integer
    ''' <summary>
    ''' One inner list per page. Each page holds rows from a single group and is never empty
    ''' once LoadTopic has run.
    ''' </summary>
    Private ReadOnly pages As New List(Of List(Of PrintedRow))
    Private scale As Single = 1.0F
    Private origin As Point

    Private Shared ReadOnly paper As Color = Color.FromArgb(245, 238, 216)
    Private Shared ReadOnly gold As Color = Color.FromArgb(239, 200, 129)
    Private Shared ReadOnly muted As Color = Color.FromArgb(172, 196, 192)
    Private Shared ReadOnly pathInk As Color = Color.FromArgb(148, 202, 213)

    Friend Sub New(ui As OperationalCityUserInterfaceEngine, returnTo As ScreenClass)
        Me.ui = ui
        Me.returnTo = returnTo
        For Each title In RulesReference.Titles
            tabs.Add(Button(title))
        Next
        back = Button(If(TypeOf returnTo Is PlayScreenClass, "Return to map", "Main menu"))
        previousPage = Button("Previous")
        nextPage = Button("Next")
        nextGroup = Button("Next group")
        refresh = Button("Refresh")
        ' Runs last because it sets the visibility and enabled state of the buttons created
        ' above.
        LoadTopic(RulesTopic.Playing)
    End Sub

    Private Function Button(caption As String) As ButtonSubPartClass
        Dim result As New ButtonSubPartClass(caption)
        ' Registering the part lets the base window route its activation to OnButtonActivated
        ' by Id.
        AddSubPart(result)
        Return result
    End Function

    Friend Sub Close()
        ui.RequestScreen(returnTo)
    End Sub

    Friend ReadOnly Property ShowsUsage As Boolean
        Get
            Return topic = RulesTopic.Usage
        End Get
    End Property

    ''' <summary>Rebuilds the selected tab and returns to the page that was shown.</summary>
    Friend Sub RefreshSnapshot()
        ' LoadTopic resets page to 0, so the remembered index becomes a forward step that
        ' TurnPage clamps; if the rebuilt tab has fewer pages, the last one is shown.
        Dim rememberedPage = page
        LoadTopic(topic)
        TurnPage(rememberedPage)
    End Sub

    ''' <summary>Moves by the given number of pages, kept within the available pages.</summary>
    Friend Sub TurnPage(direction As Integer)
        ' Clamped to 0 through pages.Count - 1; with 3 pages and page 2 shown, a step of +1
        ' stays on 2.
        page = Math.Max(0, Math.Min(pages.Count - 1, page + direction))
        UpdateButtons()
    End Sub

    Protected Overrides Sub OnButtonActivated(id As Integer)
        If id = back.Id Then
            Close()
            Return
        End If
        If id = previousPage.Id Then
            TurnPage(-1)
            Return
        End If
        If id = nextPage.Id Then
            TurnPage(1)
            Return
        End If
        If id = refresh.Id Then
            RefreshSnapshot()
            Return
        End If
        If id = nextGroup.Id Then
            ' Pages are compared by the group of their first row, which is enough because no
            ' page mixes groups.
            Dim current = pages(page)(0).Entry.Group
            ' Scans forward and wraps round; the last offset equals pages.Count and lands back
            ' on the current page, so with one group nothing moves. With groups A, A, B and
            ' page 1 shown, offset 1 finds page 2.
            For offset = 1 To pages.Count
                Dim candidate = (page + offset) Mod pages.Count
                If pages(candidate)(0).Entry.Group <> current Then
                    page = candidate
                    Exit For
                End If
            Next
            UpdateButtons()
            Return
        End If
        For index = 0 To tabs.Count - 1
            If tabs(index).Id = id Then LoadTopic(CType(index, RulesTopic))
        Next
    End Sub

    Private Sub LoadTopic(selected As RulesTopic)
        topic = selected
        page = 0
        pages.Clear()
        Dim entries = RulesReference.Read(topic, ui)
        ' The placeholder guarantees at least one page, which BuildDrawCommands and the group
        ' scan index without checking.
        If entries.Count = 0 Then entries.Add(New AssetEntry("No entries reported",
                     "The current host has no inventory for this category.", "", Nothing, ""))
        ' GroupBy keeps groups in the order of their first entry, and each group opens a new
        ' page.
        For Each group In entries.GroupBy(Function(e) e.Group)
            Dim printed As New List(Of PrintedRow)
            pages.Add(printed)
            Dim used = 0
            For Each entry In group
                ' Wrap widths are narrower with a preview because the text then starts 68
                ' units further right.
                Dim row As New PrintedRow With {
                    .Entry = entry,
                    .Body = Wrap(entry.Detail, If(entry.HasPreview, 77, 85)),
                    .PathLines = Wrap(entry.Location, If(entry.HasPreview, 83, 91))
                }
                ' Heights are in design units: 37 for the title and spacing, 20 per body line,
                ' 16 per path line, and at least 66 to fit the 58 unit preview. Two body lines
                ' and one path line give 93.
                row.Height = Math.Max(If(entry.HasPreview, 66, 0), 37 + 20 * row.Body.Count + 16 * row.PathLines.Count)
                ' Rows fill at most 412 units below the first row at 117, above the buttons. A
                ' row taller than that still gets its own page, because a break needs an
                ' existing row.
                If used + row.Height > 412 AndAlso printed.Count > 0 Then
                    printed = New List(Of PrintedRow)
                    pages.Add(printed)
                    used = 0
                End If
                printed.Add(row)
                used += row.Height
            Next
        Next
        nextGroup.Visible = entries.Select(Function(e) e.Group).Distinct().Count() > 1
        ' Depends on enum order: only topics from Files onward offer Refresh.
        refresh.Visible = selected >= RulesTopic.Files
        UpdateButtons()
    End Sub

    Private Sub UpdateButtons()
        previousPage.Enabled = page > 0
        nextPage.Enabled = page + 1 < pages.Count
        For index = 0 To tabs.Count - 1
            tabs(index).Enabled = index <> CInt(topic)
        Next
    End Sub

    Private Shared Function Wrap(value As String, limit As Integer) As List(Of String)
        Dim result As New List(Of String)
        ' Breaks at the last space at or before index limit. If that space lies before half
        ' the limit, or there is none, the cut is made hard at limit. With limit 85 and the
        ' last space at 80, the line keeps 80 characters. An empty string gives an empty list.
        While value.Length > limit
            Dim cut = value.LastIndexOf(" "c, limit)
            If cut < limit \ 2 Then cut = limit
            result.Add(value.Substring(0, cut).TrimEnd())
            value = value.Substring(cut).TrimStart()
        End While
        If value.Length > 0 Then result.Add(value)
        Return result
    End Function

    Protected Overrides Sub LayoutSubParts()
        ' Uniform scale fitting the 1000 by 620 canvas, capped at 1.85. A 1920 by 1080 window
        ' gives min(1.92, 1.742) = 1.742 and an origin of (89, 0).
        scale = CSng(Math.Min(1.85, Math.Min(Bounds.Width / 1000.0, Bounds.Height / 620.0)))
        origin = New Point((Bounds.Width - CInt(1000 * scale)) \ 2, (Bounds.Height - CInt(620 * scale)) \ 2)
        For index = 0 To tabs.Count - 1
            ' Tabs from index 6 on are pushed 27 units lower to leave room for the DEVELOPER
            ' heading drawn at 310.
            tabs(index).Bounds = Box(18, 99 + index * 35 + If(index >= 6, 27, 0), 188, 30)
        Next
        back.Bounds = Box(18, 559, 188, 35)
        previousPage.Bounds = Box(790, 559, 104, 35)
        nextPage.Bounds = Box(902, 559, 76, 35)
        nextGroup.Bounds = Box(405, 559, 124, 35)
        refresh.Bounds = Box(540, 559, 102, 35)
    End Sub

    Private Function Box(x As Integer, y As Integer, w As Integer, h As Integer) As Rectangle
        Return New Rectangle(origin.X + CInt(x * scale), origin.Y + CInt(y * scale), CInt(w * scale), CInt(h * scale))
    End Function

    Private Sub Label(batch As DrawingBatch, text As String, x As Integer, y As Integer,
                      size As Integer, color As Color, Optional font As String = "Segoe UI")
        batch.DrawText(text, Box(x, y, 1, 1).Location, font, size * scale, color)
    End Sub

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        batch.FillRectangle(Box(0, 0, 1000, 620), Color.FromArgb(28, 43, 49))
        batch.FillRectangle(Box(0, 0, 224, 620), Color.FromArgb(22, 35, 41))
        batch.FillRectangle(Box(0, 0, 1000, 4), gold)
        Label(batch, "Rules", 18, 19, 33, paper, "Georgia")
        Label(batch, "FIELD MANUAL", 18, 74, 13, gold, "Segoe UI")
        Label(batch, "DEVELOPER", 18, 310, 13, gold, "Segoe UI")
        ' Uses the same position formula as the tabs in LayoutSubParts, so both must change
        ' together.
        batch.FillRectangle(Box(14, 99 + CInt(topic) * 35 + If(CInt(topic) >= 6, 27, 0), 4, 30), gold)
        Label(batch, RulesReference.Titles(CInt(topic)), 247, 23, 32, paper, "Georgia")
        Dim currentGroup = pages(page)(0).Entry.Group
        If topic = RulesTopic.Music OrElse topic = RulesTopic.Effects Then
            Label(batch, "MediaPlayer manages buffering. The game keeps no decoded audio samples of its own.",
                  248, 78, 15, muted)
        ElseIf currentGroup <> "" Then
            Label(batch, currentGroup, 248, 78, 18, gold)
        End If

        Dim y = 117
        For Each row In pages(page)
            Dim x = 248
            If row.Entry.HasPreview Then
                batch.FillRectangle(Box(x, y + 3, 58, 58), Color.FromArgb(36, 56, 62))
                batch.DrawAssetPreview(row.Entry, Box(x + 2, y + 5, 54, 54))
                x += 68
            End If
            Label(batch, row.Entry.Name, x, y, 19, gold)
            Dim bodyY = y + 25
            For Each line As String In row.Body
                Label(batch, line, x, bodyY, 16, paper)
                bodyY += 20
            Next
            For Each line As String In row.PathLines
                Label(batch, line, x, bodyY, 13, pathInk, "Consolas")
                bodyY += 16
            Next
            ' Advances by the height stored at load, so drawing matches the page split made in
            ' LoadTopic.
            y += row.Height
            batch.FillRectangle(Box(248, y - 5, 730, 1), Color.FromArgb(58, 74, 79))
        Next

        Label(batch, $"Page {page + 1} of {pages.Count}", 248, 566, 16, muted)
        MyBase.BuildDrawCommands(batch)
    End Sub

    ''' <summary>
    ''' Holds an entry with its wrapped lines and height, computed once per load instead of
    ''' every frame.
    ''' </summary>
    Private Class PrintedRow
        Friend Entry As AssetEntry
        Friend Body, PathLines As List(Of String)
        Friend Height As Integer
    End Class
End Class
