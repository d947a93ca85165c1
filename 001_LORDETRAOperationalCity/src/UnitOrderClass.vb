' Builds immutable unit orders only through the shared factory methods, since the constructor is
' private. Each factory fixes the kind and decides which of destination, single-step flag and
' passenger carry meaning.
Imports System.Drawing

''' <summary>The kind of order a player can submit for a unit.</summary>
Public Enum OrderKind
    Move
    Attack
    Load
    Unload
End Enum

''' <summary>An order through the player command interface: a kind, the ordered
''' unit and, by kind, a destination, a single-step flag or a passenger.</summary>
Public NotInheritable Class UnitOrderClass
    Public ReadOnly Property Kind As OrderKind
    Public ReadOnly Property UnitId As Integer
    Public ReadOnly Property PassengerId As Integer
    Public ReadOnly Property SingleStep As Boolean
    Public ReadOnly Property Destination As Point

    ''' <summary>
    ''' Fields a factory leaves unset keep their defaults: SingleStep is False and PassengerId
    ''' is 0.
    ''' </summary>
    Private Sub New(kind As OrderKind, unitId As Integer, destination As Point,
                    Optional singleStep As Boolean = False, Optional passengerId As Integer = 0)
        Me.Kind = kind : Me.UnitId = unitId : Me.Destination = destination
        Me.SingleStep = singleStep : Me.PassengerId = passengerId
    End Sub

    Public Shared Function Move(unitId As Integer, column As Integer, row As Integer) As UnitOrderClass
        ' Column becomes Point.X and row becomes Point.Y.
        Return New UnitOrderClass(OrderKind.Move, unitId, New Point(column, row))
    End Function

    Public Shared Function Load(truckId As Integer, passengerId As Integer) As UnitOrderClass
        ' The truck is stored as UnitId and the passenger as PassengerId. The destination is
        ' Point.Empty, that is (0, 0).
        Return New UnitOrderClass(OrderKind.Load, truckId, Point.Empty, False, passengerId)
    End Function

    Public Shared Function Unload(truckId As Integer) As UnitOrderClass
        ' Unload and LandPassengers share OrderKind.Unload and differ only in destination:
        ' (-1, -1) here, outside any grid cell, against a given shore hex there.
        Return New UnitOrderClass(OrderKind.Unload, truckId, New Point(-1, -1))
    End Function

    Public Shared Function LandPassengers(shipId As Integer, shore As Point) As UnitOrderClass
        Return New UnitOrderClass(OrderKind.Unload, shipId, shore)
    End Function

    Public Shared Function Attack(unitId As Integer, column As Integer, row As Integer) As UnitOrderClass
        Return New UnitOrderClass(OrderKind.Attack, unitId, New Point(column, row))
    End Function

    Public Shared Function MoveOneHex(unitId As Integer, cell As Point) As UnitOrderClass
        ' Same kind as Move but with SingleStep set, and it takes a Point instead of a column
        ' and row.
        Return New UnitOrderClass(OrderKind.Move, unitId, cell, True)
    End Function
End Class
