' Keeps the fixed story text and sound cues for every campaign mission as immutable records in one
' shared read-only list, built once when the type is first used. Each record carries a mission
' name, a difficulty label, a briefing title with two briefing lines, two order lines, a victory
' title with two victory lines, and one sound for the intro and one for the victory. The
' constructor is private, so the list built in this class is where every instance comes from, and
' readers reach missions by their position in that list.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

''' <summary>
''' Mission briefing, victory text, and audio cues for each campaign scenario.
''' </summary>
Friend NotInheritable Class CampaignMissionNotes
    ''' <summary>
    ''' Display name of the mission, such as "First Light" for the first entry; nothing checks that
    ''' names are unique.
    ''' </summary>
    Friend ReadOnly Name As String
    ''' <summary>
    ''' Free-text label rather than a number, so values like "Easy +" and "Very hard" carry no order
    ''' the code can compare, and two missions share "Very hard".
    ''' </summary>
    Friend ReadOnly Difficulty As String
    Friend ReadOnly BriefTitle As String
    ''' <summary>
    ''' First of the two briefing lines; every record in the list below fills both briefing lines
    ''' and both order lines, so none of them is left Nothing.
    ''' </summary>
    Friend ReadOnly Brief1 As String
    Friend ReadOnly Brief2 As String
    ''' <summary>
    ''' Order1 and Order2 hold the mission's instructions, with flag targets written as text such as
    ''' "Hold 6 flags"; the number is only text and is not parsed here.
    ''' </summary>
    Friend ReadOnly Order1 As String
    Friend ReadOnly Order2 As String
    Friend ReadOnly VictoryTitle As String
    ''' <summary>
    ''' First of the two victory lines; the First Light literal uses doubled quotes, so its stored
    ''' string begins with a quote character before the word Thank.
    ''' </summary>
    Friend ReadOnly Victory1 As String
    Friend ReadOnly Victory2 As String
    ''' <summary>
    ''' Sound for the mission's intro, taken from ActionSound; values may repeat across missions, as
    ''' Jam does for Switchyard Ridge and The Bell Foundry.
    ''' </summary>
    Friend ReadOnly IntroCue As LORDETRA.Core.ActionSound
    ''' <summary>
    ''' Sound for the victory; CampaignWon is reused by several missions, so a cue alone does not
    ''' identify a mission.
    ''' </summary>
    Friend ReadOnly VictoryCue As LORDETRA.Core.ActionSound

    ''' <summary>
    ''' Array.AsReadOnly wraps the inline array in a read-only collection, so callers can index and
    ''' enumerate but cannot add, remove or replace missions, and the array has no other reference
    ''' in this class through which it could change. Entries keep the order written here: index 0 is
    ''' First Light, index 9 is Crown Gate, and Count is 10. Each entry passes twelve positional
    ''' arguments, ten of them strings, so swapping two text arguments still compiles and stores the
    ''' wrong line.
    ''' </summary>
    Friend Shared ReadOnly Missions As IReadOnlyList(Of CampaignMissionNotes) = System.Array.AsReadOnly(
    New CampaignMissionNotes() {
        New CampaignMissionNotes("First Light", "Easy",
            "First light over the Azure Islands",
            "Three wild packs are harassing the villagers of Kanaki and Palmville.",
            "Lead two Guard squads to free both villages and restore peace to the Azure Islands.",
            "Fire from a distance. Your rifles outrange the dogs.",
            "Keep two or three hexes between you and the packs.",
            "The villages are free",
            "The villagers call, ""Thank you, noble soldiers of Guard Nation!""",
            "The last dog bolts for the horizon.",
            LORDETRA.Core.ActionSound.YesSir, LORDETRA.Core.ActionSound.GuardHurray),
        New CampaignMissionNotes("The Orchard Road", "Easy +",
            "Wings over the orchard",
            "A mail truck rolls back into camp. Three bags of letters are missing.",
            "The dogs still hold the orchard road. This time they have eyes in the sky.",
            "Hold your base and all three villages for 6 flags.",
            "The truck carries a squad of up to four. Watch for condors.",
            "The post goes through",
            "At the first stop, the postmaster hands Max a bruised pear and a bag of mail.",
            "By sundown the truck has made every stop on the orchard road.",
            LORDETRA.Core.ActionSound.Footsteps, LORDETRA.Core.ActionSound.YesSir),
        New CampaignMissionNotes("Reed Bridge", "Developing",
            "The toll at Reed Bridge",
            "Char has stretched a chain across the bridge. Her hippos collect the toll.",
            "A family on the west bank has waited three days to get home.",
            "Hold 6 flags. The base and three villages will do it.",
            "The truck needs the bridge. Infantry can wade with full AP.",
            "No more tolls",
            "Bob unhooks the chain and lets it fall into the reeds.",
            "The first family crosses with every coin it brought to the bridge.",
            LORDETRA.Core.ActionSound.Howl, LORDETRA.Core.ActionSound.Rifle),
        New CampaignMissionNotes("Switchyard Ridge", "Near normal",
            "Thunder from the switchyard",
            "Every afternoon a Clockwork gun tests its aim on the empty village square.",
            "Today a little wheeled Dynamo comes down the ridge behind it.",
            "Hold 7 flags. The four villages and your base are enough.",
            "A Dynamo powers nearby machines. The Coil Gun cannot fire at range one.",
            "Current restored",
            "The gun falls silent. A mechanic runs its cable back to the village.",
            "One by one, warm lights come on in the windows along the ridge.",
            LORDETRA.Core.ActionSound.Servo, LORDETRA.Core.ActionSound.Servo),
        New CampaignMissionNotes("Lantern Sound", "Normal",
            "The gap in the buoy line",
            "An orca has snapped a buoy loose. The fishing boats turn back.",
            "Across the sound, a Monstrosaurus is lumbering down to Fang Harbour.",
            "Hold 7 flags across the two islands. Leave a squad at home.",
            "Load at the shore. Escort the craft with your cutter and land a squad.",
            "The fishing fleet comes home",
            "The cutter finds the loose buoy and tows it back into line.",
            "The fishing boats follow her lights home with the evening catch.",
            LORDETRA.Core.ActionSound.HippoSnort, LORDETRA.Core.ActionSound.GuardHurray),
        New CampaignMissionNotes("The Last Lighthouse", "Normal +",
            "Three lights in the dark",
            "West Light still burns. The other islands have fallen dark.",
            "A Clockwork monitor is patrolling the channel off East Light.",
            "Hold 10 flags, including East Light and a middle-island village.",
            "Two landing craft let you reinforce one beach while opening another.",
            "All lights answering",
            "West Light flashes once. Middle Light answers. At last, East Light shines.",
            "A mailboat sets out for Splitbank. The miller there still needs your help.",
            LORDETRA.Core.ActionSound.Firework, LORDETRA.Core.ActionSound.ArcDischarge),
        New CampaignMissionNotes("Splitbank Mill", "Hard",
            "The miller's last cart",
            "From East Light you can see flour dust rising across the river.",
            "The miller has one cart left. Something heavy is walking onto the south bridge.",
            "Hold 8 flags. Your base and all five villages are enough.",
            "Keep the truck near the north bridge. Infantry can wade if a bridge falls.",
            "Bread for the islands",
            "The first cart rolls out with flour still sifting through its floorboards.",
            "By breakfast every windowsill in Kanaki has a loaf cooling on it.",
            LORDETRA.Core.ActionSound.SplinteringWood, LORDETRA.Core.ActionSound.YesSir),
        New CampaignMissionNotes("The Bell Foundry", "Very hard",
            "The bells that fired back",
            "The foundry used to cast a bell for every island school.",
            "Now two Coil Guns trade shots across the valley. Each has its own Dynamo.",
            "Hold both bases and three of the five villages for 9 flags.",
            "Use the woods between the ridges. A Coil Gun cannot hit an adjacent squad.",
            "The foundry rings again",
            "A girl climbs onto the gun carriage to reach the old foundry bell.",
            "She gives the rope one good pull. Every school along the valley answers.",
            LORDETRA.Core.ActionSound.Servo, LORDETRA.Core.ActionSound.GuardHurray),
        New CampaignMissionNotes("Pearl Narrows", "Very hard",
            "Black water at Pearl Quay",
            "Char has taken the pearl boats. Her Tusk Rams still patrol after dark.",
            "A Mega-Rocky waits above the southern beach. There is another landing to the north.",
            "Hold both bases and three villages for 9 flags.",
            "Escort the transports. Two Guard scouts already hold the little island's shore.",
            "The pearl fleet sails",
            "Char hands the harbourmaster his keys. He gives the smallest boat first sail.",
            "Her crew have spent all winter practising how to wave to a Guard cutter.",
            LORDETRA.Core.ActionSound.Howl, LORDETRA.Core.ActionSound.GuardHurray),
        New CampaignMissionNotes("Crown Gate", "Extremely hard",
            "The last order from Crown Gate",
            "Three Clockwork guns cover the roads into the island capital.",
            "Two monitors hold the inlet. Beyond them is the quay where the islanders are waiting.",
            "Hold all 12 flags. Both bases and all six villages count.",
            "Send the truck north to the bridge. Your boats can open a second front.",
            "The islands sing",
            "Raise the lamps along the quay and let the ships come in.",
            "Tonight the islands sing for you, and this is where the songs begin.",
            LORDETRA.Core.ActionSound.Firework, LORDETRA.Core.ActionSound.MonsterFootsteps)
    })

    ''' <summary>
    ''' Private so only this class can build records, and the shared list above is the only place in
    ''' this class that does. Arguments must follow the field order: name, difficulty, brief title,
    ''' two brief lines, two orders, victory title, two victory lines, intro cue, victory cue.
    ''' </summary>
    Private Sub New(
        ByVal name As String,
        ByVal difficulty As String,
        ByVal briefTitle As String,
        ByVal brief1 As String,
        ByVal brief2 As String,
        ByVal order1 As String,
        ByVal order2 As String,
        ByVal victoryTitle As String,
        ByVal victory1 As String,
        ByVal victory2 As String,
        ByVal introCue As LORDETRA.Core.ActionSound,
        ByVal victoryCue As LORDETRA.Core.ActionSound)
        ' Values are stored exactly as given with no checks, so an empty or Nothing string passed
        ' in would be kept unchanged.
        Me.Name = name
        Me.Difficulty = difficulty
        Me.BriefTitle = briefTitle
        Me.Brief1 = brief1
        Me.Brief2 = brief2
        Me.Order1 = order1
        Me.Order2 = order2
        Me.VictoryTitle = victoryTitle
        Me.Victory1 = victory1
        Me.Victory2 = victory2
        Me.IntroCue = introCue
        Me.VictoryCue = victoryCue
    End Sub
End Class
