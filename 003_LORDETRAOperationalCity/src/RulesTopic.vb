' Topics the rules reference can show, one value per section.
Friend Enum RulesTopic
   Playing
   Combat
   Recon
   Units
   Landscapes
   Buildings
   Files
   Memory
   Effects
   Music
   Usage
End Enum
