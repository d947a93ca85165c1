' Holds an immutable recruit offer record and a module that turns round numbers into phases of a
' repeating eight-phase day cycle. The module also decides which phases count as night and gives
' each phase a display name.
Public NotInheritable Class BaseRecruit
    Public ReadOnly TypeId As Integer, SpriteSet As Integer, Count As Integer, Price As Integer
    Public ReadOnly Name As String
    Public Sub New(typeId As Integer, spriteSet As Integer, name As String, count As Integer, price As Integer)
        Me.TypeId = typeId
        Me.SpriteSet = spriteSet
        Me.Name = name
        Me.Count = count
        Me.Price = price
    End Sub
End Class

''' <summary>Eight-phase day cycle.</summary>
Public Module DayCycle
    ''' <summary>Round 1 starts at the given phase, noon by default, and each later round advances one phase.</summary>
    Public Function PhaseForRound(round As Integer, Optional startingPhase As DayPhase = DayPhase.Noon) As DayPhase
        ' Rounds below 1 count as round 1, and the result wraps every eight rounds, so round 9
        ' yields the starting phase again because (9 - 1) Mod 8 is 0.
        Return CType(((Math.Max(1, round) - 1) Mod 8 + CInt(startingPhase)) Mod 8, DayPhase)
    End Function
    Public Function IsNight(phase As DayPhase) As Boolean
        ' Ordinal comparison, so Evening and every enum member declared after it count as night.
        Return phase >= DayPhase.Evening
    End Function

    ''' <summary>Display name for a phase.</summary>
    Public Function PhaseName(phase As DayPhase) As String
        If phase = DayPhase.DeepNight Then Return "Deep night"
        Return phase.ToString()
    End Function
End Module
