''' <summary>Returns the runtime assets made resident by the active renderer.</summary>
Public MustInherit Class ApplicationMemoryMeter
    ''' <summary>Lists resident runtime assets.</summary>
    Public MustOverride Function ReadUsage() As List(Of AssetEntry)
End Class
