' Builds the current player's unit roster panel as a grid of cards and turns pointer clicks on it
' into unit choices or page turns. SetView stores the latest player view and selection;
' BuildDrawCommands then filters the units, works out the grid and page, and paints each card.
' Every build clears and refills the shared list of hit rectangles, so HandlePointer always tests
' against the layout last drawn. A page turn only changes the page number, and the next build
' clamps it to the valid range.
Imports System.Drawing
Imports LORDETRA.Core

Friend NotInheritable Class UnitRosterPart
   Inherits SubPartClass

   Private Shared ReadOnly Muted As Color = Color.FromArgb(176, 197, 204)
   Private Shared ReadOnly CardFill As Color = Color.FromArgb(32, 51, 64)

   ''' <summary>
   ''' Latest view passed to SetView; nothing is drawn while it is Nothing.
   ''' </summary>
   Private view As PlayerView
   Private selectedId As Integer
   ''' <summary>
   ''' Zero-based page index; it can leave the valid range after a click, and BuildDrawCommands
   ''' clamps it before use.
   ''' </summary>
   Private page As Integer
   ''' <summary>
   ''' Set when the selection changes, so the next build jumps to the page holding the selected
   ''' unit, then cleared.
   ''' </summary>
   Private revealSelected As Boolean
   ''' <summary>
   ''' Target id under the pointer at the last press; 0 means none.
   ''' </summary>
   Private pressedTarget As Integer

   '/<summary>Card grid paging controls share the hit testing with the unit cards.</summary>
   Private Const PreviousPage As Integer = -1
   Private Const NextPage As Integer = -2
   ''' <summary>
   ''' Units of the current player that are still standing, rebuilt on every draw.
   ''' </summary>
   Private ReadOnly roster As New List(Of PlayerUnitView)()
   ''' <summary>
   ''' Hit areas in drawing order: unit cards carry the unit id and the paging controls carry the
   ''' negative constants.
   ''' </summary>
   Private ReadOnly targets As New List(Of (Bounds As Rectangle, TargetId As Integer))()

   ''' <summary>
   ''' Multiplier applied to every size, font and spacing in the panel.
   ''' </summary>
   Public Property PanelScale As Single = 1.0F
   ''' <summary>
   ''' Pointer position used only to highlight the card under it.
   ''' </summary>
   Public Property Pointer As Point

   Public Event UnitChosen(ByVal unitId As Integer)

   Public Sub New()
      Call MyBase.New(True)
   End Sub

   ''' <summary>
   ''' A new view for a different player (or the first view) drops the old hit areas, press and
   ''' page, because they belonged to another roster.
   ''' </summary>
   Public Sub SetView(ByVal data As PlayerView, ByVal selection As Integer, ByVal available As Boolean)
      If view Is Nothing OrElse view.CurrentPlayerId <> data.CurrentPlayerId Then
         targets.Clear()
         page = 0
         pressedTarget = 0
      End If
      ' OrElse keeps a pending reveal that no build has handled yet.
      revealSelected = revealSelected OrElse selectedId <> selection
      view = data
      selectedId = selection
      Enabled = available
   End Sub

   Public Overrides Sub BuildDrawCommands(ByVal batch As DrawingBatch, ByVal bounds As Rectangle)
      ' Hit areas are rebuilt from scratch here, so stale rectangles never survive a layout
      ' change.
      Call targets.Clear()
      Call roster.Clear()
      If view Is Nothing OrElse bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return
      For Each unit As PlayerUnitView In view.Units
         If unit.PlayerId = view.CurrentPlayerId AndAlso Not unit.IsDestroyed Then roster.Add(unit)
      Next unit
      Dim scale As Single = PanelScale
      batch.DrawText($"YOUR UNITS   {roster.Count}", bounds.Location, "Segoe UI", 12.0F * scale, Muted)
      If roster.Count = 0 Then Return
      Dim spacing As Integer = Math.Max(1, CInt(4.0F * scale))
      ' Fits as many cards of at least 108*scale as the width allows; at scale 1 a 500 px width
      ' gives (500+4)\(108+4) = 4 columns.
      Dim columns As Integer = Math.Max(1, (bounds.Width + spacing) \ (CInt(108.0F * scale) + spacing))
      ' Two rows when the panel is taller than 100*scale, else one; with 4 columns that is 8 cards
      ' per page.
      Dim perPage As Integer = If(bounds.Height > 100.0F * scale, 2, 1) * columns
      ' With 10 units and 8 per page, lastPage is (10-1)\8 = 1, so there are two pages.
      Dim lastPage As Integer = (roster.Count - 1) \ perPage
      If revealSelected Then
         ' FindIndex returns -1 when the selected unit is not in this roster, and the page then
         ' stays as it was.
         Dim shown As Integer = roster.FindIndex(Function(unit As PlayerUnitView) unit.Id = selectedId)
         If shown >= 0 Then page = shown \ perPage
         revealSelected = False
      End If
      ' Clamping here also absorbs page turns past either end and rosters that shrank since the
      ' last draw.
      page = Math.Max(0, Math.Min(page, lastPage))
      '/<remarks>Paging controls occupy the band above the portraits.</remarks>
      If lastPage > 0 Then
         Dim control As Integer = CInt(28.0F * scale)
         ' Two 28*scale buttons sit at the top right, the previous one left of the next one.
         Dim paged As New Rectangle(bounds.Right - 2 * control - spacing, bounds.Top, control, CInt(19.0F * scale))
         Call DrawPageButton(batch, paged, PreviousPage, "‹", page > 0)
         paged.Offset(control + spacing, 0)
         Call DrawPageButton(batch, paged, NextPage, "›", page < lastPage)
      End If
      Dim first As Integer = page * perPage
      Dim shownCards As Integer = Math.Min(perPage, roster.Count - first)
      ' A short last page uses fewer columns, so its cards grow; with 2 cards on 500 px each is
      ' min(165, 496\2) = 165 px wide.
      columns = Math.Min(columns, shownCards)
      Dim rows As Integer = If(shownCards > columns, 2, 1)
      ' Cards start 21*scale below the top, under the header text and paging controls.
      Dim top As Integer = bounds.Top + CInt(21.0F * scale)
      Dim cardWidth As Integer = Math.Min(CInt(165.0F * scale), (bounds.Width - (columns - 1) * spacing) \ columns)
      Dim cardHeight As Integer = (bounds.Bottom - top - (rows - 1) * spacing) \ rows
      For index As Integer = 0 To shownCards - 1
         Dim card As New Rectangle(bounds.Left + (index Mod columns) * (cardWidth + spacing),
                                   top + (index \ columns) * (cardHeight + spacing),
                                   cardWidth, cardHeight)
         Call DrawCard(batch, card, roster(first + index))
      Next index
   End Sub

   Private Sub DrawCard(ByVal batch As DrawingBatch, ByVal card As Rectangle, ByVal unit As PlayerUnitView)
      ' The card is registered before it is painted, so clicks anywhere on it select this unit.
      Call targets.Add((card, unit.Id))
      Dim scale As Single = PanelScale
      Dim isSelected As Boolean = unit.Id = selectedId
      Dim hovered As Boolean = Enabled AndAlso card.Contains(Pointer)
      Call batch.FillRectangle(card, If(isSelected, unit.RegimeColor, If(hovered, Muted, Color.FromArgb(56, 78, 89))))
      ' The border is 2*scale for the selected unit and 1*scale otherwise, never under 1 px.
      Dim ring As Integer = Math.Max(1, CInt((If(isSelected, 2, 1) * scale)))
      Dim inner As Rectangle = Rectangle.Inflate(card, -ring, -ring)
      Call batch.FillRectangle(inner, If(isSelected OrElse hovered, Color.FromArgb(43, 67, 81), CardFill))
      ' Everything drawn on the card is clipped to its inner area until PopClip below.
      Call batch.PushClip(inner)
      ' The figure row size is the smallest of 27*scale, 40% of the inner height, and the inner
      ' width shared among the living individuals.
      Dim figureSize As Integer = Math.Max(1, Math.Min(CInt(27.0F * scale), Math.Min(CInt(inner.Height * 0.4), (inner.Width - 2 * ring) \ unit.LivingIndividualCount)))
      Dim symbolsTop As Integer = inner.Bottom - ring - figureSize
      Dim bodyHeight As Integer = symbolsTop - inner.Top
      ' Short cards switch to smaller fonts and tighter line spacing.
      Dim compact As Boolean = bodyHeight < 33.0F * scale
      Dim portrait As Integer = Math.Max(1, Math.Min(CInt(44.0F * scale), bodyHeight - ring))
      ' A living leader reserves at least 41*scale of width, and the portrait is centred inside
      ' that width.
      Dim figure As Integer = If(unit.Leader Is Nothing OrElse unit.Leader.IsDestroyed, portrait, Math.Max(portrait, CInt(41.0F * scale)))
      Dim leaderBox As New Rectangle(inner.Left + ring + (figure - portrait) \ 2, inner.Top + (bodyHeight - portrait) \ 2, portrait, portrait)
      GameplayPanelPart.DrawPortrait(batch, leaderBox, unit, figure)
      Dim name As String = unit.Name.Replace("Lizardous dog ", "Dog ").Replace("Monstrous condor ", "Condor ")
      If name = "The Monstrosaurus" Then name = "Monstrosaurus"
      Dim infoX As Integer = inner.Left + ring + figure + CInt(5.0F * scale)
      Dim infoY As Integer = inner.Top + Math.Max(0, (bodyHeight - CInt(If(compact, 28, 39) * scale)) \ 2)
      ' Shrinks the name so it fits, taking a character as about 0.57 of the font size; 100 px for
      ' a 10-letter name gives 100/5.7, about 17.5, capped at 15*scale.
      Dim nameFont As Single = Math.Min(If(compact, 12, 15) * scale, CSng((inner.Right - infoX - ring) / (0.57 * Math.Max(1, name.Length))))
      Call batch.DrawText(name, New Point(infoX, infoY), "Segoe UI", Math.Max(1.0F, nameFont), Color.White)
      Call batch.DrawText($"{unit.ActionPoints} AP", New Point(infoX, infoY + CInt(If(compact, 14, 21) * scale)), "Segoe UI", If(compact, 10, 12) * scale, If(unit.ActionPoints = 0, OrderPreviewOverlay.BlockedColor, Muted))
      ' Living individuals are laid out left to right in the bottom row, one square each.
      Dim figureX As Integer = inner.Left + ring
      For Each individual As PlayerIndividualView In unit.Figures
         If Not individual.IsDestroyed Then
            Dim spriteId As Integer = UnitArt.GetFacingSpriteId(individual.SpriteSetId, UnitSpriteAnimation.Idle, 0, unit.FacesLeft)
            Dim bounds As New Rectangle(figureX, symbolsTop, figureSize, figureSize)
            Call batch.DrawSprite(spriteId, bounds)
            If DayCycle.IsNight(view.Phase) Then Call DaylightArt.DrawAnimalEye(batch, bounds, individual.SpriteSetId, UnitSpriteAnimation.Idle, 0, unit.FacesLeft)
            figureX += figureSize
         End If
      Next individual
      If unit.CargoSpriteSet IsNot Nothing Then
         ' The cargo square follows the last figure after a gap of one ring width.
         Dim cargoBounds As New Rectangle(figureX + ring, symbolsTop, figureSize, figureSize)
         Call batch.FillRectangle(cargoBounds, Color.FromArgb(83, 70, 47))
         Call batch.DrawSprite(76 + unit.CargoSpriteSet.Value, cargoBounds)
         Dim labelWidth As Integer = inner.Right - cargoBounds.Right - 3
         ' The cargo label is drawn only when more than 5 px remain, and its font shrinks with the
         ' same 0.57 width rule.
         If labelWidth > 5 Then
            Dim cargoFont As Single = Math.Max(1.0F, Math.Min(12.0F * scale, CSng(labelWidth / (0.57 * unit.CargoName.Length))))
            Call batch.DrawText(unit.CargoName, New Point(cargoBounds.Right + 2, cargoBounds.Y + CInt(1.0F * scale)), "Segoe UI", cargoFont, Color.Wheat)
         End If
      End If
      Call batch.PopClip()
   End Sub

   '/<summary>Paints a paging control and registers its hit area.</summary>
   Private Sub DrawPageButton(ByVal batch As DrawingBatch, ByVal bounds As Rectangle, ByVal id As Integer, ByVal caption As String, ByVal available As Boolean)
      Call batch.FillRectangle(bounds, CardFill)
      Call batch.DrawText(caption, New Point(bounds.X + CInt(8.0F * PanelScale), bounds.Y - CInt(4.0F * PanelScale)), "Segoe UI", 19.0F * PanelScale, If(available, Color.White, Muted))
      ' Disabled controls are drawn but not registered, so clicks on them fall through.
      If available Then Call targets.Add((bounds, id))
   End Sub

   ''' <summary>
   ''' Returns the first hit area containing the point, in drawing order, or 0 when none does.
   ''' </summary>
   Private Function TargetAt(ByVal position As Point) As Integer
      For Each target As (Bounds As Rectangle, TargetId As Integer) In targets
         If target.Bounds.Contains(position) Then Return target.TargetId
      Next target
      Return 0
   End Function

   ''' <summary>
   ''' A click counts only when press and release land on the same target while the part is hovered;
   ''' the page change shows on the next build, and the method returns False in every case.
   ''' </summary>
   Public Overrides Function HandlePointer(ByVal input As InputEvent) As Boolean
      Dim target As Integer = TargetAt(input.Position)
      If input.Kind = InputEventKind.MousePressed Then
         pressedTarget = target
      ElseIf input.Kind = InputEventKind.MouseReleased Then
         If IsHovered AndAlso pressedTarget = target Then
            Select Case target
               Case PreviousPage
                  page -= 1
               Case NextPage
                  page += 1
               ' Only positive ids raise UnitChosen, so 0 (nothing hit) and the paging ids never
               ' reach listeners.
               Case Is > 0
                  RaiseEvent UnitChosen(target)
            End Select
         End If
         ' Any release ends the pending press, whether it counted or not.
         pressedTarget = 0
      End If
      Return False
   End Function

   ''' <summary>
   ''' Drops a pending press so a later release cannot complete a click begun earlier.
   ''' </summary>
   Public Overrides Sub ClearInteraction()
      Call MyBase.ClearInteraction()
      pressedTarget = 0
   End Sub

End Class
