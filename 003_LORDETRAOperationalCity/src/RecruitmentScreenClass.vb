' Shows recruitment as one BaseWindow on a dark backdrop, passing it the engine, play screen,
' player view, preferred point and this screen's own Treasury animation; Music is the play
' screen's instance.
Imports System.Drawing
Imports LORDETRA.Core

Friend NotInheritable Class RecruitmentScreenClass : Inherits ScreenClass
    ' The rising funding meter is screen-specific, yet rides the shared turn-music
    ' anchor so the fanfare stays aligned while the Base screen transitions.
    Friend ReadOnly Treasury As New TreasuryAnimation, Music As TurnMusic
    Friend Sub New(ui As OperationalCityUserInterfaceEngine, play As PlayScreenClass, data As PlayerView, preferred As Point?)
        MyBase.New(Color.FromArgb(18, 31, 38)) : Music = play.Music : AddWindow(New BaseWindow(ui, play, data, preferred, Treasury))
    End Sub
End Class
