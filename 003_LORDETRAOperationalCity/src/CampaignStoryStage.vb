' Story stages a campaign uses: before play and after it.
Friend Enum CampaignStoryStage
   Introduction
   Debrief
End Enum
