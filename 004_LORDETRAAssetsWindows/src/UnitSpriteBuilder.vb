' Produces every unit animation sheet as a set of 48x48 pixel-art frames and collects them into a
' UnitSpriteSet with one asset entry per sheet. CreateSet walks 30 set ids times 3 animations, and
' for each sheet AnimationSheet.LoadOrBuild either loads the file or asks BuildFrames for frames.
' BuildFrames prefers an embedded sheet; otherwise it draws four frames through CreateFrame, which
' picks a drawing routine from the set's base id. Every routine paints back to front with the
' shared palette fields, the per-frame offset tables and the FillShape, FillBlock and DrawLeg
' helpers. Translations pile up on the one Graphics, so the order of draws and translations
' decides which parts move together.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>
''' Builds the unit animation sheets. Each frame is a 48x48 pixel-art cel
''' drawn with the geometry helpers below, one sheet per unit and animation,
''' named like <c>infantry-march.png</c>.
''' </summary>
Public NotInheritable Class UnitSpriteBuilder
    ''' <summary>
    ''' FrameCount \ SheetCount is 360 \ 90 = 4, the number of frames BuildFrames asks for per
    ''' sheet. That matches the four-entry offset tables below, which are indexed directly by
    ''' frame and so need frame 0 to 3. The 90 sheets are the 30 set ids times the 3 animations
    ''' CreateSet loops over.
    ''' </summary>
    Public Const FrameCount As Integer = 360
    Public Const SheetCount As Integer = 90

    ''' <summary>
    ''' Condor colours. Mantle and wing are reused as the far wing's fill and bar, and Mantle
    ''' and WingBar as the near wing's, so the far wing reads darker.
    ''' </summary>
    Private Shared ReadOnly CondorMantle As Color = Color.FromArgb(78, 72, 91)
    Private Shared ReadOnly CondorWing As Color = Color.FromArgb(50, 47, 63)
    Private Shared ReadOnly CondorWingBar As Color = Color.FromArgb(169, 158, 158)
    Private Shared ReadOnly CondorRuff As Color = Color.FromArgb(234, 223, 198)
    Private Shared ReadOnly CondorHead As Color = Color.FromArgb(176, 77, 64)
    Private Shared ReadOnly CondorBeak As Color = Color.FromArgb(232, 175, 100)
    ''' <summary>
    ''' Wing-tip y for the condor in each of the four frames when the animation is neither March
    ''' nor Attack. DrawCondorWing derives its mid-wing height from this value.
    ''' </summary>
    Private Shared ReadOnly SoarWingY As Integer() = {7, 5, 8, 11}
    ''' <summary>
    ''' Wing-tip y when marching. The wider span of 4 to 24 makes a full flap, where the soaring
    ''' table only moves between 5 and 11.
    ''' </summary>
    Private Shared ReadOnly FlapWingY As Integer() = {4, 12, 24, 15}
    ''' <summary>
    ''' Wing-tip y during Attack, used together with UnitArt.StrikeReach for the same frame.
    ''' </summary>
    Private Shared ReadOnly StrikeWingY As Integer() = {6, 11, 18, 9}

#Region "Palettes"

    ''' <summary>
    ''' Machine palette for DrawMachine and the masked vessels. DrawMachine uses lamp in place
    ''' of rim for lit parts on frames 1 and 2, in every pose, so the lights blink.
    ''' </summary>
    Private Shared ReadOnly enamel As Color = Color.FromArgb(44, 122, 123)
    Private Shared ReadOnly rim As Color = Color.FromArgb(125, 189, 170)
    Private Shared ReadOnly brass As Color = Color.FromArgb(224, 168, 85)
    Private Shared ReadOnly copper As Color = Color.FromArgb(154, 90, 52)
    Private Shared ReadOnly lamp As Color = Color.FromArgb(206, 255, 233)

    ''' <summary>
    ''' Colours for DrawMonstrosaurus and DrawSaurHead. Shadow is used for the far leg and
    ''' underside, and Bone for claws, spikes and teeth.
    ''' </summary>
    Private Shared ReadOnly SaurHide As Color = Color.FromArgb(144, 78, 58)
    Private Shared ReadOnly SaurShadow As Color = Color.FromArgb(84, 53, 55)
    Private Shared ReadOnly SaurRidge As Color = Color.FromArgb(214, 144, 84)
    Private Shared ReadOnly SaurBone As Color = Color.FromArgb(242, 208, 137)

    ''' <summary>
    ''' Truck body and canvas colours. TruckHighlight is also the colour of the two spoke pixels
    ''' that DrawTruckWheel moves each frame.
    ''' </summary>
    Private Shared ReadOnly TruckMetal As Color = Color.FromArgb(89, 107, 83)
    Private Shared ReadOnly TruckHighlight As Color = Color.FromArgb(151, 164, 121)
    Private Shared ReadOnly CanvasCover As Color = Color.FromArgb(134, 132, 86)
    Private Shared ReadOnly CanvasSeam As Color = Color.FromArgb(92, 92, 60)

#End Region
    ''' <summary>
    ''' Size of every frame CreateFrame and CreateHowlingDog make. All drawing coordinates in
    ''' this class assume this 48x48 cel.
    ''' </summary>
    Private Shared ReadOnly FrameSize As New Size(48, 48)
    ''' <summary>
    ''' Index in this array is the set id that CreateSet, CreateFrame and the drawing routines
    ''' branch on. For example, 0 is infantry, 2 the truck, 11 the monstrosaurus, 12 the heavy
    ''' hippo, 17 to 21 the machines and 22 to 29 the vessels. The entry is the prefix of each
    ''' sheet's file name, so reordering it changes which drawing each file receives.
    ''' </summary>
    Private Shared ReadOnly SheetNames As String() =
    {
        "infantry", "lizardous-dog", "truck", "monstrous-condor",
        "max", "bob", "karim", "tarzan", "brutus", "cronos",
        "rex", "monstrosaurus", "heavy-hippo", "char-mounted",
        "lizi-mounted", "arlie-mounted", "mega-rocky",
        "riveter", "dynamo", "coil-gun", "foreman-nine", "miss-hertz",
        "landing-craft", "patrol-cutter", "raft-turtle", "reptiloid-orca", "reed-barge", "tusk-ram", "gear-ferry", "arc-monitor"
    }
    ''' <summary>
    ''' Horizontal foot offset per march frame. Callers that halve it with \ get 3, 1, -3, -1,
    ''' because VB integer division truncates toward zero. Legs on opposite sides use it with
    ''' opposite signs.
    ''' </summary>
    Private Shared ReadOnly MarchStride As Integer() = {6, 2, -6, -2}
    ''' <summary>
    ''' Horizontal shift of the infantry weapon per attack frame. Negative values pull the gun
    ''' back, and DrawMuzzleFlash places the flame from the shifted muzzle.
    ''' </summary>
    Private Shared ReadOnly Recoil As Integer() = {1, -3, -1, -2}
    ''' <summary>
    ''' Added to the dog's tail-tip y. Frame 2 raises the tip from 29 to 25 before the body bob
    ''' is applied.
    ''' </summary>
    Private Shared ReadOnly TailLift As Integer() = {0, -2, -4, -1}
    ''' <summary>
    ''' The dog's run cycle, the march stride with the phase shifted by two frames.
    ''' </summary>
    Private Shared ReadOnly RunStride As Integer() = {-6, -2, 6, 2}
    ''' <summary>
    ''' Jaw drop per attack frame in pixels. DrawSaurHead moves its lower-jaw points down by it,
    ''' and DrawDogHead chooses a leader-head row from it.
    ''' </summary>
    Private Shared ReadOnly Bite As Integer() = {1, 4, 2, 0}
    ''' <summary>
    ''' Dark edge colour. Nearly every part is first filled slightly larger in this colour and
    ''' then in its own colour, leaving a one-pixel border.
    ''' </summary>
    Private Shared ReadOnly Outline As Color = Color.FromArgb(26, 32, 33)
    ''' <summary>
    ''' Soldier colours, also used for the truck driver and for the hull and deck of vessels
    ''' that are neither cargo nor masked.
    ''' </summary>
    Private Shared ReadOnly Uniform As Color = Color.FromArgb(80, 117, 131)
    Private Shared ReadOnly UniformLight As Color = Color.FromArgb(143, 178, 187)
    Private Shared ReadOnly UniformDark As Color = Color.FromArgb(51, 78, 90)
    Private Shared ReadOnly Skin As Color = Color.FromArgb(219, 163, 107)
    Private Shared ReadOnly Steel As Color = Color.FromArgb(151, 161, 154)
    ''' <summary>
    ''' Default lizard-dog coat from HoundColors, also used by the raft turtle, the orca's back
    ''' spikes and the procedural dog head.
    ''' </summary>
    Private Shared ReadOnly ScalesDark As Color = Color.FromArgb(80, 80, 40)
    Private Shared ReadOnly Scales As Color = Color.FromArgb(148, 145, 67)
    Private Shared ReadOnly ScalesLight As Color = Color.FromArgb(202, 186, 91)
    Private Shared ReadOnly DogStripe As Color = Color.FromArgb(113, 104, 52)
    ''' <summary>
    ''' Pale colour for claws, the tusk ram's horn and the orca's fin-side patch.
    ''' </summary>
    Private Shared ReadOnly Claw As Color = Color.FromArgb(255, 227, 178)

    ''' <summary>
    ''' Draws one condor frame. The far wing is mirrored and shrunk under a saved graphics state
    ''' and then restored. Tail, talons, body, near wing and head follow on top, with the head
    ''' shifted by the attack reach. Only the idle bob translation stays on the canvas
    ''' afterwards.
    ''' </summary>
    Private Shared Sub DrawCondor(
                                 canvas As Graphics,
                                 animation As UnitSpriteAnimation,
                                 frame As Integer)
        ' SoarWingY is the default, so any animation other than March or Attack soars. Reach
        ' stays 0 unless attacking.
        Dim wingY As Integer = SoarWingY(frame), reach As Integer = 0
        If animation = UnitSpriteAnimation.Movement Then wingY = FlapWingY(frame)
        If animation = UnitSpriteAnimation.Attack Then
            wingY = StrikeWingY(frame)
            reach = UnitArt.StrikeReach(frame)
        End If
        ' Every later draw, including the mirrored wing, inherits this vertical bob.
        canvas.TranslateTransform(0, CSng(UnitArt.IdleBob(frame)))

        ' Saving here lets the mirror transform be undone exactly, leaving only the bob in
        ' place for the rest of the bird.
        Dim body As Drawing2D.GraphicsState = canvas.Save()
        canvas.TranslateTransform(45.0F, 1.0F)
        ' Combined with the translation, a wing point (x, y) lands at (45 - 0.85x, 1 + 0.87y)
        ' before the bob. The wing root at (25, 24) ends up near (23.75, 21.9), so the far
        ' wing points the other way and looks smaller.
        canvas.ScaleTransform(-0.85F, 0.87F)
        DrawCondorWing(canvas, wingY, CondorWing, CondorMantle)
        ' Without the restore, the body and the near wing would also be mirrored and scaled.
        canvas.Restore(body)

        ' Tail drawn first so that the body polygon overlaps its root.
        FillShape(canvas, Outline,
            New Point(23, 24), New Point(21, 31), New Point(8, 39),
            New Point(5, 38), New Point(8, 35), New Point(3, 36),
            New Point(4, 33), New Point(16, 26))
        FillShape(canvas, CondorMantle,
            New Point(18, 27), New Point(22, 27), New Point(15, 32),
            New Point(6, 35))
        ' Two talons, 5 pixels apart. Each talon's tip is shifted right by reach, so the claws
        ' strike forward with the head. tipX is used as a y coordinate: 33 for the first
        ' talon, 34 for the second.
        For i As Integer = 0 To 1
            Dim featherX As Integer = 22 + 5 * i
            Dim tipX As Integer = 33 + i
            FillShape(canvas, Outline,
                New Point(featherX, 28), New Point(featherX + 2, 28),
                New Point(featherX + 2 + reach, tipX - 1),
                New Point(featherX + 6 + reach, tipX - 1),
                New Point(featherX + 6 + reach, tipX + 2),
                New Point(featherX + 4 + reach, tipX),
                New Point(featherX + 1 + reach, tipX + 2),
                New Point(featherX + reach, tipX + 1))
            FillBlock(
                canvas,
                CondorBeak,
                featherX + 1 + reach,
                tipX - 1,
                4,
                1)
        Next

        ' The body goes over the talon roots and under the near wing drawn next.
        FillShape(canvas, Outline,
            New Point(13, 27), New Point(21, 21), New Point(30, 20),
            New Point(34, 25), New Point(30, 31), New Point(24, 33),
            New Point(18, 32))
        FillShape(canvas, CondorMantle,
            New Point(15, 27), New Point(23, 22), New Point(29, 22),
            New Point(31, 26), New Point(28, 30), New Point(23, 31),
            New Point(18, 30))
        ' The near wing uses the same wingY as the far wing, so both beat in step.
        DrawCondorWing(canvas, wingY, CondorMantle, CondorWingBar)
        ' The head moves by reach to the right and by half of it downward. A reach of 3 shifts
        ' it by (3, 1), because 3 \ 2 truncates to 1.
        canvas.TranslateTransform(reach, reach \ 2)
        FillShape(canvas, Outline,
            New Point(26, 22), New Point(29, 18), New Point(34, 19),
            New Point(35, 24), New Point(32, 29), New Point(29, 27),
            New Point(27, 28))
        FillShape(canvas, CondorRuff,
            New Point(27, 22), New Point(30, 19), New Point(33, 20),
            New Point(33, 24), New Point(31, 27), New Point(30, 25),
            New Point(28, 26))
        FillShape(canvas, Outline,
            New Point(30, 20), New Point(31, 15), New Point(33, 15),
            New Point(34, 13), New Point(36, 14), New Point(36, 16),
            New Point(39, 18), New Point(41, 19), New Point(42, 22),
            New Point(40, 25), New Point(39, 22), New Point(36, 22),
            New Point(33, 24))
        FillShape(canvas, CondorHead,
            New Point(31, 20), New Point(32, 16), New Point(34, 17),
            New Point(35, 15), New Point(36, 17), New Point(38, 18),
            New Point(37, 21), New Point(33, 23))
        FillShape(canvas, CondorBeak,
            New Point(37, 19), New Point(40, 19), New Point(41, 21),
            New Point(40, 23), New Point(39, 21), New Point(37, 21))
        ' Eye: a ruff-coloured block with a one-pixel outline dot drawn over its right half.
        FillBlock(canvas, CondorRuff, 35, 18, 2, 1)
        FillBlock(canvas, Outline, 36, 18, 1, 1)
    End Sub

    ''' <summary>
    ''' Draws one condor wing as three stacked polygons: outline, covert fill and a feather bar.
    ''' Every tip point follows tipY, while the root points near (25, 24) stay fixed, so
    ''' changing tipY sweeps the wing around its shoulder.
    ''' </summary>
    Private Shared Sub DrawCondorWing(
                                    canvas As Graphics,
                                    tipY As Integer,
                                    coverts As Color,
                                    bar As Color)
        ' Mid-wing points sit halfway between 13 and the tip. For tipY 24 (frame 2 of the
        ' flap) middle is 18, and for tipY 5 it is 9.
        Dim middle As Integer = (13 + tipY) \ 2
        ' The jagged run of points from (5, tipY - 2) to (11, tipY + 18) cuts the primary
        ' feathers into the wing's trailing edge.
        FillShape(canvas, Outline,
            New Point(25, 24), New Point(18, middle + 1),
            New Point(12, middle - 2), New Point(5, tipY - 2),
            New Point(7, tipY + 2), New Point(1, tipY),
            New Point(5, tipY + 5), New Point(1, tipY + 4),
            New Point(6, tipY + 10), New Point(2, tipY + 9),
            New Point(8, tipY + 14), New Point(5, tipY + 14),
            New Point(11, tipY + 18), New Point(17, middle + 16),
            New Point(24, 29))
        FillShape(canvas, coverts,
            New Point(23, 24), New Point(17, middle + 2),
            New Point(10, middle), New Point(7, tipY + 1),
            New Point(11, tipY + 8), New Point(7, tipY + 6),
            New Point(14, middle + 12), New Point(12, tipY + 12),
            New Point(18, middle + 14), New Point(23, 27))
        FillShape(canvas, bar,
            New Point(20, 21), New Point(16, middle + 2),
            New Point(11, middle + 1), New Point(12, middle + 4),
            New Point(16, middle + 6), New Point(20, 23))
    End Sub
    ''' <summary>
    ''' Draws the heavy hippo and its variants. Set 16 gets welded foliage, and sets accepted by
    ''' UnitArt.IsRider get a seated rider. Struts are drawn first, then trunk, cargo box and
    ''' head, with the whole drawing shifted down by trunkDrop. The transform is reset at the
    ''' end.
    ''' </summary>
    Private Shared Sub DrawHippo(
                                g As Graphics,
                                pose As UnitSpriteAnimation,
                                frame As Integer,
                                setId As Integer)
        ' Set 16 selects the muted drape colour and the foliage block further down.
        Dim masked As Boolean = setId = 16
        Dim forwardCab As Boolean = pose = UnitSpriteAnimation.Movement
        ' Using frame Mod 4 keeps the index inside the stride table for any frame. Halving
        ' gives 3, 1, -3, -1 across march frames and 0 in other poses.
        Dim stride As Integer = If(pose = UnitSpriteAnimation.Movement, MarchStride(frame Mod MarchStride.Length) \ 2, 0)
        ' Marching, the trunk drops by |stride| \ 2, which is 1 on frames 0 and 2 and 0 on
        ' frames 1 and 3. In other poses it drops one pixel only on frame 2, a slow breathing
        ' bob.
        Dim trunkDrop As Integer = If(forwardCab, Math.Abs(stride) \ 2, If(frame Mod 4 = 2, 1, 0))
        ' Only Attack pushes the head forward, by half of UnitArt.Lunge, and the head is
        ' translated by this amount and then translated back.
        Dim lunge As Integer = If(pose = UnitSpriteAnimation.Attack, UnitArt.Lunge(frame) \ 2, 0)

        ' All brushes are created up front and released by the nested Using blocks, even if a
        ' draw throws.
        Using iron As New SolidBrush(Color.FromArgb(49, 44, 57))
            Using drape As New SolidBrush(
                If(masked,
                    Color.FromArgb(107, 115, 103),
                    Color.FromArgb(144, 128, 143)))
                Using shadow As New SolidBrush(Color.FromArgb(100, 87, 108))
                    Using scute As New SolidBrush(Color.FromArgb(183, 164, 174))
                        Using tusk As New SolidBrush(Color.FromArgb(192, 146, 154))
                            Using paint As New SolidBrush(UnitArt.HippoColor)
                                Using eye As New SolidBrush(Color.FromArgb(248, 228, 195))
                                    Using wood As New SolidBrush(Color.FromArgb(102, 66, 45))

                                        ' This translation moves everything after it,
                                        ' including the rider and foliage, down by trunkDrop.
                                        g.TranslateTransform(0, trunkDrop)
                                        For i As Integer = 0 To 3
                                            ' Even struts move by +stride and odd ones by
                                            ' -stride, so diagonal pairs swing together. With
                                            ' stride 3 the struts start at x 9, 10, 23 and 24.
                                            Dim strutX As Integer =
                                                6 + i * 7 +
                                                If(i Mod 2 = 0, stride, -stride)
                                            ' Height is reduced by trunkDrop to cancel the
                                            ' translation, so the strut bottoms stay at y 43 and
                                            ' the inner fills at y 41 whether or not the trunk
                                            ' drops. The feet stay planted while the body sinks.
                                            g.FillRectangle(iron, strutX, 32, 6, 11 - trunkDrop)
                                            g.FillRectangle(If(i Mod 2 = 0, shadow, drape), strutX + 1, 32, 4, 9 - trunkDrop)
                                            g.FillRectangle(scute, strutX + 2, 40 - trunkDrop, 2, 1)
                                        Next

                                        ' Trunk ellipses are drawn after the struts so that
                                        ' they cover the strut tops.
                                        g.FillEllipse(iron, 2, 21, 34, 18)
                                        g.FillEllipse(drape, 3, 21, 32, 16)
                                        g.FillEllipse(scute, 5, 22, 19, 5)
                                        g.FillRectangle(shadow, 3, 27, 2, 7)

                                        ' Cargo box seated on the trunk.
                                        g.FillRectangle(wood, 14, 21, 11, 6)
                                        ' Band in UnitArt.HippoColor across the top of the
                                        ' cargo box. The same paint brush marks the rider and
                                        ' the foliage stripes.
                                        g.FillRectangle(paint, 15, 21, 9, 2)
                                        g.FillRectangle(wood, 21, 25, 2, 11)

                                        ' Head, ears, snout and eye move together by lunge.
                                        ' The reverse translation after them restores the
                                        ' trunk-only offset for the foliage and rider.
                                        g.TranslateTransform(lunge, 0)
                                        g.FillEllipse(iron, 25, 20, 15, 15)
                                        g.FillEllipse(drape, 26, 21, 13, 12)
                                        g.FillEllipse(iron, 27, 18, 4, 5)
                                        g.FillRectangle(tusk, 28, 19, 2, 2)
                                        g.FillRectangle(iron, 35, 23, 2, 2)
                                        g.FillRectangle(eye, 35, 23, 1, 1)

                                        g.FillEllipse(iron, 29, 26, 16, 11)
                                        g.FillEllipse(tusk, 30, 26, 14, 8)
                                        g.FillRectangle(iron, 40, 27, 2, 2)
                                        ' While the head is pushed forward, the pale block
                                        ' under the snout grows from 2 to 4 pixels tall, so
                                        ' the mouth reads as open.
                                        g.FillRectangle(eye, 38, 33, 2, If(lunge > 0, 4, 2))
                                        g.TranslateTransform(-lunge, 0)

                                        ' Foliage is drawn after the head so that the leaves
                                        ' overlap the trunk outline.
                                        If masked Then
                                            ' Foliage welded onto the armour.
                                            Using leaf As New SolidBrush(Color.FromArgb(110, 113, 104))
                                                Using veil As New SolidBrush(Color.FromArgb(178, 174, 146))
                                                    For i As Integer = 0 To 2
                                                        Dim leafX As Integer = 5 + 8 * i
                                                        ' Leaves alternate height: y 23, 21, 23 for i = 0,
                                                        ' 1, 2, spaced 8 pixels apart from x 5.
                                                        Dim leafY As Integer = 23 - (i Mod 2) * 2
                                                        g.FillPolygon(iron,
                                                            New Point() {
                                                            New Point(leafX, leafY + 4),
                                                            New Point(leafX + 2, leafY - 4),
                                                            New Point(leafX + 7, leafY - 5),
                                                            New Point(leafX + 10, leafY + 3)})
                                                        g.FillPolygon(leaf,
                                                            New Point() {
                                                            New Point(leafX + 1, leafY + 3),
                                                            New Point(leafX + 3, leafY - 3),
                                                            New Point(leafX + 7, leafY - 4),
                                                            New Point(leafX + 8, leafY + 2)})
                                                        g.FillRectangle(veil, leafX + 3, leafY - 3, 3, 2)
                                                    Next
                                                    g.FillRectangle(paint, 10, 25, 2, 9)
                                                    g.FillRectangle(paint, 22, 24, 2, 10)

                                                    ' Raised, leafed branches coming out of the trunk.
                                                    If pose <> UnitSpriteAnimation.Attack OrElse frame < 2 Then
                                                        ' In attack frames 0 and 1 the branch moves up and
                                                        ' forward by 5 pixels per frame, from (26, 14) to
                                                        ' (31, 9). In other poses it stays at (23, 14).
                                                        Dim branchX As Integer = If(pose = UnitSpriteAnimation.Attack, 26 + 5 * frame, 23)
                                                        Dim branchY As Integer = If(pose = UnitSpriteAnimation.Attack, 14 - 5 * frame, 14)
                                                        g.FillPolygon(iron,
                                                            New Point() {
                                                            New Point(branchX, branchY + 4),
                                                            New Point(branchX + 2, branchY),
                                                            New Point(branchX + 7, branchY - 1),
                                                            New Point(branchX + 11, branchY + 3),
                                                            New Point(branchX + 10, branchY + 8),
                                                            New Point(branchX + 3, branchY + 9)})
                                                        g.FillEllipse(leaf, branchX + 1, branchY + 1, 9, 7)
                                                        g.FillRectangle(veil, branchX + 3, branchY + 1, 4, 2)
                                                    End If
                                                End Using
                                            End Using
                                        End If

                                        ' Rider colours come from the set id: set 14 gets
                                        ' darker fur and the darkest cloth, set 13 a brown
                                        ' cloth, and any other rider set the lighter defaults.
                                        If UnitArt.IsRider(setId) Then
                                            Dim fur As Color = If(setId = 14,
                                                Color.FromArgb(172, 112, 76),
                                                Color.FromArgb(231, 175, 132))
                                            Dim clothColor As Color
                                            Select Case setId
                                                Case 14
                                                    clothColor = Color.FromArgb(52, 39, 38)
                                                Case 13
                                                    clothColor = Color.FromArgb(99, 55, 39)
                                                Case Else
                                                    clothColor = Color.FromArgb(161, 82, 46)
                                            End Select
                                            Using rider As New SolidBrush(fur)
                                                Using clothing As New SolidBrush(clothColor)
                                                    ' Seated figure astride the hippo's neck.
                                                    g.FillRectangle(iron, 15, 13, 7, 10)
                                                    g.FillRectangle(paint, 16, 13, 5, 8)
                                                    g.FillRectangle(iron, 18, 20, 5, 8)
                                                    g.FillRectangle(wood, 19, 22, 2, 4)
                                                    g.FillRectangle(clothing, 15, 5, 7, 8)
                                                    ' Set 15's sleeve is 4 pixels tall, where other
                                                    ' riders get 7.
                                                    g.FillRectangle(clothing, 13, 10, 3, If(setId = 15, 4, 7))
                                                    g.FillRectangle(rider, 18, 7, 5, 5)
                                                    g.FillRectangle(iron, 21, 8, 1, 1)
                                                    g.FillRectangle(paint, 15, 5, 8, 2)
                                                    ' The rider reaches forward with the handled weapon.
                                                    Dim weaponY As Integer = If(pose = UnitSpriteAnimation.Attack, 13, 16)
                                                    ' The weapon, handle and gripping hand all sit on
                                                    ' weaponY, which is 13 in Attack and 16 otherwise,
                                                    ' so the whole weapon rises when striking.
                                                    g.FillRectangle(wood, 20, weaponY + 1, 9, 2)
                                                    g.FillRectangle(iron, 26, weaponY, 9, 2)
                                                    g.FillRectangle(rider, 24, weaponY + 1, 3, 2)
                                                End Using
                                            End Using
                                        End If
                                        ' Clears the trunkDrop translation so the Graphics no
                                        ' longer carries the hippo's offset.
                                        g.ResetTransform()
                                    End Using
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws the three machine bodies, chosen by base set id: 17 a walker, 18 a wheeled
    ''' twin-barrel carriage and 19 a tracked hull with a long coil. Sets 20 and 21 add extras
    ''' on top of bases 17 and 18. A muzzle flash is added last on attack frames 1 and 2.
    ''' </summary>
    Private Shared Sub DrawMachine(
                                  g As Graphics,
                                  setId As Integer,
                                  pose As UnitSpriteAnimation,
                                  frame As Integer)
        ' Frame indexes the stride table directly, so it must be 0 to 3.
        Dim stride As Integer =
            If(pose = UnitSpriteAnimation.Movement,
               MarchStride(frame) \ 2,
               0)
        ' Recoil for the weapon assembly in attack frames: 0, -3, -2, 0. Only the weapon and
        ' muzzle use it.
        Dim kick As Integer =
            If(pose = UnitSpriteAnimation.Attack,
               New Integer() {0, -3, -2, 0}(frame),
               0)
        ' Lit parts switch to lamp on frames 1 and 2 in every pose, so lights blink even while
        ' idle.
        Dim hardware As Color =
            If(frame = 1 OrElse frame = 2,
               lamp,
               rim)

        ' The family is chosen from the base id, but the extras and the muzzle height test the
        ' full setId. A base id outside 17 to 19 draws no body.
        Select Case UnitArt.BaseSpriteSetId(setId)
            ' Walker. Both legs are drawn before the body translation, so their feet stay on
            ' the ground.
            Case 17
                DrawLeg(
                    g,
                    copper,
                    New Point(23, 31),
                    New Point(28 - stride, 35),
                    New Point(27 - stride, 42),
                    5)
                DrawLeg(
                    g,
                    enamel,
                    New Point(18, 30),
                    New Point(15 + stride, 36),
                    New Point(17 + stride, 43),
                    6)
                ' Foot plates move with the same stride as the leg ends above them: the near
                ' foot by +stride and the far foot by -stride.
                FillBlock(g, Outline, 13 + stride, 42, 11, 4)
                FillBlock(g, Steel, 15 + stride, 42, 7, 2)
                FillBlock(g, Outline, 24 - stride, 41, 9, 4)
                ' The bob stays in force for everything drawn afterwards in this branch,
                ' including the final muzzle flash.
                g.TranslateTransform(0, CSng(If(pose = UnitSpriteAnimation.Movement,
                    UnitArt.MarchBob(frame) \ 2,
                    UnitArt.IdleBob(frame) \ 2)))
                FillBlock(g, Outline, 9, 17, 9, 15)
                FillBlock(g, brass, 10, 18, 5, 9)
                ' Copper bands at y 19, 22 and 25 across the back pack.
                For y As Integer = 19 To 27 Step 3
                    FillBlock(g, copper, 10, y, 5, 1)
                Next
                FillShape(g, Outline,
                    New Point(14, 17), New Point(25, 15),
                    New Point(31, 22), New Point(26, 34),
                    New Point(15, 33), New Point(12, 26))
                FillBlock(g, enamel, 15, 20, 12, 10)
                FillBlock(g, rim, 16, 20, 9, 2)
                FillBlock(g, brass, 16, 27, 2, 2)
                FillBlock(g, Outline, 17, 7, 13, 12)
                FillBlock(g, enamel, 18, 9, 11, 7)
                FillBlock(g, hardware, 23, 11, 7, 2)

                ' Set 20 adds a crest on top of the walker's head, drawn after the head.
                If setId = 20 Then
                    FillBlock(g, Outline, 16, 5, 15, 4)
                    FillBlock(g, brass, 18, 4, 10, 4)
                    FillBlock(g, brass, 15, 8, 18, 2)
                    FillBlock(g, copper, 23, 4, 2, 4)
                End If
                ' The weapon arm is the only part of the walker shifted by kick.
                FillBlock(g, Outline, 23 + kick, 22, 16, 7)
                FillBlock(g, brass, 24 + kick, 23, 7, 4)
                FillBlock(g, Steel, 32 + kick, 23, 10, 3)

            ' Wheeled carriage. Wheels are drawn first and are not translated, so only the
            ' deck bounces.
            Case 18
                Dim wheels As Integer() = {11, 29}
                For Each wheelX As Integer In wheels
                    FillBlock(g, Outline, wheelX, 36, 9, 9)
                    FillBlock(g, Steel, wheelX + 2, 38, 5, 5)
                    ' Math.Sign keeps the hub mark within one pixel of the wheel centre: +1, 0
                    ' or -1 as stride is positive, zero or negative.
                    FillBlock(g, copper, wheelX + 3 + Math.Sign(stride), 39, 2, 3)
                Next
                ' Marching, the deck rises and falls by one pixel on odd frames.
                g.TranslateTransform(0, CSng(If(pose = UnitSpriteAnimation.Movement, frame Mod 2, 0)))
                FillBlock(g, Outline, 7, 29, 33, 10)
                FillBlock(g, enamel, 8, 30, 30, 6)
                FillBlock(g, rim, 10, 31, 23, 2)
                Dim barrels As Integer() = {11, 24}
                For Each barrelX As Integer In barrels
                    FillBlock(g, Outline, barrelX - 1, 13, 11, 18)
                    FillBlock(g, copper, barrelX, 14, 9, 16)
                    ' Brass bands at y 15, 18, 21, 24 and 27 on each barrel.
                    For y As Integer = 15 To 28 Step 3
                        FillBlock(g, brass, barrelX - 1, y, 11, 1)
                    Next
                    FillBlock(g, Steel, barrelX + 3, 9, 3, 5)
                    FillBlock(g, hardware, barrelX + 2, 8, 5, 2)
                Next
                FillBlock(g, Outline, 33, 22, 9, 9)
                FillBlock(g, hardware, 36, 24, 5, 3)
                ' Set 21 adds a mast with a lit cap over the barrels.
                If setId = 21 Then
                    FillBlock(g, brass, 19, 4, 2, 18)
                    FillBlock(g, Outline, 13, 4, 14, 4)
                    FillBlock(g, rim, 14, 3, 12, 3)
                    FillBlock(g, lamp, 17, 6, 7, 2)
                End If

            ' Tracked body. This branch adds no translation, and only the turret and coil move
            ' with kick.
            Case 19
                FillShape(g, Outline,
                    New Point(4, 34), New Point(9, 30),
                    New Point(36, 30), New Point(42, 35),
                    New Point(37, 43), New Point(10, 43))
                FillBlock(g, Steel, 10, 33, 26, 7)
                For x As Integer = 11 To 32 Step 7
                    FillBlock(g, Outline, x, 34, 5, 5)
                    ' Mod binds tighter than +, so the offset is x + 1 + (|stride| Mod 2).
                    ' Marching strides are all odd (3, 1, -3, -1), so the road-wheel marks sit
                    ' one pixel further right while moving than at rest.
                    FillBlock(g, brass, x + 1 + Math.Abs(stride) Mod 2, 35, 2, 2)
                Next
                FillShape(g, enamel,
                    New Point(7, 31), New Point(13, 24),
                    New Point(28, 23), New Point(38, 31))
                FillBlock(g, rim, 13, 25, 15, 2)
                ' Turret, sight and coil barrel are shifted together by kick.
                FillBlock(g, Outline, 15 + kick, 17, 15, 9)
                FillBlock(g, enamel, 16 + kick, 18, 11, 6)
                FillBlock(g, hardware, 17 + kick, 19, 3, 2)
                FillBlock(g, Outline, 25 + kick, 16, 21, 6)
                FillBlock(g, Steel, 25 + kick, 17, 20, 2)
                For x As Integer = 26 To 38 Step 3
                    FillBlock(g, brass, x + kick, 15, 2, 7)
                Next
        End Select

        ' The flash is drawn under any translation still in force, so the walker's flash
        ' follows its bob.
        If pose = UnitSpriteAnimation.Attack AndAlso
           (frame = 1 OrElse frame = 2) Then
            ' Set 19's coil sits higher, so its flash is centred at y 18 instead of 24.
            Dim muzzleY As Integer =
                If(setId = 19, 18, 24)
            FillBlock(g, rim, 39 + kick, muzzleY - 2, 6, 5)
            FillBlock(g, lamp, 41 + kick, muzzleY, 6, 2)
        End If
    End Sub

    ''' <summary>
    ''' Draws the monstrosaurus: two legs planted on the ground, then the body raised by bob, a
    ''' small fore-limb, and finally the head pushed forward by reach. Because the translations
    ''' add up, the head carries both the bob and the reach.
    ''' </summary>
    Private Shared Sub DrawMonstrosaurus(
                                        g As Graphics,
                                        animation As UnitSpriteAnimation,
                                        frame As Integer)
        ' Halved march stride, zero outside March. Frame must be 0 to 3 for the table lookups
        ' here.
        Dim stride As Integer =
            If(animation = UnitSpriteAnimation.Movement, MarchStride(frame) \ 2, 0)
        Dim bob As Integer =
            If(animation = UnitSpriteAnimation.Movement,
               UnitArt.MarchBob(frame) \ 2,
               UnitArt.IdleBob(frame) \ 2)
        Dim jaw As Integer =
            If(animation = UnitSpriteAnimation.Attack, Bite(frame), 0)
        Dim reach As Integer =
            If(animation = UnitSpriteAnimation.Attack,
               UnitArt.Lunge(frame) \ 2,
               0)

        ' Hips include bob explicitly while knees and feet do not, because the legs are drawn
        ' before the body translation. Only the top of each leg follows the body.
        DrawLeg(g, SaurShadow, New Point(25, 29 + bob),
            New Point(29, 35), New Point(24 - stride, 42), 5)
        FillBlock(g, Outline, 22 - stride, 41, 9, 3)
        DrawLeg(g, SaurHide, New Point(18, 29 + bob),
            New Point(23, 36), New Point(18 + stride, 44), 7)
        FillBlock(g, Outline, 15 + stride, 43, 12, 3)
        FillBlock(g, SaurBone, 22 + stride, 43, 4, 1)
        ' From here on, the body, ridges, fore-limb and head all move by bob.
        g.TranslateTransform(0, bob)
        FillShape(g, Outline,
            New Point(0, 20), New Point(8, 25), New Point(13, 24),
            New Point(15, 18), New Point(17, 12), New Point(20, 17),
            New Point(22, 8), New Point(25, 15), New Point(28, 6),
            New Point(32, 16), New Point(35, 18), New Point(32, 27),
            New Point(24, 34), New Point(17, 35), New Point(9, 30),
            New Point(3, 27))
        FillShape(g, SaurRidge,
            New Point(15, 22), New Point(17, 15), New Point(20, 20),
            New Point(22, 11), New Point(25, 18), New Point(28, 9),
            New Point(30, 17), New Point(23, 24))
        FillShape(g, SaurHide,
            New Point(2, 23), New Point(12, 27),
            New Point(19, 20), New Point(31, 16),
            New Point(33, 20), New Point(29, 26),
            New Point(21, 33), New Point(16, 31),
            New Point(8, 29))
        FillShape(g, SaurShadow,
            New Point(11, 29), New Point(24, 27),
            New Point(32, 21), New Point(28, 28),
            New Point(21, 33), New Point(16, 32))
        FillBlock(g, SaurRidge, 16, 25, 3, 2)
        FillBlock(g, SaurRidge, 21, 22, 3, 2)
        FillBlock(g, SaurBone, 28, 31, 4, 1)
        ' A short fore-limb. Its width of 2 gives a 4-pixel outline line under it.
        DrawLeg(g, SaurHide, New Point(31, 23),
            New Point(29, 28), New Point(33, 29), 2)
        ' reach is added on top of the bob translation, so only the head moves forward on
        ' attack.
        g.TranslateTransform(reach, 0)
        DrawSaurHead(g, jaw)
    End Sub

    ''' <summary>
    ''' Draws the monstrosaurus head: skull, crest, horns and eye stay fixed, and only the
    ''' lower-jaw points move down by jaw. With Bite's frame-1 value of 4, the jaw tip drops
    ''' from (43, 19) to (43, 23).
    ''' </summary>
    Private Shared Sub DrawSaurHead(
                                   g As Graphics,
                                   jaw As Integer)
        FillShape(g, Outline,
            New Point(23, 21), New Point(26, 13), New Point(25, 7),
            New Point(30, 10), New Point(32, 5), New Point(35, 10),
            New Point(42, 11), New Point(45, 14), New Point(44, 20),
            New Point(38, 21), New Point(34, 25), New Point(27, 25))
        FillShape(g, SaurHide,
            New Point(25, 21), New Point(29, 13), New Point(32, 10),
            New Point(42, 13), New Point(44, 15), New Point(43, 18),
            New Point(35, 18), New Point(31, 22))
        FillShape(g, SaurRidge,
            New Point(27, 15), New Point(31, 10), New Point(39, 12),
            New Point(41, 14), New Point(33, 13), New Point(30, 16))
        FillShape(g, SaurBone,
            New Point(27, 12), New Point(26, 8), New Point(30, 11))
        FillShape(g, SaurBone,
            New Point(31, 10), New Point(32, 6), New Point(34, 10))

        FillBlock(g, Outline, 32, 13, 4, 3)
        FillBlock(g, Color.Gold, 33, 14, 2, 1)
        FillBlock(g, Outline, 41, 14, 2, 1)

        ' Hinged jaw and teeth.
        FillShape(g, Outline,
            New Point(29, 20), New Point(34, 19), New Point(43, 19 + jaw),
            New Point(40, 22 + jaw), New Point(34, 24 + jaw),
            New Point(29, 24))
        ' Jaw fill inside the outline above. It moves with the same jaw offset, so the gap
        ' between skull and jaw widens evenly.
        FillShape(g, SaurRidge,
            New Point(31, 22), New Point(35, 21 + jaw), New Point(42, 20 + jaw),
            New Point(38, 22 + jaw), New Point(33, 23 + jaw))
        ' Teeth are drawn last and do not move, so they hang from the upper jaw as the mouth
        ' opens.
        FillBlock(g, SaurBone, 36, 18, 2, 3)
        FillBlock(g, SaurBone, 40, 18, 1, 2)
    End Sub

    ''' <summary>
    ''' Draws every vessel from its full id, not the base id: 24 the raft turtle, 25 the
    ''' reptiloid orca, 27 the tusk ram, and any other id a hull with cabin or cargo. The wake
    ''' is drawn first, untranslated, and then the whole vessel moves by sway and lunge.
    ''' </summary>
    Private Shared Sub DrawVessel(
                                g As Graphics,
                                id As Integer,
                                pose As UnitSpriteAnimation,
                                frame As Integer)
        ' The vessel rocks up one pixel on frame 1 and down one on frame 3, and sits level on
        ' frames 0 and 2.
        Dim sway As Integer =
            If(frame = 1, -1, If(frame = 3, 1, 0))
        Dim lunge As Integer =
            If(pose = UnitSpriteAnimation.Attack,
               UnitArt.Lunge(frame) \ 2,
               0)
        ' Marching lengthens the wake by one pixel per frame: 2 + frame gives a strip of 18 to
        ' 21 pixels wide. Other poses use a fixed 17.
        Dim wake As Integer =
            If(pose = UnitSpriteAnimation.Movement, 2 + frame, 1)
        ' The back wake strip bobs with sway, but the lower foam line does not, so the water
        ' line stays steady.
        FillBlock(g, Color.FromArgb(113, 181, 189), 2, 38 + sway, 16 + wake, 2)
        FillBlock(g, Color.FromArgb(193, 223, 205), 13, 40, 22, 1)
        ' Everything after this moves with the hull. lunge pushes forward in Attack and sway
        ' rocks up and down.
        g.TranslateTransform(lunge, sway)

        ' Branches on the exact id. Ids 22, 23, 26, 28 and 29, and any other value, take the
        ' Case Else hull.
        Select Case id
            Case 24 ' Raft turtle.
                NavalOval(g, ScalesDark, 4, 26, 31, 12)
                NavalOval(g, ScalesLight, 31, 23, 13, 8)
                NavalOval(g, Scales, 8, 17, 27, 17)
                For i As Integer = 0 To 2
                    FillBlock(g, ScalesDark, 12 + i * 7, 22 + (i Mod 2) * 3, 5, 3)
                Next
                FillBlock(g, Color.SaddleBrown, 8, 16, 26, 4)
                FillBlock(g, Color.BurlyWood, 8, 16, 26, 1)
                ' Two paddling fins. NavalFin shifts each fin's trailing point by the frame
                ' number.
                NavalFin(g, Scales, 11, 33, frame)
                NavalFin(g, ScalesLight, 28, 33, frame)
                FillBlock(g, Outline, 39, 25, 2, 2)

            Case 25 ' Reptiloid orca.
                FillShape(g, Outline,
                    New Point(3, 22), New Point(14, 28),
                    New Point(15, 34), New Point(2, 36),
                    New Point(6, 29))
                NavalOval(g, Color.FromArgb(41, 66, 72), 8, 24, 36, 13)
                FillShape(g, Outline,
                    New Point(17, 26), New Point(21, 13),
                    New Point(28, 25))
                For i As Integer = 0 To 2
                    FillShape(g, Scales,
                        New Point(26 + i * 4, 26),
                        New Point(27 + i * 4, 20 + i),
                        New Point(30 + i * 4, 25))
                Next
                FillBlock(g, Color.Ivory, 32, 28, 6, 3)
                FillBlock(g, Color.OrangeRed, 38, 27, 2, 2)
                FillBlock(g, Claw, 36, 33, 7, 2)
                NavalFin(g, Outline, 24, 33, frame)

            Case 27 ' Tusk ram.
                NavalOval(g, Color.FromArgb(112, 88, 89), 3, 22, 32, 14)
                NavalOval(g, Color.FromArgb(148, 110, 99), 23, 18, 20, 17)
                FillBlock(g, Outline, 29, 18, 4, 4)
                FillBlock(g, Color.Gold, 30, 18, 2, 2)
                ' The horn tip rises by lunge while the base stays put, so the horn tilts
                ' upward when ramming.
                FillShape(g, Claw,
                    New Point(35, 32), New Point(45, 22 - lunge),
                    New Point(42, 33))
                FillBlock(g, Color.Goldenrod, 9, 22, 5, 11)
                FillBlock(g, Color.Goldenrod, 18, 23, 4, 11)

            ' Id 26 uses wooden cargo colours, ids 28 and 29 use the machine palette with a
            ' brass wheel, and the rest use uniform colours.
            Case Else ' Landing craft, patrol cutter, reed barge, gear ferry, arc monitor.
                Dim cargo As Boolean = id = 26
                Dim masked As Boolean = id = 28 OrElse id = 29
                Dim hull As Color =
                    If(cargo, Color.Peru,
                       If(masked, enamel, Uniform))
                Dim deck As Color =
                    If(cargo, Color.Wheat,
                       If(masked, brass, UniformLight))
                FillShape(g, Outline,
                    New Point(2, 25), New Point(35, 26),
                    New Point(46, 22), New Point(39, 35),
                    New Point(12, 37), New Point(5, 33))
                FillShape(g, hull,
                    New Point(5, 27), New Point(36, 28),
                    New Point(43, 25), New Point(38, 33),
                    New Point(12, 35))
                FillBlock(g, deck, 8, 28, 30, 2)
                ' UnitArt.IsCargoShip decides between crates plus a mast or cabin, and a
                ' superstructure with a gun.
                If UnitArt.IsCargoShip(id) Then
                    For i As Integer = 0 To 2
                        FillBlock(g, Outline, 14 + i * 7, 22, 7, 5)
                        FillBlock(g, If(cargo, Color.BurlyWood, Color.Sienna), 15 + i * 7, 22, 5, 4)
                    Next
                    ' Id 26 gets a thin mast with a sail. Any other cargo ship gets a small
                    ' cabin with a window.
                    If cargo Then
                        ' Flat bar-pole carrier have no tall tower - only a cargo mast
                        ' hoisting a canvas sail.
                        FillBlock(g, Outline, 12, 6, 2, 20)
                        FillShape(g, Color.Khaki,
                            New Point(15, 7), New Point(25, 19),
                            New Point(15, 20))
                    Else
                        FillBlock(g, hull, 6, 16, 9, 12)
                        FillBlock(g, Color.LightCyan, 8, 18, 6, 3)
                    End If
                Else
                    FillBlock(g, hull, 10, 14, 11, 13)
                    FillBlock(g, deck, 10, 15, 11, 3)
                    FillBlock(g, Outline, 13, 8, 2, 7)
                    NavalOval(g, hull, 23, 20, 12, 9)
                    ' The gun barrel moves back by lunge. Because the whole hull was already
                    ' translated forward by lunge, the barrel keeps its place on screen while
                    ' the hull lunges.
                    FillBlock(g, Outline, 30 - lunge, 21, 13, 4)
                    FillBlock(g, If(masked, Color.Aquamarine, Steel), 31 - lunge, 21, 11, 2)
                    ' lunge is only non-zero in Attack, so the flash appears on attack frames
                    ' where UnitArt.Lunge halves to more than 0.
                    If pose = UnitSpriteAnimation.Attack AndAlso lunge > 0 Then
                        FillBlock(g, If(masked, lamp, Color.Orange), 42, 19, 4, 5)
                    End If
                End If
                ' Masked hulls get a brass wheel on the side.
                If masked Then
                    NavalOval(g, brass, 9, 26, 10, 10)
                    ' The wheel's spoke block moves down one pixel on odd frames: Mod binds
                    ' before +, so y is 28 + (frame Mod 2).
                    FillBlock(g, Outline, 12, 28 + frame Mod 2, 4, 4)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Fills an outlined ellipse: an outline-coloured ellipse, then the tint ellipse inset by
    ''' one pixel on every side. Callers pass sizes of 8 pixels or more, so the inner fill
    ''' always has room.
    ''' </summary>
    Private Shared Sub NavalOval(
                                g As Graphics,
                                tint As Color,
                                x As Integer,
                                y As Integer,
                                width As Integer,
                                height As Integer)
        Using edge As New SolidBrush(Outline)
            Using fill As New SolidBrush(tint)
                g.FillEllipse(edge, x, y, width, height)
                g.FillEllipse(fill, x + 1, y + 1, width - 2, height - 2)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws a triangular fin whose top edge runs from x to x + 6. The trailing point sits at x
    ''' - 4 + frame, so over frames 0 to 3 it moves one pixel right per frame and the fin
    ''' paddles.
    ''' </summary>
    Private Shared Sub NavalFin(
                               g As Graphics,
                               tint As Color,
                               x As Integer,
                               y As Integer,
                               frame As Integer)
        FillShape(g, tint,
            New Point(x, y), New Point(x + 6, y),
            New Point(x - 4 + frame, y + 5))
    End Sub
    ''' <summary>
    ''' Draws the truck: two wheels on the ground first, then the body shifted by bob. The bed
    ''' goes over the chassis, and the driver and cab go over the bed. Only March turns the
    ''' wheels and bobs the body.
    ''' </summary>
    Private Shared Sub DrawTruck(
                                canvas As Graphics,
                                animation As UnitSpriteAnimation,
                                frame As Integer)
        Dim moving As Boolean = animation = UnitSpriteAnimation.Movement
        ' (frame And 1) = 1 tests for odd frames, so a marching truck lifts one pixel on
        ' frames 1 and 3.
        Dim bob As Integer =
            If(animation = UnitSpriteAnimation.Movement AndAlso (frame And 1) = 1,
               -1,
               0)
        ' Standing trucks pass 0, which fixes the spokes at their frame-0 position.
        Dim wheelTurn As Integer = If(moving, frame, 0)
        DrawTruckWheel(canvas, 11, wheelTurn)
        DrawTruckWheel(canvas, 36, wheelTurn)
        ' Wheels are drawn before this translation, so they never bob with the body.
        canvas.TranslateTransform(0, bob)

        ' Chassis and boxed body.
        FillShape(canvas, Outline,
            New Point(2, 29), New Point(21, 29), New Point(24, 32),
            New Point(44, 30), New Point(46, 32), New Point(46, 38),
            New Point(39, 38), New Point(36, 35), New Point(33, 36),
            New Point(31, 40), New Point(17, 40), New Point(15, 36),
            New Point(9, 35), New Point(6, 38), New Point(2, 37))
        FillBlock(canvas, TruckMetal, 3, 30, 19, 4)
        FillBlock(canvas, TruckHighlight, 3, 30, 18, 1)
        FillBlock(canvas, UniformDark, 18, 36, 11, 3)
        FillBlock(canvas, Steel, 21, 38, 6, 1)
        FillBlock(canvas, Color.IndianRed, 2, 34, 2, 2)

        ' Canvas-covered bed.
        FillShape(canvas, Outline,
            New Point(2, 29), New Point(2, 19), New Point(5, 14),
            New Point(18, 13), New Point(22, 16), New Point(23, 30))
        FillShape(canvas, CanvasCover,
            New Point(4, 28), New Point(4, 19), New Point(6, 16),
            New Point(17, 15), New Point(20, 17), New Point(21, 28))
        FillShape(canvas, TruckHighlight,
            New Point(4, 19), New Point(7, 15), New Point(17, 14),
            New Point(20, 17), New Point(8, 17))
        FillBlock(canvas, CanvasSeam, 7, 18, 1, 10)
        FillBlock(canvas, CanvasSeam, 18, 17, 1, 11)
        FillBlock(canvas, CanvasSeam, 5, 26, 15, 2)

        ' Running board and driver.
        FillBlock(canvas, Outline, 22, 23, 3, 8)
        FillShape(canvas, Outline,
            New Point(24, 22), New Point(29, 21), New Point(33, 27),
            New Point(34, 31), New Point(23, 31))
        FillShape(canvas, Uniform,
            New Point(25, 23), New Point(28, 23), New Point(31, 28),
            New Point(25, 30))
        FillBlock(canvas, UniformLight, 26, 24, 3, 2)
        FillBlock(canvas, Outline, 24, 15, 7, 7)
        FillBlock(canvas, Skin, 26, 17, 5, 5)
        FillBlock(canvas, Skin, 30, 19, 2, 2)
        FillBlock(canvas, Outline, 29, 18, 1, 1)
        FillBlock(canvas, Outline, 23, 14, 9, 3)
        FillBlock(canvas, Uniform, 24, 12, 6, 4)
        FillBlock(canvas, UniformLight, 25, 12, 4, 1)
        FillBlock(canvas, UniformDark, 23, 16, 9, 1)
        FillBlock(canvas, Outline, 31, 24, 2, 4)
        FillBlock(canvas, Skin, 29, 25, 3, 2)

        ' The cab polygon goes over the driver's lower body, so the driver appears to sit
        ' inside.
        FillShape(canvas, Outline,
            New Point(33, 16), New Point(35, 17), New Point(38, 26),
            New Point(43, 26), New Point(46, 29), New Point(46, 35),
            New Point(40, 35), New Point(37, 33), New Point(32, 35),
            New Point(29, 37), New Point(22, 36), New Point(22, 29),
            New Point(30, 29), New Point(33, 26), New Point(36, 25))
        FillShape(canvas, TruckMetal,
            New Point(23, 30), New Point(30, 30), New Point(34, 27),
            New Point(42, 27), New Point(45, 30), New Point(45, 33),
            New Point(40, 33), New Point(37, 31), New Point(32, 33),
            New Point(29, 35), New Point(23, 35))
        FillShape(canvas, TruckHighlight,
            New Point(34, 27), New Point(42, 27), New Point(44, 29),
            New Point(32, 29))
        FillBlock(canvas, Steel, 34, 17, 1, 4)
        FillBlock(canvas, UniformLight, 35, 21, 1, 3)
        FillBlock(canvas, Outline, 25, 31, 3, 1)
        FillBlock(canvas, Outline, 38, 30, 1, 2)
        FillBlock(canvas, Outline, 40, 30, 1, 2)
        FillBlock(canvas, Color.FromArgb(250, 220, 148), 43, 30, 2, 2)
        FillBlock(canvas, Steel, 42, 35, 5, 2)
    End Sub
    ''' <summary>
    ''' Draws one wheel centred horizontally on centerX at y 38, with two highlight pixels
    ''' placed symmetrically about the centre. They move a quarter turn per frame: frame 0 puts
    ''' them at (+2, 0) and (-2, 0), frame 1 at (0, +2) and (0, -2), and so on.
    ''' </summary>
    Private Shared Sub DrawTruckWheel(
                                     canvas As Graphics,
                                     centerX As Integer,
                                     frame As Integer)
        Using tire As New SolidBrush(Outline),
            hub As New SolidBrush(UniformDark),
            bolt As New SolidBrush(Steel)
            canvas.FillEllipse(tire, centerX - 6, 32, 12, 12)
            canvas.FillEllipse(hub, centerX - 3, 35, 7, 7)
            canvas.FillRectangle(bolt, centerX, 38, 2, 2)
        End Using

        ' spokeX is ±2 on frames 0 and 2. Any frame outside 0 to 3 falls to 0 on both axes,
        ' which stacks both pixels on the centre.
        Dim spokeX As Integer
        Select Case frame
            Case 2
                spokeX = -2
            Case 0
                spokeX = 2
            Case Else
                spokeX = 0
        End Select
        Dim spokeY As Integer
        Select Case frame
            Case 3
                spokeY = -2
            Case 1
                spokeY = 2
            Case Else
                spokeY = 0
        End Select
        ' The second pixel mirrors the first through the centre, so the pair always forms a
        ' spoke through the hub.
        FillBlock(
            canvas,
            TruckHighlight,
            centerX + spokeX,
            38 + spokeY,
            1,
            1)
        FillBlock(
            canvas,
            TruckHighlight,
            centerX - spokeX,
            38 - spokeY,
            1,
            1)
    End Sub

    ''' <summary>
    ''' Private constructor, so the class is only used through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Loads each sheet where AnimationSheet.LoadOrBuild can, and builds the rest, with rebuild
    ''' set to False. Unlike BuildAndSave, it does not create the directory.
    ''' </summary>
    Public Shared Function LoadOrBuild(directory As String) As UnitSpriteSet
        Return CreateSet(directory, False)
    End Function

    ''' <summary>
    ''' Forces every sheet to be rebuilt and handed back to AnimationSheet.LoadOrBuild with
    ''' rebuild set to True. The directory is created first so the sheets have somewhere to go.
    ''' </summary>
    Public Shared Function BuildAndSave(directory As String) As UnitSpriteSet
        IO.Directory.CreateDirectory(directory)
        Return CreateSet(directory, True)
    End Function

    ''' <summary>
    ''' Fills one UnitSpriteSet with frames and an asset entry for each of the 30 sets and 3
    ''' animations. Anything thrown while doing so disposes the partly filled set before
    ''' rethrowing, so the caller never receives half a set.
    ''' </summary>
    Private Shared Function CreateSet(directory As String, rebuild As Boolean) _
        As UnitSpriteSet
        Dim set_ As New UnitSpriteSet()
        Try
            ' Set ids 0 to 29 match the 30 entries of SheetNames, and the 3 animations are
            ' enum values 0 to 2.
            For setId As Integer = 0 To 29
                Dim filename As String = SheetNames(setId)
                For animationIndex As Integer = 0 To 2
                    Dim animation As UnitSpriteAnimation =
                        CType(animationIndex, UnitSpriteAnimation)
                    ' The file name is the set's prefix, a dash, the lower-cased animation
                    ' name and ".png". For example, set 2 with Attack gives
                    ' "truck-attack.png".
                    Dim sheetName As String =
                        $"{filename}-{animation.ToString().ToLowerInvariant()}.png"
                    Dim sheetPath As String =
                        IO.Path.Combine(directory, sheetName)
                    Dim built As String = Nothing
                    ' built starts as Nothing and the entry text below uses whatever
                    ' LoadOrBuild leaves in it. The lambda only supplies frames when they have
                    ' to be built, through BuildFrames with the sheet name.
                    Dim frames As Bitmap() =
                        AnimationSheet.LoadOrBuild(
                            sheetPath,
                            rebuild,
                            Function() BuildFrames(setId, animation, sheetName),
                            built)
                    ' The frames go into the set under the set id and animation, and the same
                    ' pair keys the Sheets entry, so both stay aligned.
                    set_.SetAnimation(setId, animation, frames)
                    ' Each entry records the sheet name, a summary with the frame count, the
                    ' full path, the sprite id of frame 0 and the group "Unit sheets".
                    set_.Sheets.Add((setId, animation),
                        New AssetEntry(
                            sheetName,
                            $"{built}  /  {frames.Length} frames plus mirrored copies",
                            IO.Path.GetFullPath(sheetPath),
                            UnitArt.GetSpriteId(setId, animation, 0),
                            "Unit sheets"))
                Next
            Next
            Return set_
        Catch
            ' Disposing the set releases any frames it already holds before the exception
            ' continues.
            set_.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the frames for one sheet. An embedded resource named "UnitSheets." plus the
    ''' sheet name wins if it is present. Otherwise four frames are drawn, using the leader-head
    ''' image only for sets that are not their own base, are not riders and are below 17.
    ''' </summary>
    Private Shared Function BuildFrames(
                                       setId As Integer,
                                       animation As UnitSpriteAnimation,
                                       filename As String) As Bitmap()

        ' GetManifestResourceStream returns Nothing when no such resource exists, which sends
        ' control on to drawing.
        Using stream As IO.Stream =
                GetType(UnitSpriteBuilder).Assembly.GetManifestResourceStream(
                    "UnitSheets." & filename)
            If stream IsNot Nothing Then
                Return AnimationSheet.LoadFrames(stream, filename)
            End If
        End Using
        ' These sets are drawn entirely by hand, so CreateFrame receives no head image.
        If UnitArt.BaseSpriteSetId(setId) = setId OrElse
            UnitArt.IsRider(setId) OrElse
            setId >= 17 Then
            ' Asks for FrameCount \ SheetCount = 4 frames, with CreateFrame supplying each
            ' frame by index. The lambda's second parameter is not used.
            Return AnimationSheet.CreateFrames(
                FrameCount \ SheetCount,
                Function(frame, first) CreateFrame(setId, animation, frame, Nothing))
        End If

        ' The stream stays open around the whole frame build, since the Bitmap made from it is
        ' drawn from in every frame.
        Using leaderHeads As IO.Stream =
                GetType(UnitSpriteBuilder).Assembly.GetManifestResourceStream(
                    "UnitSprites.LeaderHeads.png")
            ' One head image is shared by all four frames of this sheet and disposed in the
            ' Finally block below.
            Dim heads As New Bitmap(leaderHeads)
            Try
                Return AnimationSheet.CreateFrames(
                    FrameCount \ SheetCount,
                    Function(frame, first)
                        Return CreateFrame(
                            setId,
                            animation,
                            frame,
                            heads)
                    End Function)
            Finally
                ' Runs whether frame building succeeds or throws, so the head image is always
                ' released.
                heads?.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Creates one 48x48 premultiplied-alpha frame and sends it to the drawing routine for its
    ''' base set id. Any exception disposes the bitmap before rethrowing. A base id outside the
    ''' listed cases draws nothing and returns the frame as created.
    ''' </summary>
    Private Shared Function CreateFrame(
                                spriteSetId As Integer,
                                animation As UnitSpriteAnimation,
                                frame As Integer,
                                heads As Bitmap) As Bitmap
        ' Premultiplied ARGB matches the transparent background the drawing routines paint
        ' onto, since they only fill parts and never clear.
        Dim result As New Bitmap(
            FrameSize.Width,
            FrameSize.Height,
            Imaging.PixelFormat.Format32bppPArgb)
        Try
            Using g As Graphics = Graphics.FromImage(result)
                ' With anti-aliasing off, every polygon and ellipse edge lands on whole
                ' pixels, keeping the pixel-art look.
                g.SmoothingMode = Drawing2D.SmoothingMode.None
                ' Dispatch is on the base id, but most routines also receive the full id so
                ' that variants can change colours and extras.
                Select Case UnitArt.BaseSpriteSetId(spriteSetId)
                    ' Every base id from 22 to 29 is a vessel, and DrawVessel branches on the
                    ' full id.
                    Case 22 To 29
                        DrawVessel(g, spriteSetId, animation, frame)
                    Case 17, 18, 19
                        DrawMachine(g, spriteSetId, animation, frame)
                    Case 12, 16
                        DrawHippo(g, animation, frame, spriteSetId)
                    Case 0
                        DrawInfantry(g, animation, frame, spriteSetId, heads)
                    Case 1
                        DrawDog(g, animation, frame, spriteSetId, heads)
                    Case 11
                        DrawMonstrosaurus(g, animation, frame)
                    Case 2
                        DrawTruck(g, animation, frame)
                    Case 3
                        DrawCondor(g, animation, frame)
                End Select
            End Using
            Return result
        Catch
            ' Prevents a half-drawn frame from leaking when a drawing routine throws.
            result.Dispose()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Draws one soldier frame: two legs planted on the ground, then pack, torso, head and
    ''' weapon raised by bob. When a head image is given, a leader's face from it replaces the
    ''' drawn helmet and may change the hand colour. The muzzle flash is added on attack frames
    ''' after the first.
    ''' </summary>
    Private Shared Sub DrawInfantry(
                                   canvas As Graphics,
                                   animation As UnitSpriteAnimation,
                                   frame As Integer,
                                   setId As Integer,
                                   heads As Bitmap)
        ' IdleBob is the default. March swaps in MarchBob and the stride, and Attack keeps the
        ' idle bob but adds recoil.
        Dim bob As Integer = UnitArt.IdleBob(frame)
        Dim step_ As Integer = 0
        Dim kick As Integer = 0

        Select Case animation
            Case UnitSpriteAnimation.Movement
                bob = UnitArt.MarchBob(frame)
                step_ = MarchStride(frame)
            Case UnitSpriteAnimation.Attack
                kick = Recoil(frame)
        End Select

        ' Legs on a diagonal gait.
        DrawLeg(canvas, UniformDark,
            New Point(23, 32 + bob), New Point(24 - step_ \ 2, 38),
            New Point(24 - step_, 44), 5)
        ' The far leg is darker and is drawn first, so the near leg overlaps it. Each foot end
        ' moves by the full step and each knee by half, so the leg bends.
        DrawLeg(canvas, Uniform,
            New Point(19, 32 + bob), New Point(18 + step_ \ 2, 38),
            New Point(17 + step_, 44), 6)
        ' Boots sit under the leg ends and move with the same step in opposite directions.
        FillBlock(canvas, Outline, 21 - step_, 43, 8, 3)
        FillBlock(canvas, Outline, 15 + step_, 43, 8, 3)
        ' Everything above the hips moves by bob from here, while the legs stay put.
        canvas.TranslateTransform(0, bob)

        ' Pack and body.
        FillBlock(canvas, Outline, 9, 19, 10, 14)
        FillBlock(canvas, UniformDark, 10, 20, 7, 11)
        FillBlock(canvas, Uniform, 11, 21, 4, 3)

        ' Torso, shoulders, and belt.
        FillShape(canvas, Outline,
            New Point(16, 16), New Point(24, 17), New Point(29, 25),
            New Point(26, 35), New Point(15, 35), New Point(13, 25))
        FillShape(canvas, Uniform,
            New Point(16, 20), New Point(24, 19), New Point(27, 25),
            New Point(25, 33), New Point(17, 33), New Point(15, 25))
        FillBlock(canvas, UniformLight, 17, 22, 6, 3)
        FillBlock(canvas, UniformDark, 16, 29, 9, 3)

        ' faceColor tints the gripping hand, so sets 5 and 6 get hands matching their leaders.
        Dim faceColor As Color = Skin
        If heads Is Nothing Then
            FillShape(canvas, Outline,
                New Point(15, 10), New Point(18, 7), New Point(25, 7),
                New Point(28, 10), New Point(28, 17), New Point(25, 21),
                New Point(17, 19))
            FillBlock(canvas, Skin, 21, 13, 6, 5)
            FillBlock(canvas, Outline, 25, 13, 2, 1)
            FillBlock(canvas, Uniform, 17, 9, 9, 4)
            FillBlock(canvas, UniformLight, 19, 8, 5, 2)
            FillBlock(canvas, UniformDark, 16, 12, 13, 2)
        Else
            ' The head image is read as four columns of square cells. Set 5 uses column 1 of
            ' row 0, drawn at (13, 1).
            Dim faceColumn As Integer = setId - 4
            DrawLeaderHead(canvas, heads, faceColumn, 0, 13, 1)
            FillBlock(canvas, Color.Goldenrod, 15, 21, 4, 2)
            If setId = 5 Then faceColor = Color.FromArgb(137, 79, 49)
            If setId = 6 Then faceColor = Color.FromArgb(191, 136, 82)
        End If

        ' Right hand, long weapon, and firing stance.
        FillBlock(canvas, Outline, 23 + kick, 22, 12, 6)
        FillBlock(canvas, UniformDark, 24 + kick, 23, 9, 2)
        FillBlock(canvas, Outline, 30 + kick, 27, 5, 5)
        FillBlock(canvas, Steel, 31 + kick, 28, 3, 3)
        FillBlock(canvas, Outline, 34 + kick, 23, 8, 3)
        FillBlock(canvas, Steel, 34 + kick, 22, 7, 2)
        FillBlock(canvas, faceColor, 27 + kick, 25, 3, 3)
        ' Frame 0 of Attack shows no flash. The flame starts at the recoiled muzzle: on frame
        ' 1, kick -3 puts it at x 38.
        If animation = UnitSpriteAnimation.Attack AndAlso frame > 0 Then
            DrawMuzzleFlash(canvas, 41 + kick, frame)
        End If
    End Sub
    ''' <summary>
    ''' Draws a flame pointing right from x = muzzle around y 24: an orange diamond with a
    ''' yellow core. Frame 1 gives the big burst, 8 long and 5 high, spanning y 19 to 29. Every
    ''' other frame gives a smaller 5 by 3 flame.
    ''' </summary>
    Private Shared Sub DrawMuzzleFlash(
                                      canvas As Graphics,
                                      muzzle As Integer,
                                      frame As Integer)
        Dim flameLength As Integer = If(frame = 1, 8, 5)
        Dim flameHeight As Integer = If(frame = 1, 5, 3)
        FillShape(canvas, Color.FromArgb(233, 127, 51),
            New Point(muzzle, 23), New Point(muzzle + 3, 24 - flameHeight),
            New Point(muzzle + flameLength, 23), New Point(muzzle + 3, 24 + flameHeight),
            New Point(muzzle, 25))
        ' The core is two pixels shorter than the flame, so the orange tip shows past it.
        FillBlock(canvas, Color.FromArgb(255, 235, 139), muzzle, 23,
                  flameLength - 2, 2)
    End Sub
    ''' <summary>
    ''' Draws one dog frame: four legs planted on the ground, then tail and body raised by bob,
    ''' then the head moved by lunge and opened by jaw. The coat colours come from HoundColors
    ''' for the set.
    ''' </summary>
    Private Shared Sub DrawDog(
                              canvas As Graphics,
                              animation As UnitSpriteAnimation,
                              frame As Integer,
                              setId As Integer,
                              heads As Bitmap)
        ' The four coat colours are unpacked into locals so the leg and body calls below stay
        ' short.
        Dim coats As (Main As Color, Far As Color, Legs As Color, Trim As Color) =
            HoundColors(setId)
        Dim baseColor As Color = coats.Main
        Dim farColor As Color = coats.Far
        Dim legColor As Color = coats.Legs
        Dim stripeColor As Color = coats.Trim
        Dim bob As Integer = UnitArt.IdleBob(frame)
        Dim stride As Integer = 0
        Dim lunge As Integer = 0
        Dim jaw As Integer = 0

        ' March uses the run cycle for the legs. Attack uses the lunge both for the legs and
        ' for the head shift, so the dog springs forward as a whole.
        If animation = UnitSpriteAnimation.Movement Then
            bob = UnitArt.MarchBob(frame)
            stride = RunStride(frame)
        ElseIf animation = UnitSpriteAnimation.Attack Then
            lunge = UnitArt.Lunge(frame)
            jaw = Bite(frame)
            stride = UnitArt.Lunge(frame)
        End If

        ' Four legs working on a diagonal gait.
        DrawLeg(canvas, legColor, New Point(13, 30 + bob),
            New Point(11 - stride \ 2, 37), New Point(10 - stride, 42), 4)
        DrawLeg(canvas, legColor, New Point(28, 29 + bob),
            New Point(27 + stride \ 2, 36), New Point(26 + stride, 42), 4)
        DrawLeg(canvas, farColor, New Point(17, 32 + bob),
            New Point(17 + stride \ 2, 39), New Point(16 + stride, 44), 5)
        DrawLeg(canvas, baseColor, New Point(32, 31 + bob),
            New Point(32 - stride \ 2, 38), New Point(33 - stride, 44), 5)
        ' Claws track the two legs whose feet are at y 44, one moving by +stride and one by
        ' -stride.
        FillBlock(canvas, Claw, 17 + stride, 44, 2, 1)
        FillBlock(canvas, Claw, 34 - stride, 44, 2, 1)
        ' Tail, body and head are raised by bob. The leg hips already include bob, so they
        ' stay attached.
        canvas.TranslateTransform(0, bob)

        ' Tail and body.
        Dim tailY As Integer = 29 + TailLift(frame)
        ' tailY moves only the tail's tip points, so the tail swings around its root.
        FillShape(canvas, Outline,
            New Point(2, tailY), New Point(9, 27), New Point(15, 27),
            New Point(17, 34), New Point(8, 32))
        FillShape(canvas, baseColor,
            New Point(4, tailY), New Point(10, 28), New Point(17, 29),
            New Point(15, 32), New Point(9, 31))
        FillShape(canvas, Outline,
            New Point(10, 30), New Point(14, 25), New Point(20, 22),
            New Point(29, 23), New Point(36, 28), New Point(36, 34),
            New Point(27, 37), New Point(17, 37), New Point(11, 35))
        FillShape(canvas, baseColor,
            New Point(12, 30), New Point(17, 25), New Point(22, 24),
            New Point(29, 25), New Point(34, 29), New Point(34, 33),
            New Point(26, 35), New Point(17, 35), New Point(12, 33))
        FillShape(canvas, farColor,
            New Point(15, 28), New Point(21, 24), New Point(29, 25),
            New Point(31, 28), New Point(18, 29))
        FillBlock(canvas, stripeColor, 18, 27, 2, 6)
        FillBlock(canvas, stripeColor, 23, 26, 2, 6)
        FillBlock(canvas, stripeColor, 27, 27, 2, 5)
        ' This lunge translation is added on top of the bob, so only the head is pushed
        ' forward.
        canvas.TranslateTransform(lunge, 0)
        DrawDogHead(canvas, setId, heads, jaw)
    End Sub

    ''' <summary>
    ''' Draws a dog head. With a head image, it copies a leader face from column setId - 7,
    ''' using row 2 when jawDrop is 2 or more and row 1 otherwise, and draws nothing else.
    ''' Without an image, it draws the lizard head and lowers the jaw points by jawDrop.
    ''' </summary>
    Private Shared Sub DrawDogHead(
                                  canvas As Graphics,
                                  setId As Integer,
                                  heads As Bitmap,
                                  jawDrop As Integer)
        If heads IsNot Nothing Then
            ' With Bite's values, attack frames 1 and 2 show the open-mouth row 2, and frames
            ' 0 and 3, like non-attack frames with jaw 0, show row 1.
            Dim jawStep As Integer = If(jawDrop >= 2, 2, 1)
            ' Dog faces sit at (23, 14), lower and further right than the soldier's face at
            ' (13, 1), to meet the dog's neck.
            DrawLeaderHead(canvas, heads, setId - 7, jawStep, 23, 14)
            Return
        End If
        ' Only the two lower-jaw points and the jaw block below follow jawDrop. The skull and
        ' eye stay fixed.
        FillShape(canvas, Outline,
                New Point(27, 27), New Point(29, 20), New Point(33, 21),
                New Point(36, 23), New Point(42, 24), New Point(42, 29),
                New Point(39, 31 + jawDrop), New Point(34, 32), New Point(28, 33))
        FillShape(canvas, Scales,
                New Point(29, 25), New Point(31, 22), New Point(36, 24),
                New Point(41, 25), New Point(41, 28), New Point(32, 29),
                New Point(29, 31))
        FillBlock(canvas, ScalesDark, 36, 30 + jawDrop, 4, 2)
        FillBlock(canvas, Claw, 37, 29, 1, 2)
        FillBlock(canvas, Claw, 40, 28, 1, 2)
        FillBlock(canvas, Outline, 40, 25, 1, 1)
        FillBlock(canvas, Outline, 32, 23, 3, 3)
        FillBlock(canvas, Color.FromArgb(252, 180, 73), 32, 24, 2, 1)
    End Sub
    ''' <summary>
    ''' Builds one still image of a dog rearing up and howling, with the same coat colours and
    ''' head as the set's sheets. The head is drawn under a rotation, using the drawn lizard
    ''' head for set 1 and a leader face loaded from the resources for any other set.
    ''' </summary>
    Friend Shared Function CreateHowlingDog(setId As Integer) As Bitmap
        Dim coats = HoundColors(setId)
        Dim result As New Bitmap(
            FrameSize.Width,
            FrameSize.Height,
            Imaging.PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(result)
            g.SmoothingMode = Drawing2D.SmoothingMode.None
            ' These two settings only matter here, where the head may be a rotated image. They
            ' keep its pixels sharp instead of blurred.
            g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half

            ' Tail first, then the upright body over it, then legs and feet on top.
            FillShape(g, Outline,
                New Point(1, 35), New Point(12, 38), New Point(20, 34),
                New Point(22, 42), New Point(11, 43), New Point(4, 41))
            FillShape(g, coats.Main,
                New Point(4, 38), New Point(13, 40), New Point(19, 36),
                New Point(19, 40), New Point(10, 41))
            FillShape(g, Outline,
                New Point(11, 37), New Point(16, 29), New Point(22, 22),
                New Point(26, 16), New Point(34, 19), New Point(32, 30),
                New Point(25, 41), New Point(15, 43), New Point(10, 41))
            FillShape(g, coats.Main,
                New Point(13, 37), New Point(21, 26), New Point(27, 18),
                New Point(32, 21), New Point(30, 30), New Point(24, 39),
                New Point(15, 41))
            DrawLeg(g, coats.Legs,
                New Point(28, 26), New Point(29, 32), New Point(29, 42), 3)
            DrawLeg(g, coats.Far,
                New Point(31, 26), New Point(32, 34), New Point(33, 43), 3)
            DrawLeg(g, coats.Trim,
                New Point(16, 35), New Point(21, 37), New Point(17, 41), 5)
            FillBlock(g, coats.Far, 16, 41, 9, 3)
            FillBlock(g, Claw, 33, 43, 4, 2)
            ' Read from last to first, these calls map a head point (30, 29) to (28, 22) and
            ' turn the head 51 degrees counter-clockwise on screen. The neck stays on the body
            ' while the muzzle points up.
            g.TranslateTransform(28, 22)
            g.RotateTransform(-51)
            g.TranslateTransform(-30, -29)
            ' Set 1 uses the drawn lizard head. Both paths pass a jaw of 3, which gives the
            ' widest drawn jaw and, with a head image, row 2.
            If setId = 1 Then
                DrawDogHead(g, setId, Nothing, 3)
            Else
                ' The stream and the bitmap built from it are released together once the head
                ' has been drawn.
                Using leaderHeads As IO.Stream =
                    GetType(UnitSpriteBuilder).Assembly.GetManifestResourceStream(
                        "UnitSprites.LeaderHeads.png"),
                    heads As New Bitmap(leaderHeads)
                    DrawDogHead(g, setId, heads, 3)
                End Using
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns main, far-side, leg and trim colours for a dog set. Sets 7 to 10 have their own
    ''' coats, and every other id, including set 1, gets the lizard-dog scale palette.
    ''' </summary>
    Private Shared Function HoundColors(
            setId As Integer) _
        As (Main As Color, Far As Color, Legs As Color, Trim As Color)
        Dim main, far, legs, trim As Color
        Select Case setId
            Case 7
                main = Color.FromArgb(117, 139, 55)
                far = Color.FromArgb(210, 188, 75)
                legs = Color.FromArgb(58, 75, 41)
                trim = Color.OliveDrab
            Case 8
                main = Color.FromArgb(125, 107, 60)
                far = Color.FromArgb(165, 146, 84)
                legs = Color.FromArgb(64, 55, 36)
                trim = Color.FromArgb(81, 75, 42)
            Case 9
                main = Color.FromArgb(119, 130, 110)
                far = Color.FromArgb(167, 173, 142)
                legs = Color.FromArgb(66, 75, 71)
                trim = Color.FromArgb(81, 91, 83)
            Case 10
                main = Color.FromArgb(184, 116, 49)
                far = Color.FromArgb(230, 161, 75)
                legs = Color.FromArgb(103, 66, 42)
                trim = Color.SaddleBrown
            ' The fallback applies to any id not listed, so unknown ids still draw with a full
            ' palette.
            Case Else
                main = Scales
                far = ScalesLight
                legs = ScalesDark
                trim = DogStripe
        End Select
        Return (main, far, legs, trim)
    End Function
    ''' <summary>
    ''' Copies one square face cell from the head image to (x, y) at its original size. The cell
    ''' side is a quarter of the image width, and column and row pick the cell.
    ''' </summary>
    Private Shared Sub DrawLeaderHead(
                                     canvas As Graphics,
                                     heads As Bitmap,
                                     column As Integer,
                                     row As Integer,
                                     x As Integer,
                                     y As Integer)
        ' The image is assumed to be four cells wide. For example, a 64-pixel-wide image gives
        ' 16-pixel cells, and column 2, row 1 starts at (32, 16).
        Dim cell As Integer = heads.Width \ 4
        ' Source and destination rectangles are the same size, so no scaling happens and the
        ' pixel art keeps its cell size.
        canvas.DrawImage(
            heads,
            New Rectangle(x, y, cell, cell),
            New Rectangle(column * cell, row * cell, cell, cell),
            GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' Draws a bent limb as a two-segment line from hip to knee to foot. An outline pen 2
    ''' pixels wider is drawn first and the tint pen over it, which leaves a one-pixel dark
    ''' border on each side.
    ''' </summary>
    Private Shared Sub DrawLeg(
                              canvas As Graphics,
                              tint As Color,
                              hip As Point,
                              knee As Point,
                              foot As Point,
                              width As Integer)
        Dim path As Point() = {hip, knee, foot}
        ' Both pens are released when the Using block ends, even if drawing throws.
        Using border As New Pen(Outline, width + 2),
            line As New Pen(tint, width)
            canvas.DrawLines(border, path)
            canvas.DrawLines(line, path)
        End Using
    End Sub

    ''' <summary>
    ''' Fills a polygon through the given points in the tint colour. A new brush is created and
    ''' released on every call.
    ''' </summary>
    Private Shared Sub FillShape(
                                canvas As Graphics,
                                tint As Color,
                                ParamArray vertices As Point())
        Using brush As New SolidBrush(tint)
            canvas.FillPolygon(brush, vertices)
        End Using
    End Sub
    ''' <summary>
    ''' Fills an axis-aligned width by height block at (x, y) in the tint colour, under whatever
    ''' transform the canvas holds. A new brush is made and released for each block.
    ''' </summary>
    Private Shared Sub FillBlock(
                                canvas As Graphics,
                                tint As Color,
                                x As Integer,
                                y As Integer,
                                width As Integer,
                                height As Integer)
        Using brush As New SolidBrush(tint)
            canvas.FillRectangle(brush, x, y, width, height)
        End Using
    End Sub
End Class
