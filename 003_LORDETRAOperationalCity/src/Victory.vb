' Draws the victory screen: a night sky with firework shells, a rampart skyline, dancing survivors
' and the winner's name, plus a button back to the main menu. VictoryScreenClass only holds one
' VictoryWindow and forwards each frame to it. PrepareFrame runs the stopwatch that drives every
' animation and plays an explosion sound each time a new shell bursts; the draw pass reads the
' same stopwatch, so pausing it while unfocused freezes the scene and the sounds together.
' Survivor counts and frame counts are worked out once in the constructor.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>
''' Screen that hosts the victory window on a dark blue background and passes frame preparation to
''' it.
''' </summary>
Friend NotInheritable Class VictoryScreenClass
   Inherits ScreenClass

   Private ReadOnly celebration As VictoryWindow

   Public Sub New(ByVal ui As OperationalCityUserInterfaceEngine, ByVal result As PlayerView)
      Call MyBase.New(Color.FromArgb(10, 16, 34))
      celebration = New VictoryWindow(ui, result)
      Call MyBase.AddWindow(celebration)
   End Sub

   Public Sub PrepareFrame(ByVal focused As Boolean)
      Call celebration.PrepareFrame(focused)
   End Sub

End Class

Friend NotInheritable Class VictoryWindow
   Inherits WindowClass

   ''' <summary>
   ''' Five shells spaced 0.8 s apart fill the 4 s cycle that DrawShell repeats, so one shell bursts
   ''' every 0.8 s.
   ''' </summary>
   Private Const ShellCount As Integer = 5
   Private Const ShellSpacing As Double = 0.8
   Private Const LaunchTime As Double = 0.7
   ''' <summary>
   ''' Time offset for the shells; DrawFirework also reuses it as the length of every second
   ''' firework ray.
   ''' </summary>
   Private Const OpeningPhase As Double = 0.65

   Private ReadOnly ui As OperationalCityUserInterfaceEngine
   Private ReadOnly victory As VictoryView
   Private ReadOnly highlight As Color
   Private ReadOnly clock As New Stopwatch()
   ''' <summary>
   ''' Index of the last burst that played a sound; starting at -1 means the first sound plays at
   ''' the first burst, about 0.05 s in.
   ''' </summary>
   Private lastBurst As Long = -1L
   Private ReadOnly menu As New ButtonSubPartClass("Main menu")
   Private ReadOnly summary As String
   ''' <summary>
   ''' Animation frame counts for sprite sets 0 to 29, indexed by the survivor's sprite set id.
   ''' </summary>
   Private ReadOnly frameCounts(29) As Integer
   Private ReadOnly figures As PlayerIndividualView()
   ''' <summary>
   ''' Buffer refilled each frame with every dancer's baseline and sprite placement, then sorted for
   ''' drawing.
   ''' </summary>
   Private ReadOnly dancers As (X As Integer, Placement As SpritePlacement)()

   Public Sub New(ByVal ui As OperationalCityUserInterfaceEngine, ByVal result As PlayerView)
      Me.ui = ui
      Me.victory = result.Victory
      ' Mixes the winner's color halfway towards white; a red channel of 200 gives (200+255)\2 =
      ' 227.
      Me.highlight = Color.FromArgb(CInt((victory.Color.R + 255) \ 2), CInt((victory.Color.G + 255) \ 2), CInt((victory.Color.B + 255) \ 2))
      Dim cause As String = If(victory.WonByFlags, $"{victory.FlagsHeld} of {result.TotalFlags} flags held", "Opposing force eliminated")
      Dim survived As Integer = victory.Survivors.Count
      ' Ids of survivors that another survivor rides; those mounts are left out of the dancers,
      ' though the summary still counts them.
      Dim ridden As New HashSet(Of Integer)(From unit In victory.Survivors Where unit.MountId IsNot Nothing Select unit.MountId.Value)
      Me.figures = victory.Survivors.Where(Function(unit As PlayerIndividualView) Not ridden.Contains(unit.Id)).ToArray()
      ReDim dancers(figures.Length - 1)
      summary = $"{cause}    /    {survived} {If(survived = 1, "survivor", "survivors")}"
      For id As Integer = 0 To frameCounts.Length - 1
         Dim spriteId As Integer = UnitArt.GetSpriteId(id, UnitSpriteAnimation.Idle, 0)
         ' Clamped to 1 so the frame index modulo in DrawDancers never divides by zero.
         frameCounts(id) = Math.Max(1, ui.GetAnimationFrameCount(spriteId, 4))
      Next id
      Call MyBase.AddSubPart(menu)
   End Sub

   Protected Overrides Sub LayoutSubParts()
      ' The button height is a thirteenth of the window height, capped at 44; a 700 px window
      ' gives 44 and puts the top at 700-44-25 = 631.
      Dim buttonsHigh As Integer = Math.Max(1, Math.Min(44, MyBase.Bounds.Height \ 13))
      menu.Bounds = New Rectangle(MyBase.Bounds.Width \ 16, MyBase.Bounds.Height - buttonsHigh - MyBase.Bounds.Height \ 28, Math.Min(148, MyBase.Bounds.Width \ 3), buttonsHigh)
   End Sub

   ''' <summary>
   ''' The window's only button is the menu button, so any activation returns to the main menu.
   ''' </summary>
   Protected Overrides Sub OnButtonActivated(ByVal id As Integer)
      Call ui.RequestMainMenu()
   End Sub

   Public Sub PrepareFrame(ByVal focused As Boolean)
      If Not focused Then
         Call clock.Stop()
         Return
      End If
      Call clock.Start()
      ' Counts bursts at the same times DrawShell starts one: at 0.05 s the value is
      ' (0.05+0.65-0.7)/0.8 = 0, one more than the initial -1, so the sound plays.
      Dim burst As Long = CLng(Math.Floor((clock.Elapsed.TotalSeconds + VictoryWindow.OpeningPhase - VictoryWindow.LaunchTime) / VictoryWindow.ShellSpacing))
      If burst > lastBurst Then
         lastBurst = burst
         If ui.Sounds IsNot Nothing Then Call ui.Sounds.Play(ActionSound.Firework)
      End If
   End Sub

   Public Overrides Sub BuildDrawCommands(ByVal batch As DrawingBatch)
      Call DrawScene(batch, clock.Elapsed.TotalSeconds)
      Call MyBase.BuildDrawCommands(batch)
   End Sub

   Friend Sub DrawScene(ByVal batch As DrawingBatch, ByVal seconds As Double)
      Dim canvas As Rectangle = MyBase.Bounds
      Dim width As Integer = canvas.Width
      Dim height As Integer = canvas.Height
      ' Scale is 1 at 1080 x 700 and follows the tighter of the two axes otherwise.
      Dim scale As Single = Math.Min(width / 1080.0F, height / 700.0F)
      Dim horizon As Integer = CInt(height * 0.62)
      For band As Integer = 0 To 15
         ' Integer band edges tile the sky exactly, with each lower band a little lighter.
         Dim y1 As Integer = band * horizon \ 16
         Dim y2 As Integer = (band + 1) * horizon \ 16
         batch.FillRectangle(New Rectangle(0, y1, width, y2 - y1), Color.FromArgb(10 + band, 17 + band, 35 + band * 2))
      Next band
      Dim star As Integer = Math.Max(1, CInt(scale * 2.0F))
      For index As Integer = 0 To 69
         ' Seventy fixed star positions from modular formulas, so the stars stay put from frame to
         ' frame.
         batch.FillRectangle(New Rectangle(CInt(((index * 941 + 223) Mod 1423) * width / 1423.0), CInt(((index * index * 43 + 61) Mod 683) * horizon / 683.0), star, star), Color.FromArgb(96, 115, 147))
      Next index
      ' Shells are painted before the ramparts, so rockets rise from behind the wall.
      For shell As Integer = 0 To VictoryWindow.ShellCount - 1
         DrawShell(batch, seconds, shell, horizon, scale)
      Next shell
      Dim ramparts As Color = Color.FromArgb(18, 28, 42)
      For merlon As Integer = 0 To 37
         Dim x1 As Integer = merlon * width \ 38
         Dim x2 As Integer = (merlon + 1) * width \ 38
         ' Each of the 38 rampart columns gets a fixed height between 9 and 39 units times scale;
         ' columns not divisible by 3 get a lit window.
         Dim st As Integer = CInt((9 + (merlon * merlon * 11 + merlon * 13) Mod 31) * scale)
         batch.FillRectangle(New Rectangle(x1, horizon - st, x2 - x1, st), ramparts)
         If Not merlon Mod 3 = 0 Then batch.FillRectangle(New Rectangle(x1 + (x2 - x1) \ 3, horizon - st + star * 2, star * 2, star), Color.FromArgb(160, 143, 101))
      Next merlon
      batch.FillRectangle(New Rectangle(0, horizon, width, height - horizon), Color.FromArgb(24, 37, 48))
      batch.FillRectangle(New Rectangle(0, horizon, width, star), Color.FromArgb(65, 82, 90))
      ' Dancers and title text come last so they sit on top of the scene.
      DrawDancers(batch, seconds)
      Dim px As Integer = width \ 16
      Dim py As Integer = height \ 13
      batch.FillRectangle(New Rectangle(px, py, Math.Max(1, CInt(scale * 45.0F)), star), victory.Color)
      batch.DrawText("VICTORY", New Point(px, py + CInt(10.0F * scale)), "Segoe UI", Math.Max(1.0F, 21.0F * scale), victory.Color)
      batch.DrawText(victory.WinnerName, New Point(px, py + CInt(39.0F * scale)), "Georgia", Math.Max(1.0F, 64.0F * scale), Color.FloralWhite)
      batch.DrawText(summary, New Point(px, py + CInt(124.0F * scale)), "Segoe UI", Math.Max(1.0F, 19.0F * scale), Color.Gainsboro)
   End Sub

   Private Sub DrawShell(ByVal batch As DrawingBatch, ByVal seconds As Double, ByVal shell As Integer, ByVal horizon As Integer, ByVal scale As Single)
      ' Each shell is offset by 0.8 s, and every 4 s round changes where it is launched and how
      ' high it bursts.
      Dim life As Double = seconds + shell * VictoryWindow.ShellSpacing + VictoryWindow.OpeningPhase
      Dim round As Integer = CInt(Math.Floor(life / 4.0))
      Dim age As Double = life Mod 4.0
      ' Launch x lands between 10% and 93% of the width, and the burst height between 18% and 58%
      ' of the way down to the horizon.
      Dim x As Integer = CInt(MyBase.Bounds.Width * (0.1 + ((shell * 31 + round * 13) Mod 84) / 100.0))
      Dim apex As Integer = CInt(horizon * (0.18 + ((shell * 27 + round * 7) Mod 41) / 100.0))
      ' Shells on the left 54% of the width burst no higher than 72% of the way down to the
      ' horizon.
      If x < MyBase.Bounds.Width * 0.54 Then apex = Math.Max(apex, CInt(horizon * 0.72))
      DrawFirework(batch, x, apex, horizon, age, shell, scale, victory.Color, highlight)
   End Sub

   ''' <summary>
   ''' During the first 0.7 s of age a rocket climbs; then the burst plays for 1.9 s, and nothing is
   ''' drawn until the age wraps.
   ''' </summary>
   Friend Shared Sub DrawFirework(ByVal batch As DrawingBatch, ByVal x As Integer, ByVal y As Integer, ByVal horizon As Integer, ByVal age As Double, ByVal shell As Integer, ByVal scale As Single, ByVal tint As Color, ByVal highlight As Color)
      Dim s As Integer = Math.Max(1, CInt(scale * 3.0F))
      If age < VictoryWindow.LaunchTime Then
         Dim flight As Double = age / VictoryWindow.LaunchTime
         ' flight*(2-flight) eases out, so halfway through the climb the rocket has covered 75% of
         ' the height.
         Dim ny As Integer = CInt(horizon + (y - horizon) * flight * (2.0 - flight))
         batch.FillRectangle(New Rectangle(x, ny, s, s * 5), tint)
         batch.FillRectangle(New Rectangle(x, ny, s, s), Color.FloralWhite)
         Return
      End If
      Dim burst As Double = (age - VictoryWindow.LaunchTime) / 1.9
      If burst >= 1.0 Then Return
      ' Ease-out cubic spread reaching (60+12*shell)*scale, while the sparks drop by up to
      ' 43*scale along a quadratic curve.
      Dim reach As Double = (60 + shell * 12) * scale * (1.0 - (1.0 - burst) ^ 3)
      Dim fall As Double = 43.0F * scale * burst * burst
      ' Cooling steps from 6 down to 0, fading spark alpha from 215 to 65 for the trails and from
      ' 248 to 140 for the heads.
      Dim cooling As Integer = CInt((1.0 - burst) * 6.0)
      Dim body As Color = Color.FromArgb(65 + cooling * 25, tint)
      Dim edge As Color = Color.FromArgb(140 + cooling * 18, tint)
      ' For the first 14% of the burst a white-tinted cross shrinks from 12*scale to one spark.
      If burst < 0.14 Then
         Dim flash As Integer = Math.Max(s, CInt((1.0 - burst / 0.14) * 12.0 * scale))
         batch.FillRectangle(New Rectangle(x - flash, y, flash * 2, s), highlight)
         batch.FillRectangle(New Rectangle(x, y - flash, s, flash * 2), highlight)
      End If
      For ray As Integer = 0 To 31
         ' 32 rays spaced pi/16 apart, turned per shell and slightly jittered; odd rays are
         ' shorter.
         Dim angle As Double = ray * Math.PI / 16.0 + shell * 0.32 + 0.042 * Math.Sin(ray * 17 + shell)
         Dim length As Double = If(ray Mod 2 = 0, 1.0, VictoryWindow.OpeningPhase) + 0.09 * Math.Sin(ray * 7 + shell)
         Dim dx As Double = reach * length * Math.Cos(angle)
         Dim dy As Double = reach * length * Math.Sin(angle)
         '/<remarks>Each spark leaves a short trail of smoke behind it.</remarks>
         For trail As Integer = 1 To 3
            ' Three trail dots sit at 93.5%, 87% and 80.5% of the ray length.
            Dim t As Double = 1.0 - trail * 0.065
            batch.FillRectangle(New Rectangle(x + CInt(dx * t), y + CInt(dy * t + fall), s, s), body)
         Next trail
         Dim head As New Point(x + CInt(dx), y + CInt(dy + fall))
         batch.FillRectangle(New Rectangle(head.X, head.Y, s, s), If(burst < 0.13, Color.FloralWhite, edge))
         ' Every fourth head twinkles with a small cross while the sine is positive.
         If ray Mod 4 = 0 AndAlso Math.Sin(burst * 22.0 + ray) > 0.0 Then
            batch.FillRectangle(New Rectangle(head.X - s, head.Y, s * 3, s), highlight)
            batch.FillRectangle(New Rectangle(head.X, head.Y - s, s, s * 3), highlight)
         End If
      Next ray
   End Sub

   Private Sub DrawDancers(ByVal batch As DrawingBatch, ByVal seconds As Double)
      Dim survivors As Integer = figures.Length
      If survivors = 0 Then Return
      Dim width As Integer = MyBase.Bounds.Width
      Dim height As Integer = MyBase.Bounds.Height
      ' Survivors split into rings of at most ten; 23 survivors give 3 rings, dealt round-robin by
      ' index.
      Dim files As Integer = CInt(Math.Ceiling(survivors / 10.0))
      Dim dance As Double = width * 0.88 / files
      Dim spin As Double = Math.Min(dance * 0.36, height * 0.4)
      Dim sway As Double = Math.Min(spin * 0.37, height * 0.062)
      Dim size As Integer = Math.Max(1, CInt(Math.Min(height * 0.12, dance * 0.29)))
      For index As Integer = 0 To survivors - 1
         Dim figure As PlayerIndividualView = figures(index)
         Dim file As Integer = index Mod files
         ' Members in this ring: with 23 survivors and 3 rings, rings 0 and 1 hold 8 and ring 2
         ' holds 7.
         Dim count As Integer = (survivors - file + files - 1) \ files
         ' Members are spread evenly around their ring, and neighbouring rings turn in opposite
         ' directions at 0.6 rad/s.
         Dim phase As Double = 2.0 * Math.PI * (index \ files) / count + seconds * If(file Mod 2 = 0, 0.6, -0.6)
         Dim x As Integer = CInt(width * 0.06 + (file + 0.5) * dance + spin * Math.Cos(phase))
         Dim baseline As Integer = CInt(height * VictoryWindow.ShellSpacing + sway * Math.Sin(phase))
         ' Each dancer bounces on its own phase, crouching by up to 16% of its size and stretching
         ' by up to 5% taller while narrowing.
         Dim spring As Double = Math.Abs(Math.Sin(seconds * Math.PI * 2.4 + figure.Id * 1.7))
         Dim crouch As Integer = CInt(size * 0.16 * spring)
         Dim jut As Integer = CInt(size * (spring - 0.5) * 0.1)
         ' Animation runs at 8 frames per second, offset by index so dancers are out of step.
         Dim frame As Integer = CInt(Math.Floor(seconds * 8.0 + index)) Mod frameCounts(figure.SpriteSetId)
         Dim spriteId As Integer = UnitArt.GetSpriteId(figure.SpriteSetId, UnitSpriteAnimation.Idle, frame)
         Dim feet As New Rectangle(x - (size - jut) \ 2, baseline - size - jut - crouch, size - jut, size + jut)
         dancers(index) = (baseline, New SpritePlacement(spriteId, feet, New Rectangle))
         ' Shadows are filled here, before any sprite, so every dancer stands on top of them.
         batch.FillRectangle(New Rectangle(x - size \ 4, baseline - size \ 24, Math.Max(1, size \ 2), Math.Max(1, size \ 20)), Color.FromArgb(15, 24, 34))
      Next index
      '/<remarks>The survivors are painted farthest ones first, so the nearer ones stand
      '/in front of the scene.</remarks>
      Array.Sort(Of (Integer, SpritePlacement))(dancers, Function(a As (Integer, SpritePlacement), b As (Integer, SpritePlacement)) a.Item1.CompareTo(b.Item1))
      For Each dancer As (X As Integer, Placement As SpritePlacement) In dancers
         batch.DrawSprite(dancer.Placement.SpriteId, dancer.Placement.Bounds)
      Next dancer
   End Sub

End Class
