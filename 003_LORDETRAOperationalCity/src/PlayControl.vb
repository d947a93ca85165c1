' Commands available to a player during a turn of play.
Friend Enum PlayControl
   Inspect
   MoveOrAttack
   NextUnit
   Recruit
   Cargo
   EndTurn
   Rules
   MainMenu
End Enum
