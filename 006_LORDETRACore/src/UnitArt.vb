' Maps a unit's sprite set, pose, frame and facing to a sprite-bank identifier, and supplies
' per-frame bob and reach offsets, eye points and a deck rectangle for ship passengers.
' GetFacingSpriteId sends sets 12 and above to HippoFrame. For lower sets it uses GetSpriteId when
' facing right, GetLeftFacingAttackSpriteId for a left attack, and otherwise the monstrosaurus
' layout or the mirrored idle-and-move layout. Each layout packs set, pose, frame and facing into
' its own numeric band: ids 12 to 75 and even negatives for original frames, and bands starting at
' multiples of 1048576 for the rest, all of which IsUnitSpriteId recognizes. SpriteSetForLeader,
' BaseSpriteSetId and the Is tests compare set numbers against contiguous ranges, so the numeric
' order of the set constants is part of the rules.
Imports System.Drawing

''' <summary>
''' Identifies frames from the original unit sprite bank and from the migrated
''' expansion bank.
''' </summary>
Public Module UnitArt

    ''' <summary>First implemented settlement unit frame in the expanded sprite bank.</summary>
    Public Const FirstSettlementSpriteId As Integer = 176

    ''' <summary>Last implemented settlement unit frame in the expanded sprite bank.</summary>
    Public Const LastSettlementSpriteId As Integer = 191

    ''' <summary>First Cityscape Pictures frame, the junior general monocle logo.</summary>
    Public Const JuniorGeneralLogo As Integer = 192

    ''' <summary>First frame of the arid battlefield sprite set.</summary>
    Public Const PlainsBattlefield As Integer = 193

    ''' <summary>First frame of the woodland battlefield sprite set.</summary>
    Public Const ForestBattlefield As Integer = 194

    ''' <summary>First frame of the ruined battlefield sprite set.</summary>
    Public Const CrushedBattlefield As Integer = 195

    ''' <summary>First frame of the limestone battlefield sprite set.</summary>
    Public Const BeachBattlefield As Integer = 196

    ''' <summary>First frame of the sea battlefield sprite set.</summary>
    Public Const SeaBattlefield As Integer = 197

    ''' <summary>Low masonry defense over the gap between a held building and the left map edge.</summary>
    Public Const SandbagCover As Integer = 198

    ''' <summary>Cityscape Pictures frame shared by ordinary and first-load intro title animations.</summary>
    Public Const MonstrousNewWorldLogo As Integer = 199

    ''' <summary>First frame of the dawn marching-on scene.</summary>
    Public Const IntroDawn As Integer = 204

    ''' <summary>First frame of the day marching-on scene.</summary>
    Public Const IntroDay As Integer = 205

    ''' <summary>First frame of the night marching-on scene.</summary>
    Public Const IntroNight As Integer = 206

    ''' <summary>First frame of the sun in the marching-on scene.</summary>
    Public Const IntroSun As Integer = 207

    ''' <summary>First frame of the self-watching sun in the first-load intro.</summary>
    Public Const IntroSunBlink As Integer = 208

    ''' <summary>First frame of the moon in the marching-on scene.</summary>
    Public Const IntroMoon As Integer = 209

    ''' <summary>First frame of the long slow cloud.</summary>
    Public Const IntroCloud1 As Integer = 210

    ''' <summary>First frame of the long quick cloud.</summary>
    Public Const IntroCloud2 As Integer = 211

    ''' <summary>First frame of the short slow cloud.</summary>
    Public Const IntroCloud3 As Integer = 212

    ''' <summary>First frame of the short quick cloud.</summary>
    Public Const IntroCloud4 As Integer = 213

    ''' <summary>First frame of the centaur introducing himself in the first-load intro.</summary>
    Public Const IntroSalute As Integer = 214

    ''' <summary>First frame of his speech bubble in the first-load intro.</summary>
    Public Const IntroSpeech As Integer = 215

    ''' <summary>First frame of the intro title's name hitting the ground.</summary>
    Public Const IntroBang As Integer = 216

    ''' <summary>First frame of the title's burst of light.</summary>
    Public Const IntroRays As Integer = 217

    ''' <summary>First frame of the title's receding light.</summary>
    Public Const IntroRaysFading As Integer = 218

    ''' <summary>First frame of the Azure harbor scene.</summary>
    Public Const AzureHarbour As Integer = 219

    ''' <summary>First frame of the Azure mill scene.</summary>
    Public Const AzureMillers As Integer = 220

    ''' <summary>First frame of the Azure dock-crew scene.</summary>
    Public Const AzureDockCrew As Integer = 221

    ''' <summary>First arrangement frame of the settlement village.</summary>
    Public Const VillageSpriteId As Integer = 120

    ''' <summary>First front layer of a settlement village.</summary>
    Public Const VillageFrontSpriteId As Integer = 121

    ''' <summary>First howling-dog marching-song frame.</summary>
    Public Const FirstHowlingDogSpriteId As Integer = 122

    ''' <summary>First front layer of a held defensive structure.</summary>
    Public Const BaseFrontSpriteId As Integer = 117

    ''' <summary>First unit-occupying treasure chest.</summary>
    Public Const ChestSpriteId As Integer = 118

    ''' <summary>First coin frame scattered from a destroyed chest.</summary>
    Public Const CoinSpriteId As Integer = 119

    ''' <summary>First broad rubble profile of a destroyed defensive structure.</summary>
    Public Const BaseBuildingSpriteId As Integer = 114

    ''' <summary>First deep-green chimera material laid over a battlefield.</summary>
    Public Const MirageSpriteId As Integer = 115

    ''' <summary>First victory spotlight frame laid over a battlefield.</summary>
    Public Const VictoryGuardSpriteId As Integer = 116

    ''' <summary>First dark grass moist field.</summary>
    Public Const CoastalFieldSpriteId As Integer = 113

    ''' <summary>First island ground meeting the surrounding sea.</summary>
    Public Const IslandShoreSpriteId As Integer = 112

    ''' <summary>Original idle, moving, and attacking infantry frames.</summary>
    Public Const InfantrySpriteSetId As Integer = 0

    ''' <summary>Original idle, moving, and attacking lizardous dog frames.</summary>
    Public Const LizardousDogSpriteSetId As Integer = 1

    ''' <summary>Original idle, moving, and attacking truck frames.</summary>
    Public Const TruckSpriteSetId As Integer = 2

    ''' <summary>Original idle, moving, and attacking monstrous condor frames.</summary>
    Public Const MonstrousCondorSpriteSetId As Integer = 3

    ''' <summary>Number of visually distinct original base sprite families.</summary>
    Public Const BaseSpriteSetCount As Integer = 4

    ''' <summary>Highest original base sprite set.</summary>
    Public Const MaxSpriteSetId As Integer = 4

    ''' <summary>Original sea-cow base sprite set.</summary>
    Public Const BobSpriteSetId As Integer = 5

    ''' <summary>Original sword-saucer base sprite set.</summary>
    Public Const KarimSpriteSetId As Integer = 6

    ''' <summary>Original tumbleweed base sprite set.</summary>
    Public Const TarzanSpriteSetId As Integer = 7

    ''' <summary>Original mammoth puller base sprite set.</summary>
    Public Const BrutusSpriteSetId As Integer = 8

    ''' <summary>Original spinning top base sprite set.</summary>
    Public Const CronosSpriteSetId As Integer = 9

    ''' <summary>Original turtle tank base sprite set.</summary>
    Public Const RexSpriteSetId As Integer = 10

    ''' <summary>Index of the monstrosaurus sprite base.</summary>
    Public Const MonstrosaurusSpriteSetId As Integer = 11

    ''' <summary>Original chariot rider sprite base.</summary>
    Public Const HippoSpriteSetId As Integer = 12

    ''' <summary>Original rocket rider sprite base.</summary>
    Public Const CharSpriteSetId As Integer = 13

    ''' <summary>Original sword rider sprite base.</summary>
    Public Const LiziSpriteSetId As Integer = 14

    ''' <summary>Original potion rider sprite base.</summary>
    Public Const ArlieSpriteSetId As Integer = 15

    ''' <summary>Original monstrous rocky sprite set.</summary>
    Public Const MegaRockySpriteSetId As Integer = 16

    ''' <summary>Expanded settlement infantry sprite set.</summary>
    Public Const RiveterSet As Integer = 17

    ''' <summary>Expanded settlement support-machine sprite set.</summary>
    Public Const DynamoSet As Integer = 18

    ''' <summary>Expanded settlement anti-monstrosaurus sprite set.</summary>
    Public Const CoilGunSet As Integer = 19

    ''' <summary>Expanded settlement support-machine leader sprite set.</summary>
    Public Const ForemanSet As Integer = 20

    ''' <summary>Telescope mounted on the monstrous rocky stand.</summary>
    Public Const HertzSet As Integer = 21

    ''' <summary>First expanded headquarters landing-craft sprite set.</summary>
    Public Const LandingCraftSet As Integer = 22

    ''' <summary>Expanded headquarters patrol-cutter sprite set.</summary>
    Public Const PatrolCutterSet As Integer = 23

    ''' <summary>Expanded headquarters raft-turtle sprite set.</summary>
    Public Const RaftTurtleSet As Integer = 24

    ''' <summary>Expanded headquarters reptiloid-orca sprite set.</summary>
    Public Const ReptiloidOrcaSet As Integer = 25

    ''' <summary>Expanded headquarters reed-barge sprite set.</summary>
    Public Const ReedBargeSet As Integer = 26

    ''' <summary>Expanded headquarters tusk-ram sprite set.</summary>
    Public Const TuskRamSet As Integer = 27

    ''' <summary>Expanded headquarters gear-ferry sprite set.</summary>
    Public Const GearFerrySet As Integer = 28

    ''' <summary>Final expanded headquarters arc-monitor sprite set.</summary>
    Public Const ArcMonitorSet As Integer = 29

    ''' <summary>Number of distinct expanded unit sprite sets.</summary>
    Public Const SpriteSetCount As Integer = 30

    ''' <summary>Neutral hippo regime.</summary>
    Public Const HippoRegimeId As Integer = 3

    ''' <summary>Marching-on camp image of the hippo team owning the first battle.</summary>
    Public Const HippoBaseSprite As Integer = 200

    ''' <summary>Marching-on camp image of the Monstrous Union marching to take a regime.</summary>
    Public Const UnionBaseSprite As Integer = 202

    ''' <summary>Idle, moving, and attacking frames stored in one original frame block.</summary>
    Public Const AnimationCount As Integer = 3

    ''' <summary>Animation frames stored for each unit pose.</summary>
    Public Const FrameCount As Integer = 4

    ''' <summary>Logical width of one original sprite.</summary>
    Public Const SpriteWidth As Integer = 48

    ''' <summary>Logical height of one original sprite.</summary>
    Public Const SpriteHeight As Integer = 48

    ''' <summary>First frame of the original sprite bank.</summary>
    Public Const FirstSpriteId As Integer = 12

    ''' <summary>Original sprite frames, at 0° and mirrored at 90°.</summary>
    Public Const SourceSpriteCount As Integer = 360

    ''' <summary>Sprite frames at 0°, mirrored at 90°, and emphasized at 270°.</summary>
    Public Const SpriteCount As Integer = 720

    ''' <summary>Last original sprite, and the first F2 portrait frame.</summary>
    Public Const LastSpriteId As Integer = 75

    ''' <summary>First F2 portrait frame still carried by the unit bank.</summary>
    Public Const FirstPortraitSpriteId As Integer = 76

    ''' <summary>First commanding-leader portrait.</summary>
    Public Const FirstLeaderPortraitId As Integer = 80

    ''' <summary>First idle, moving, and attacking leader frame.</summary>
    Private Const FirstLeaderFrameId As Integer = 1048576

    ''' <summary>Number of sprite sets with original expanded frames.</summary>
    Private Const OriginalSetCount As Integer = 11

    ''' <summary>First monstrosaurus frame in the expanded frame bank.</summary>
    Private Const FirstMonstrosaurusFrameId As Integer = 268435456

    ''' <summary>First distinctive mirrored idle and moving frame.</summary>
    Private Const FirstMirroredIdleMoveId As Integer = 536870912

    ''' <summary>Past the assigned sets and still below attacking leaders.</summary>
    Private Const PastLeaderFrameIds As Integer = 1073741824

    ''' <summary>Team color used by the chimera field engine and hippo headquarters.</summary>
    Public ReadOnly HippoColor As Color = Color.FromArgb(246, 207, 65)

    ''' <summary>Vertical animal bob through the four idle frames.</summary>
    Private ReadOnly idleOffsets As Integer() = {0, -1, -2, 1}

    ''' <summary>Vertical animal bob through the four movement frames.</summary>
    Private ReadOnly marchOffsets As Integer() = {0, -2, -1, -3}

    ''' <summary>Forward displacement through the four bite frames.</summary>
    Private ReadOnly biteReach As Integer() = {0, 2, 5, 1}

    ''' <summary>Talon forward displacement through the four attack frames.</summary>
    Private ReadOnly talonReach As Integer() = {0, 2, 4, 1}

    ''' <summary>Left-facing eye center, ordered by idle, move, and attack frames.</summary>
    Private ReadOnly eyePositions As New Dictionary(Of Integer, (Integer, Integer)()) From {
            {1, {(32, 26), (31, 26), (30, 26), (31, 26), (32, 27),
                 (31, 26), (31, 27), (32, 26), (32, 26), (31, 26),
                 (32, 26), (31, 26)}},
            {7, {(32, 25), (32, 26), (32, 25), (32, 26), (33, 24),
                 (32, 24), (32, 25), (32, 24), (33, 24), (32, 24),
                 (33, 23), (32, 25)}},
            {8, {(31, 25), (30, 23), (30, 25), (30, 25), (31, 24),
                 (31, 24), (30, 24), (31, 23), (31, 24), (31, 24),
                 (31, 24), (31, 25)}},
            {9, {(33, 26), (32, 26), (31, 26), (32, 26), (32, 26),
                 (32, 26), (31, 25), (32, 25), (32, 26), (32, 26),
                 (32, 25), (32, 26)}},
            {10, {(32, 23), (32, 23), (32, 23), (32, 24), (32, 24),
                  (32, 24), (32, 23), (33, 23), (33, 24), (33, 23),
                  (33, 22), (33, 25)}},
            {3, {(33, 21), (34, 22), (32, 20), (32, 22), (31, 21), (30, 22),
                 (30, 21), (32, 23), (31, 21), (31, 22), (32, 22), (31, 22)}},
            {11, {(32, 16), (32, 16), (32, 16), (32, 16), (32, 17),
                  (32, 17), (32, 17), (32, 17), (31, 16), (32, 16),
                  (32, 16), (32, 16)}},
            {12, {(32, 25), (32, 25), (32, 26), (32, 25), (32, 26),
                  (33, 26), (32, 26), (33, 26), (32, 25), (33, 26),
                  (33, 26), (32, 26)}},
            {13, {(31, 24), (31, 24), (31, 24), (32, 24), (30, 26),
                  (31, 26), (31, 26), (31, 26), (30, 25), (31, 25),
                  (31, 25), (31, 25)}},
            {14, {(31, 24), (31, 24), (31, 24), (31, 24), (31, 25),
                  (30, 25), (30, 25), (30, 26), (31, 24), (30, 25),
                  (31, 25), (31, 25)}},
            {15, {(31, 24), (30, 24), (31, 24), (32, 24), (31, 25),
                  (30, 24), (30, 25), (31, 25), (32, 24), (31, 24),
                  (31, 24), (32, 24)}},
            {16, {(32, 26), (33, 26), (33, 26), (32, 27), (32, 27),
                  (33, 27), (32, 27), (32, 27), (31, 26), (32, 26),
                  (32, 26), (33, 26)}},
{24, {(36, 24), (36, 24), (36, 24), (36, 24), (36, 23),
                  (36, 24), (36, 24), (36, 24), (36, 24), (36, 24),
                  (35, 24), (35, 24)}},
            {25, {(32, 25), (31, 25), (31, 25), (32, 25), (32, 26),
                  (31, 26), (30, 26), (32, 26), (32, 26), (31, 26),
                  (31, 26), (31, 26)}},
            {27, {(32, 24), (32, 24), (32, 24), (32, 24), (32, 25), (32, 25),
                  (32, 25), (32, 25), (33, 24), (33, 24),
                  (32, 24), (32, 24)}}}

    ''' <summary>Measures the passenger and winch belt relative to a local hull.</summary>
    Public Function DeckPassengerBounds(hull As Rectangle, hullSet As Integer,
                                        left As Boolean) As Rectangle
        ' The passenger square's side is 48% of hull width, with a minimum of 2, and CInt rounds
        ' half to even. Worked example: a 48x48 hull at the origin, not a raft turtle, facing
        ' right, gets side CInt(23.04) = 23.
        Dim diameter As Integer = Math.Max(2,
                                           CInt(hull.Width * 0.48))
        ' Raft turtles put the deck line at 46% of hull height and all other hulls at 54%; this
        ' value only shifts the square vertically.
        Dim deckRatio As Double =
            If(hullSet = RaftTurtleSet, 0.46, 0.54)
        ' Facing left puts the center at 43% of width and facing right at 57%, mirroring about the
        ' hull's middle. For the 48-wide example this gives CInt(27.36) = 27 facing right and
        ' CInt(20.64) = 21 facing left.
        Dim centerX As Integer =
            hull.X + CInt(hull.Width * If(left, 0.43, 0.57))
        ' The square is centered on centerX and raised so that 81% of its side lies above the deck
        ' line and 19% below it. The example gives y = CInt(25.92 - 18.63) = 7 and the rectangle
        ' (16, 7, 23, 23), or x = 10 when facing left.
        Return New Rectangle(centerX - diameter \ 2,
                             hull.Y + CInt(deckRatio * hull.Height -
                                           diameter * 0.81),
                             diameter, diameter)
    End Function

    ''' <summary>Identifies the watercraft sprite bases.</summary>
    Public Function IsNaval(setId As Integer) As Boolean
        ' Watercraft are the eight contiguous sets from 22 (LandingCraftSet) to 29 (ArcMonitorSet)
        ' inclusive. HippoFrame's naval band uses the same range, taking its count of eight hulls
        ' per frame from these two constants.
        Return setId >= LandingCraftSet AndAlso setId <= ArcMonitorSet
    End Function

    ''' <summary>Identifies the amphibious hull base and all deployed cargo paths.</summary>
    Public Function IsCargoShip(setId As Integer) As Boolean
        ' Cargo ships are the naval sets at an even offset from LandingCraftSet: 22, 24, 26 and
        ' 28, which are LandingCraftSet, RaftTurtleSet, ReedBargeSet and GearFerrySet.
        Return IsNaval(setId) AndAlso
            (setId - LandingCraftSet) Mod 2 = 0
    End Function

    ''' <summary>Identifies the engine-design machine sprite families.</summary>
    Public Function IsMachine(setId As Integer) As Boolean
        ' Machine families are sets 17 to 21, RiveterSet through HertzSet, so ForemanSet and
        ' HertzSet count as machines along with the bases they map to.
        Return setId >= RiveterSet AndAlso setId <= HertzSet
    End Function

    ''' <summary>Identifies the drawn mammals mounting machine bases.</summary>
    Public Function IsRider(setId As Integer) As Boolean
        ' Riders are sets 13 to 15 (CharSpriteSetId to ArlieSpriteSetId). HippoSpriteSetId, 12, is
        ' their shared base but is not itself a rider.
        Return setId >= CharSpriteSetId AndAlso setId <= ArlieSpriteSetId
    End Function

    ''' <summary>Identifies the sapient leaders and riders who carry infantry weapons.</summary>
    Public Function CarriesRifle(setId As Integer) As Boolean
        ' BaseSpriteSetId reduces sets 4 to 6 to the infantry base, so the rifle carriers are sets
        ' 0, 4, 5 and 6 plus the riders.
        Dim baseId As Integer = BaseSpriteSetId(setId)
        ' Riders need their own test because BaseSpriteSetId maps them to 12, not to the infantry
        ' base.
        Return baseId = InfantrySpriteSetId OrElse IsRider(setId)
    End Function

    ''' <summary>Selects the idle vertical bob of an animal frame.</summary>
    Public Function IdleBob(frame As Integer) As Integer
        ' Mod keeps the frame inside the four-entry table, so frame 6 reads index 2 and bobs by
        ' -2. A negative frame gives a negative remainder in Visual Basic and raises
        ' IndexOutOfRangeException.
        Return idleOffsets(frame Mod FrameCount)
    End Function

    ''' <summary>Selects the movement vertical bob of an animal frame.</summary>
    Public Function MarchBob(frame As Integer) As Integer
        ' Wraps the frame the same way as IdleBob. Movement frames 0 to 3 give 0, -2, -1 and -3,
        ' so frame 7 gives -3.
        Return marchOffsets(frame Mod FrameCount)
    End Function

    ''' <summary>Measures a live animal's bite advance.</summary>
    Public Function Lunge(frame As Integer) As Integer
        ' The bite advance peaks at 5 on index 2; frame 10 wraps to index 2 and also returns 5.
        Return biteReach(frame Mod FrameCount)
    End Function

    ''' <summary>Measures the reptilian talon reach.</summary>
    Public Function StrikeReach(frame As Integer) As Integer
        ' Works like Lunge but peaks at 4, so frames 1, 2 and 3 give 2, 4 and 1.
        Return talonReach(frame Mod FrameCount)
    End Function

    ''' <summary>Finds the eye atop an animal body.</summary>
    Public Function AnimalEye(setId As Integer, pose As UnitSpriteAnimation,
                              frame As Integer,
                              left As Boolean) As Point?
        ' Sets without an eye table, such as 0, 2, 4, 5 and 6, get Nothing instead of a point.
        Dim eyes As (Integer, Integer)() = Nothing
        If Not eyePositions.TryGetValue(setId, eyes) Then
            Return Nothing
        End If
        ' Each table holds 12 points: four frames for each of the three poses. The index is pose *
        ' 4 plus frame Mod 4, so Movement frame 5 of set 1 reads index 5, which is (31, 26).
        Dim eye As (Integer, Integer) = eyes(CInt(pose) * FrameCount +
            frame Mod FrameCount)
        ' When left is True, x is mirrored across the 48-pixel sprite as 47 - x and y is kept, so
        ' (31, 26) becomes (16, 26). When left is False, the stored point is returned unchanged.
        Return New Point(If(left, SpriteWidth - 1 - eye.Item1, eye.Item1),
                         eye.Item2)
    End Function

    ''' <summary>Groups board and regiment signatures with their species bank.</summary>
    Public Function BaseSpriteSetId(setId As Integer) As Integer
        ' Cases are tried in order and do not overlap. Any set not named here, including 0 to 3,
        ' 11, 12, 16 to 19 and 22 to 29, is its own base.
        Select Case setId
            Case ForemanSet
                Return RiveterSet
            Case HertzSet
                Return DynamoSet
            Case CharSpriteSetId To ArlieSpriteSetId
                Return HippoSpriteSetId
            ' Sets 4 to 6 map to the infantry base and sets 7 to 10 to the lizardous dog base, so
            ' set 9 returns 1.
            Case 4 To 6
                Return InfantrySpriteSetId
            Case 7 To RexSpriteSetId
                Return LizardousDogSpriteSetId
            Case Else
                Return setId
        End Select
    End Function

    ''' <summary>Finds the commanding leader who mounts a base's field sprites.</summary>
    Public Function SpriteSetForLeader(baseSet As Integer,
                                       portraitId As Integer?) As Integer
        ' Subtracting the first portrait number turns a portrait into a candidate set, so portrait
        ' 89 gives 13. With no portrait, the default 0 gives -76, which matches none of the rules
        ' below, so baseSet is returned.
        Dim leaderSet As Integer = portraitId.GetValueOrDefault() -
            FirstPortraitSpriteId
        ' Only the infantry base accepts a rider leader, which comes from portraits 89 to 91 (sets
        ' 13 to 15).
        If baseSet = InfantrySpriteSetId AndAlso IsRider(leaderSet) Then
            Return leaderSet
        End If
        ' Portraits 96 and 97 give ForemanSet and HertzSet, which are accepted only over their
        ' matching machine base, 17 or 18.
        If (leaderSet = ForemanSet OrElse leaderSet = HertzSet) AndAlso
            BaseSpriteSetId(leaderSet) = baseSet Then
            Return leaderSet
        End If
        ' The remaining leaders come from portraits 80 to 86 (sets 4 to 10). Anything else,
        ' including portraits 76 to 79 and a missing portrait, keeps the base set.
        If portraitId Is Nothing OrElse
            portraitId.Value < FirstLeaderPortraitId OrElse
            portraitId.Value > LastSpriteId + OriginalSetCount Then
            Return baseSet
        End If

        leaderSet = portraitId.Value - FirstPortraitSpriteId
        ' A leader is used only if it belongs to this base. With base 1, portrait 84 gives set 8,
        ' whose base is 1, so 8 is returned; portrait 81 gives set 5, whose base is 0, so base 1
        ' is kept.
        Return If(BaseSpriteSetId(leaderSet) = baseSet, leaderSet, baseSet)
    End Function

    ''' <summary>Returns the sprite-bank identifier for one frame.</summary>
    Public Function GetSpriteId(spriteSetId As Integer,
                                animation As UnitSpriteAnimation,
                                frame As Integer) As Integer
        ' Dispatch depends on the set number and on testing in this order: 12 and above use the
        ' expansion banks, 11 the monstrosaurus bank, 4 to 10 the leader bank and 0 to 3 the
        ' original bank. Here FirstSpriteId (12) doubles as the set threshold.
        If spriteSetId >= FirstSpriteId Then
            Return HippoFrame(spriteSetId, animation, frame, False)
        End If

        If spriteSetId = MonstrosaurusSpriteSetId Then
            ' Each frame has six slots: right-facing idle, move and attack at 0 to 2, and
            ' left-facing ones at 3 to 5. So Attack frame 2 is 268435456 + 14.
            Return FirstMonstrosaurusFrameId +
                frame * 6 + animation
        End If

        If spriteSetId >= BaseSpriteSetCount Then
            ' Leader sets 4 to 10 keep their right-facing poses in slots 0 to 2 of LeaderFrame's
            ' four slots per set.
            Return LeaderFrame(spriteSetId, animation, frame)
        End If

        ' Original sets own three consecutive pose blocks. Set 2 Attack frame 1 gives block 8 and
        ' id 12 + 8 * 4 + 1 = 45, and the twelve right-facing blocks fill ids 12 to 59.
        Return OriginalSpriteId(spriteSetId * AnimationCount + animation, frame)
    End Function

    ''' <summary>Finds the attacking frame amplified from a base facing left.</summary>
    Public Function GetLeftFacingAttackSpriteId(spriteSetId As Integer,
                                                frame As Integer) As Integer
        ' Follows the same branch order as GetSpriteId but returns each layout's left-facing
        ' attack slot.
        If spriteSetId >= FirstSpriteId Then
            Return HippoFrame(spriteSetId, UnitSpriteAnimation.Attack, frame,
                              True)
        End If

        If spriteSetId = MonstrosaurusSpriteSetId Then
            ' Slot 5 of the monstrosaurus six-slot frame holds the left-facing attack.
            Return FirstMonstrosaurusFrameId + frame * 6 + 5
        End If

        If spriteSetId >= BaseSpriteSetCount Then
            ' Slot 3, after the three right-facing poses, holds the leader's left-facing attack.
            Return LeaderFrame(spriteSetId, 3,
                               frame)
        End If

        ' Left attacks of sets 0 to 3 use blocks 12 to 15, after all twelve right-facing blocks.
        ' Set 1 frame 2 gives 12 + 13 * 4 + 2 = 66, and set 3 frame 3 gives 75, which is
        ' LastSpriteId.
        Return OriginalSpriteId(FrameCount * AnimationCount + spriteSetId, frame)
    End Function

    ''' <summary>Finds the orientation resource for any field unit pose.</summary>
    Public Function GetFacingSpriteId(
        spriteSetId As Integer, animation As UnitSpriteAnimation,
        frame As Integer, facesLeft As Boolean) As Integer
        ' Expansion sets pass the facing straight into HippoFrame. Lower sets are split below into
        ' right facing, left attack, and left idle or move.
        If spriteSetId >= FirstSpriteId Then
            Return HippoFrame(spriteSetId, animation, frame, facesLeft)
        End If

        If Not facesLeft Then
            Return GetSpriteId(spriteSetId, animation, frame)
        End If

        If animation = UnitSpriteAnimation.Attack Then
            Return GetLeftFacingAttackSpriteId(spriteSetId, frame)
        End If

        ' The monstrosaurus uses slots 3 and 4 for its left idle and left move.
        If spriteSetId = MonstrosaurusSpriteSetId Then
            Return FirstMonstrosaurusFrameId + frame * 6 +
                3 + animation
        End If

        ' Left idle and move for sets 0 to 10 share one mirrored bank, with two slots per set and
        ' eleven sets per frame. Set 4 Movement frame 1 gives (1 * 11 + 4) * 2 + 1 = 31 above
        ' 536870912.
        Return FirstMirroredIdleMoveId +
            (frame * OriginalSetCount + spriteSetId) * 2 +
            animation
    End Function

    ''' <summary>Finds one of the regiment leader's frames.</summary>
    Private Function LeaderFrame(setId As Integer, pose As Integer,
                                 frame As Integer) As Integer
        ' Each frame holds seven leader sets (4 to 10) with four slots each: poses 0 to 2, then
        ' the left attack in slot 3. Set 7 pose 1 frame 2 gives (14 + 3) * 4 + 1 = 69 above
        ' 1048576.
        Return FirstLeaderFrameId + (frame * 7 +
            setId - BaseSpriteSetCount) * FrameCount +
            pose
    End Function

    ''' <summary>Finds the frame of the construction-expansion sprite sets.</summary>
    Private Function HippoFrame(setId As Integer, pose As UnitSpriteAnimation,
                                frame As Integer, left As Boolean) As Integer
        ' The naval band starts at 16 * 1048576, with eight hulls per frame and six slots each;
        ' facing left adds 3. RaftTurtleSet Attack frame 1 facing left gives (8 + 2) * 6 + 2 + 3 =
        ' 65 above the band start.
        If IsNaval(setId) Then
            Return 16 * 1048576 +
                (frame * (ArcMonitorSet - LandingCraftSet + 1) +
                    setId - LandingCraftSet) * 6 +
                pose + If(left, 3, 0)
        End If
        ' This test runs after the naval one, so the band at 32 * 1048576 holds the machine sets
        ' 17 to 21, five per frame with six slots each.
        If setId >= RiveterSet Then
            Return 32 * 1048576 + (frame * 5 + setId - RiveterSet) * 6 +
                pose +
                If(left, 3, 0)
        End If
        ' MegaRocky alone fills the band at 64 * 1048576, with six slots per frame.
        If setId = MegaRockySpriteSetId Then
            Return 64 * 1048576 + frame * 6 +
                pose + If(left, 3, 0)
        End If
        ' Sets 12 to 15 share the band at 128 * 1048576 with a frame stride of 24, four sets
        ' times six slots, so set 14 Idle frame 2 facing right gives 48 + 12 = 60 above the band
        ' start.
        Return 128 * 1048576 +
            frame * 24 +
            (setId - FirstSpriteId) * 6 +
            pose + If(left, 3, 0)
    End Function

    ''' <summary>Finds the original neutral chimera machine frame.</summary>
    Private Function OriginalSpriteId(animationIndex As Integer,
                                      frame As Integer) As Integer
        ' Frames 0 to 3 map into ids 12 to 75 as block * 4 + frame.
        If frame < FrameCount Then
            Return FirstSpriteId + animationIndex * FrameCount + frame
        End If
        ' Frames from 4 onward get even negative ids: 16 blocks per extra frame, two ids apart.
        ' So frame 4 block 0 is -2, and frame 5 block 8 is -2 - 2 * (16 + 8) = -50.
        Return -2 - 2 * ((frame - FrameCount) * 16 + animationIndex)
    End Function

    ''' <summary>Identifies a frame identifier that belongs to a unit sprite.</summary>
    Public Function IsUnitSpriteId(spriteId As Integer) As Boolean
        ' AndAlso binds tighter than OrElse, so three ranges are accepted. These are the original
        ' ids 12 to 75, expanded ids from 1048576 up to but not including 1073741824, and even
        ' negatives from OriginalSpriteId. Odd negatives fail because Visual Basic's Mod gives -1
        ' for them.
        Return spriteId >= 12 AndAlso spriteId <= LastSpriteId OrElse
            (spriteId >= FirstLeaderFrameId AndAlso spriteId < PastLeaderFrameIds) OrElse
            spriteId Mod 2 = 0 AndAlso spriteId < 0
    End Function
End Module
