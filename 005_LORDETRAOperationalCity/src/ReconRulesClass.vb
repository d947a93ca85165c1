' Decides what a unit can see: how far each of its troop types sees by day and by night, how many
' recon points remain at a given distance, and whether those points plus an unbroken line of sight
' reveal units on a target hex. Line of sight is traced in an integer grid where hex centers sit 4
' apart along a row and 3 apart between rows, with odd rows shifted by 2. Each hex is the
' intersection of three bands. The segment between the two eye heights is clipped against each hex
' to find where it meets ground or forest canopy. ForestCoverOnLine uses the same geometry to
' count forest hexes along a line.
Imports System.Drawing
Imports LORDETRA.Terrain

''' <summary>
''' Welche Entdeckungspunkte einer Einheit gelten und wann sie jemanden sieht.
''' </summary>
Public Module ReconRulesClass

    Public Const StandardReconPoints As Integer = 9

    ''' <summary>
    ''' Eye height added above the ground at both ends of a sight line, so two hexes see each other
    ''' across flat open ground.
    ''' </summary>
    Private Const ObservationHeight As Double = 1.0
    ''' <summary>
    ''' Forest raises a hex's obstacle height this far above its ground.
    ''' </summary>
    Private Const ForestCanopyHeight As Double = 2.0

    ''' <summary>
    ''' Returned by GetReconPoints, and written to maxRange, when no troop type contributes.
    ''' </summary>
    Friend Const NoSight As Integer = -1

    ''' <summary>
    ''' Recon points that must remain after distance to see units on open terrain.
    ''' </summary>
    Private Const OpenTerrainUnitThreshold As Integer = 3

    ''' <summary>Im Wald sieht man eine Einheit erst ab 7 Einsatzpunkten.</summary>
    Private Const ForestUnitThreshold As Integer = 7

    ''' <summary>Sichtweite eines Truppentyps, bei <see cref="DayCycle.IsNight">Dunkelheit</see>
    ''' höchstens seine Nachtsichtweite.</summary>
    Friend Function SightRange(game As GameDataClass, type As IndividualTypeClass) As Integer
        ' For example, 9 recon points with a night sight range of 4 give a range of 4 at night.
        If DayCycle.IsNight(game.Phase) Then
            Return Math.Min(type.ReconPoints, type.NightSightRange)
        Else
            Return type.ReconPoints
        End If
    End Function

    ''' <summary>
    ''' Looks at the unit's distinct living troop types. maxRange becomes the largest sight range,
    ''' and the result is the largest ReconPoints of any type whose range covers the distance. Range
    ''' and points are separate: at night, a type with 9 points and range 4 still contributes 9 at
    ''' distance 3.
    ''' </summary>
    Friend Function GetReconPoints(game As GameDataClass, observer As UnitClass,
                                   distance As Integer,
                                   ByRef maxRange As Integer) As Integer

        Dim found As Integer = NoSight
        maxRange = NoSight
        For Each type In ObserverTypes(game, observer)
            Dim range As Integer = SightRange(game, type)
            maxRange = Math.Max(maxRange, range)
            If distance <= range Then found = Math.Max(found, type.ReconPoints)
        Next

        Return found
    End Function

    Public Function CanSeeUnits(game As GameDataClass, observer As UnitClass, target As Point) As Boolean
        If observer Is Nothing OrElse
           Not game.Map.Contains(observer.Position) OrElse
           Not game.Map.Contains(target) Then

            Return False
        End If

        Dim maxRange As Integer
        Dim reconPoints As Integer = ReconRulesClass.GetReconPoints(game, observer,
                                                                    Distance(observer.Position,
                                                                             target), maxRange)
        ' Distance is subtracted from the points: 9 points at distance 4 leave 5, enough for open
        ' terrain (3) but not for forest (7). NoSight leaves a negative value, which no threshold
        ' meets.
        Dim knownPoints As Integer = reconPoints - Distance(observer.Position, target)
        ' Cover is read from the true map, and the sight line is traced without recon knowledge.
        Return CanDetectUnits(game.Map.CoverAt(target.X, target.Y, Nothing), knownPoints) AndAlso
               HasLineOfSight(game.Map, observer.Position, target)
    End Function

    ''' <summary>Wie viele Entdeckungspunkte am Ziel verlangt werden, um die Einheiten auf diesem
    ''' <paramref name="terrain">Feld</paramref> zu erkennen.</summary>
    Friend Function UnitDetectionThreshold(terrain As TerrainKind) As Integer?
        ' Terrain kinds not listed get no threshold, so CanDetectUnits never detects units on
        ' them.
        Select Case terrain
            Case TerrainKind.Sea, TerrainKind.Plains,
                 TerrainKind.Beach, TerrainKind.CrushedForest,
                 TerrainKind.River, TerrainKind.Road,
                 TerrainKind.Bridge, TerrainKind.DestroyedBridge
                Return OpenTerrainUnitThreshold
            Case TerrainKind.Forest
                Return ForestUnitThreshold
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>Ob jemand bei einem Abstand, der <paramref name="points">Einsatzpunkte</paramref>
    ''' hinterlässt, ein <paramref name="terrain">Feld</paramref> noch erkennt.</summary>
    Friend Function CanDetectUnits(terrain As TerrainKind,
                                   points As Integer) As Boolean

        Dim threshold As Integer? = UnitDetectionThreshold(terrain)
        Return threshold IsNot Nothing AndAlso threshold.Value <= points
    End Function

    ''' <summary>
    ''' Ob <paramref name="origin">von</paramref> dort nach <paramref name="target">dorthin</paramref>
    ''' <see cref="TraceSightLine">eine Linie von Feld zu Feld</see> bis zum Ziel reicht.
    ''' </summary>
    Friend Function HasLineOfSight(map As HexMapData, origin As Point, target As Point) As Boolean
        ' Blocked and RidgeBlocked both mean no line of sight. Without knowledge, the whole map counts
        ' as explored.
        Return TraceSightLine(map, origin, target) = PlayerSightStatus.TerrainVisible
    End Function

    ''' <summary>
    ''' Die Sichtlinie in einem <see cref="PlayerSightStatus">Ergebnis</see> von Beobachter bis
    ''' zum Ziel.
    ''' </summary>
    Friend Function TraceSightLine(map As HexMapData, origin As Point, target As Point,
                                   Optional knowledge As PlayerReconState = Nothing,
                                   Optional ByRef obstruction As Point? = Nothing,
                                   Optional ByRef contactFraction As Double = 1.0) As PlayerSightStatus

        ' Both outputs are reset first. obstruction is the nearest hex that stops or grazes the
        ' line, and contactFraction is how far along the line (0 to 1) that happens. The result is
        ' TerrainVisible when nothing meets the line, RidgeBlocked on ground, Blocked when only canopy is
        ' grazed, and UnknownTerrain when an end is unexplored or the nearest hex met is unexplored.
        obstruction = Nothing
        contactFraction = 1.0
        If knowledge IsNot Nothing AndAlso
           (Not knowledge.IsExplored(origin.X, origin.Y) OrElse
            Not knowledge.IsExplored(target.X, target.Y)) Then

            Return PlayerSightStatus.UnknownTerrain
        End If

        ' Die Linie beginnt auf Augenhöhe des Beobachters und ist eine Linie durch die Mittelpunkte
        ' der Felder.
        Dim originElevation As Double = map.GroundElevationAt(origin.X, origin.Y) + ObservationHeight
        Dim targetElevation As Double = map.GroundElevationAt(target.X, target.Y) + ObservationHeight

        ' Scaled centers: x is 4 times the column plus 2 on odd rows, and y is 3 times the row.
        ' The line is origin plus t times delta, for t from 0 to 1.
        Dim originX As Integer = CenterX(origin.X, origin.Y)
        Dim originY As Integer = origin.Y * 3
        Dim deltaX As Integer = CenterX(target.X, target.Y) - originX
        Dim deltaY As Integer = target.Y * 3 - originY

        Dim status As PlayerSightStatus = PlayerSightStatus.TerrainVisible

        ' Nur Felder beiderseits der Linie können sie kreuzen.
        Dim firstColumn As Integer = Math.Max(0, Math.Min(origin.X, target.X) - 1)
        Dim lastColumn As Integer = Math.Min(map.Width - 1, Math.Max(origin.X, target.X) + 1)
        For row = Math.Min(origin.Y, target.Y) To Math.Max(origin.Y, target.Y)
            For column = firstColumn To lastColumn
                ' The observer's and the target's own hexes never obstruct.
                If column = origin.X AndAlso row = origin.Y OrElse
                   column = target.X AndAlso row = target.Y Then

                    Continue For
                End If

                Dim offsetX As Integer = originX - CenterX(column, row)
                Dim offsetY As Integer = originY - row * 3
                Dim entry As Double = 0.0
                Dim [exit] As Double = 1.0
                ' A hex the line misses, or enters only at or after the nearest obstruction found
                ' so far, cannot change the result.
                If Not ClipToHex(offsetX, offsetY, deltaX, deltaY, entry, [exit]) OrElse
                   entry >= contactFraction Then

                    Continue For
                End If

                Dim cell As New Point(column, row)
                ' Non-negative when the line runs exactly along one of this hex's edges. The line
                ' then touches this hex and the hex across that edge equally.
                Dim edge As Integer = CoincidentEdge(offsetX, offsetY, deltaX, deltaY)

                Dim ground As Double
                Dim top As Double = ObstacleTop(map, cell, knowledge, ground)
                ' An unexplored hex has an infinite top, so it always meets the line, but it is
                ' reported as unknown rather than as an obstacle.
                Dim passesThrough As Boolean = Not Double.IsPositiveInfinity(top)
                If edge >= 0 Then
                    Dim beyond As Point = TerrainArt.NeighborAcrossEdge(column, row, edge)
                    If map.Contains(beyond) Then
                        ' Each edge pair is judged once, from the hex that comes first in
                        ' row-then-column order, which the scan reaches first.
                        If beyond.Y < row OrElse beyond.Y = row AndAlso beyond.X < column Then

                            Continue For
                        End If

                        Dim beyondGround As Double
                        Dim beyondTop As Double = ObstacleTop(map, beyond, knowledge, beyondGround)
                        passesThrough = passesThrough AndAlso
                                        Not Double.IsPositiveInfinity(beyondTop)
                        ' Along a shared edge the lower of the two obstacles counts, since the
                        ' line can pass beside the higher one.
                        If beyondTop < top Then
                            cell = beyond
                            ground = beyondGround
                            top = beyondTop
                        End If
                    End If
                End If

                Dim entryHeight As Double = originElevation +
                                            (targetElevation - originElevation) * entry
                Dim exitHeight As Double = originElevation +
                                           (targetElevation - originElevation) * [exit]
                ' Height changes linearly along the line, so if both ends of the clipped part
                ' clear the top, the whole part does.
                If Math.Min(entryHeight, exitHeight) > top Then Continue For

                Dim shareStatus As PlayerSightStatus = PlayerSightStatus.UnknownTerrain
                Dim share As Double = entry
                If passesThrough Then
                    ' The line enters above the top and sinks to it inside the hex, and share is
                    ' the point where it reaches the top. For example, with origin height 3,
                    ' target height 1 and top 2, share is (2−3)/(1−3) = 0.5.
                    If entryHeight > top Then
                        share = (top - originElevation) / (targetElevation - originElevation)
                    End If

                    ' Bare ground, or a line entering at or below ground, gives RidgeBlocked. A line
                    ' that first meets canopy above the ground gives Blocked.
                    shareStatus = If(top = ground OrElse entryHeight <= ground,
                                     PlayerSightStatus.RidgeBlocked,
                                     PlayerSightStatus.Blocked)
                End If

                ' Keeps the obstruction nearest the observer.
                If share < contactFraction Then
                    contactFraction = share
                    obstruction = If(passesThrough, New Point?(cell), Nothing)
                    status = shareStatus
                End If
            Next
        Next

        ' If the nearest hex met is unexplored, status stays UnknownTerrain and the fraction is reported as
        ' the full line.
        If status = PlayerSightStatus.UnknownTerrain Then contactFraction = 1.0
        Return status
    End Function

    ''' <summary>
    ''' For example, (3,1) gives 14 and (3,2) gives 12: odd rows shift by half a column.
    ''' </summary>
    Private Function CenterX(column As Integer, row As Integer) As Integer
        Return column * 4 + (row And 1) * 2
    End Function

    ''' <summary>
    ''' Die Zahl der Waldfelder auf einer Sichtlinie zwischen zwei Feldern.
    ''' </summary>
    Friend Function ForestCoverOnLine(map As HexMapData, source As Point, target As Point,
                                      knowledge As PlayerReconState) As Integer

        Dim lineCells As IReadOnlyList(Of Point) = HexRulesClass.Line(source, target)
        Dim sourceX As Integer = CenterX(source.X, source.Y)
        Dim deltaX As Integer = CenterX(target.X, target.Y) - sourceX
        Dim deltaY As Integer = (target.Y - source.Y) * 3
        ' Eye height at the source. deltaGround is the ground rise from source to target and does
        ' not include eye height.
        Dim originGround As Double = map.GroundElevationAt(source.X, source.Y) + ObservationHeight
        Dim deltaGround As Integer = map.GroundElevationAt(target.X, target.Y) - map.GroundElevationAt(source.X, source.Y)
        Dim blocked As Integer = 0
        ' Index 0 is the source and is skipped. The target is counted, and unexplored or off-map
        ' hexes are ignored.
        For index = 1 To lineCells.Count - 1
            Dim cell As Point = lineCells(index)
            If Not map.Contains(cell) OrElse
               knowledge IsNot Nothing AndAlso
               Not knowledge.IsExplored(cell.X, cell.Y) Then

                Continue For
            End If

            Dim forest As Boolean = map.CoverAt(cell.X, cell.Y, knowledge) = TerrainKind.Forest
            Dim offsetX As Integer = sourceX - CenterX(cell.X, cell.Y)
            Dim offsetY As Integer = (source.Y - cell.Y) * 3

            Dim edgeIndex As Integer = CoincidentEdge(offsetX, offsetY, deltaX, deltaY)
            ' When the line runs along an edge between a forest hex and a non-forest hex, this hex
            ' counts as forest only if the ground of the non-forest hex reaches the line's lowest
            ' height inside this hex, measured from the source eye height. The target hex is
            ' exempt and uses its own cover.
            If edgeIndex >= 0 AndAlso
               cell <> target Then

                Dim across As Point = TerrainArt.NeighborAcrossEdge(cell.X, cell.Y, edgeIndex)
                If map.Contains(across) AndAlso
                   (knowledge Is Nothing OrElse knowledge.IsExplored(across.X, across.Y)) Then

                    Dim acrossForest As Boolean = map.CoverAt(across.X, across.Y, knowledge) =
                        TerrainKind.Forest
                    If forest <> acrossForest Then
                        Dim higher As Point = If(forest, across, cell)
                        Dim sideEntry As Double = 0.0
                        Dim sideExit As Double = 1.0
                        If ClipToHex(offsetX, offsetY, deltaX, deltaY, sideEntry, sideExit) Then
                            forest = map.GroundElevationAt(higher.X, higher.Y) >=
                                     originGround + Math.Min(deltaGround * sideEntry,
                                                             deltaGround * sideExit)
                        End If
                    End If
                End If
            End If

            If forest Then blocked += 1
        Next
        Return blocked
    End Function

    ''' <summary>
    ''' Height a sight line must clear over a hex: the ground, plus canopy on forest. Unexplored
    ''' hexes return positive infinity and leave ground unchanged.
    ''' </summary>
    Private Function ObstacleTop(map As HexMapData, cell As Point, knowledge As PlayerReconState,
                                 ByRef ground As Double) As Double
        If knowledge IsNot Nothing AndAlso Not knowledge.IsExplored(cell.X, cell.Y) Then
            Return Double.PositiveInfinity
        End If

        ground = map.GroundElevationAt(cell.X, cell.Y)
        Return ground + If(map.CoverAt(cell.X, cell.Y, knowledge) = TerrainKind.Forest,
                           ForestCanopyHeight, 0.0)
    End Function

    ''' <summary>
    ''' Tests whether the line lies on a boundary of one of the three bands through this hex. The
    ''' line must be parallel to that band, so its offset stays constant, and sit exactly at the
    ''' band's edge. Returns the index for that side, or −1.
    ''' </summary>
    Private Function CoincidentEdge(x As Integer, y As Integer,
                                    deltaX As Integer, deltaY As Integer) As Integer

        If deltaX = 0 AndAlso Math.Abs(x) = 2 Then
            Return If(x > 0, 1, 4)
        End If

        If deltaX + 2 * deltaY = 0 AndAlso Math.Abs(x + 2 * y) = 4 Then
            Return If(x + 2 * y > 0, 2, 5)
        End If

        If deltaX - 2 * deltaY = 0 AndAlso Math.Abs(x - 2 * y) = 4 Then
            Return If(x - 2 * y > 0, 0, 3)
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Intersects the line's parameter range with the bands |x| ≤ 2, |x+2y| ≤ 4 and |x−2y| ≤ 4,
    ''' which together form the hex around its center. Callers pass entry 0 and exit 1, so only the
    ''' drawn segment counts.
    ''' </summary>
    Private Function ClipToHex(x As Integer, y As Integer,
                               deltaX As Integer, deltaY As Integer,
                               ByRef entry As Double, ByRef exitPoint As Double) As Boolean
        Return ClipToBand(x, deltaX, 2, entry, exitPoint) AndAlso
               ClipToBand(x + 2 * y, deltaX + 2 * deltaY, 4, entry, exitPoint) AndAlso
               ClipToBand(x - 2 * y, deltaX - 2 * deltaY, 4, entry, exitPoint)
    End Function

    ''' <summary>
    ''' Solves start + t × change = ±extent and narrows entry and exit to that range. For example,
    ''' start −6, change 8 and extent 2 give 0.5 and 1.0. A line that touches the band at a single
    ''' point counts as a miss, and a line parallel to the band is either always inside it or never.
    ''' </summary>
    Private Function ClipToBand(start As Integer, change As Integer, extent As Integer,
                                ByRef entry As Double, ByRef exitPoint As Double) As Boolean
        If change = 0 Then Return Math.Abs(start) <= extent

        Dim first As Double = (-extent - start) / change
        Dim second As Double = (extent - start) / change
        entry = Math.Max(entry, Math.Min(first, second))
        exitPoint = Math.Min(exitPoint, Math.Max(first, second))
        Return Not entry >= exitPoint
    End Function

    ''' <summary>Die <see cref="IndividualTypeClass">Truppentypen</see> der nicht vernichteten
    ''' Individuen der <paramref name="observer">Einheit</paramref>.</summary>
    Friend Iterator Function ObserverTypes(game As GameDataClass,
                                           observer As UnitClass) As IEnumerable(Of IndividualTypeClass)

        ' Embarked units observe nothing. Individuals without their own type use the unit's type,
        ' each type is yielded once, and type ids that the game does not resolve are skipped.
        If Not observer.IsEmbarked Then
            Dim seen As New HashSet(Of Integer)
            For Each individual In observer.Individuals
                If individual.IsDestroyed Then Continue For

                Dim typeId As Integer = individual.IndividualTypeId.GetValueOrDefault(
                    observer.IndividualTypeId)
                If Not seen.Add(typeId) Then Continue For

                Dim type As IndividualTypeClass = game.GetIndividualType(typeId)
                If type IsNot Nothing Then Yield type
            Next
        End If
        Return
    End Function

End Module
