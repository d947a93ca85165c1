' Stores each unit animation frame twice, as given and as a horizontally flipped copy, keyed by
' sprite ids from UnitArt. SetAnimation fills both tables, and Frame and GetFrameCount read them.
' CollectResident walks Sheets to list both facings of every frame, and Dispose frees all bitmaps.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>
''' Represents a set of unit sprites.
''' </summary>
Public NotInheritable Class UnitSpriteSet
	Implements IDisposable

	''' <summary>
	''' Keyed by sprite id; this set owns both facings' bitmaps and disposes them.
	''' </summary>
	Private ReadOnly frames As New Dictionary(Of Integer, Bitmap)
	''' <summary>
	''' Only the frame-0 id of each facing gets a count.
	''' </summary>
	Private ReadOnly frameCounts As New Dictionary(Of Integer, Integer)

	''' <summary>
	''' The different animation sheets.
	''' </summary>
	Friend ReadOnly Sheets As New Dictionary(Of (Integer, UnitSpriteAnimation), AssetEntry)

	Friend Sub CollectResident(result As List(Of AssetEntry))
		For Each pair In Sheets
			Dim spriteSetId = pair.Value.Sprite.Value
			' The dictionary indexer throws KeyNotFoundException if this sheet's sprite id has
			' no count.
			For i = 0 To frameCounts(spriteSetId) - 1
				For Each facingLeft In {False, True}
					Dim spriteId = UnitArt.GetFacingSpriteId(pair.Key.Item1, pair.Key.Item2, i, facingLeft)
					Dim frameBitmap = frames(spriteId)
					Dim direction = If(facingLeft, "left", "right")
					result.Add(New AssetEntry(
							$"{IO.Path.GetFileNameWithoutExtension(pair.Value.Name)} / {i + 1} {direction}",
							$"Sprite {spriteId}  /  {frameBitmap.Width} x {frameBitmap.Height} px",
							pair.Value.Location, spriteId, "Unit frames"))
				Next
			Next
		Next
	End Sub

	Friend Sub SetAnimation(spriteSetId As Integer, animation As UnitSpriteAnimation, animationFrames() As Bitmap)
		' Add throws ArgumentException if this animation was already set, so each set and
		' animation pair loads once.
		frameCounts.Add(UnitArt.GetSpriteId(spriteSetId, animation, 0), animationFrames.Length)
		frameCounts.Add(UnitArt.GetFacingSpriteId(spriteSetId, animation, 0, True), animationFrames.Length)
		For i = 0 To animationFrames.Length - 1
			frames.Add(UnitArt.GetSpriteId(spriteSetId, animation, i), animationFrames(i))
			' The clone keeps the original unflipped, and flipping after Add still changes the
			' stored bitmap because the dictionary holds the same object.
			Dim reversed = DirectCast(animationFrames(i).Clone(), Bitmap)
			frames.Add(UnitArt.GetFacingSpriteId(spriteSetId, animation, i, True), reversed)
			reversed.RotateFlip(RotateFlipType.RotateNoneFlipX)
		Next
	End Sub

	Friend Function Frame(spriteId As Integer) As Bitmap
		Return frames(spriteId)
	End Function

	Friend Function GetFrameCount(firstSpriteId As Integer, defaultCount As Integer) As Integer
		Dim result As Integer
		If frameCounts.TryGetValue(firstSpriteId, result) Then
			Return result
		Else
			Return defaultCount
		End If
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		For Each bmp In frames.Values
			bmp.Dispose()
		Next
		' Clearing stops Frame from returning bitmaps that are already disposed.
		frames.Clear()
		frameCounts.Clear()
	End Sub

End Class
