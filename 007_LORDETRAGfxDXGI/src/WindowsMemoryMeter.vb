' Builds a list of labelled text readings. The first two cover the process working set, system
' physical memory and the process's private committed bytes. Next, for each hardware DXGI adapter,
' it reports local and non-local video memory use against the budget Windows gives the process.
' SharpDX failures become "unavailable" entries instead of exceptions.
Imports SharpDX
Imports SharpDX.DXGI
Imports LORDETRA.Core

Public NotInheritable Class WindowsMemoryMeter
    Inherits ApplicationMemoryMeter

    Public Overrides Function ReadUsage() As List(Of AssetEntry)
        Dim entries As New List(Of AssetEntry)
        ' ComputerInfo reports physical memory as ULong, so CLng converts it for MiB.
        Dim computer As New Microsoft.VisualBasic.Devices.ComputerInfo()
        Using currentProcess As Process = Process.GetCurrentProcess()
            entries.Add(New AssetEntry("System RAM",
                                       $"Game working set {MiB(currentProcess.WorkingSet64)}. Available system-wide {MiB(CLng(computer.AvailablePhysicalMemory))} of {MiB(CLng(computer.TotalPhysicalMemory))}.",
                                       "", Nothing, ""))
            entries.Add(New AssetEntry("Private process memory",
                                       $"{MiB(currentProcess.PrivateMemorySize64)} committed to the game. Some of these pages may be outside physical RAM.",
                                       "", Nothing, ""))
        End Using

        Try
            Using dxgiFactory As New Factory1()
                For i As Integer = 0 To dxgiFactory.GetAdapterCount1() - 1
                    Using dxgiAdapter As Adapter1 = dxgiFactory.GetAdapter1(i)
                        ' Software adapters are skipped, so only hardware adapters produce GPU
                        ' entries.
                        If (dxgiAdapter.Description1.Flags And AdapterFlags.Software) <> 0 Then Continue For
                        Try
                            ' Adapter3 needs DXGI 1.4. Where it is missing, QueryInterface throws
                            ' and this adapter gets an "unavailable" entry instead.
                            Using adapter3 As Adapter3 = dxgiAdapter.QueryInterface(Of Adapter3)()
                                For Each group In New MemorySegmentGroup() _
                                    {MemorySegmentGroup.Local, MemorySegmentGroup.NonLocal}
                                    ' Node 0 is the adapter's first node. Local is dedicated video
                                    ' memory, and NonLocal is system memory the GPU can reach.
                                    Dim info = adapter3.QueryVideoMemoryInfo(0, group)
                                    Dim label = If(group = MemorySegmentGroup.Local,
                                                   "Local GPU memory", "Non-local GPU memory")
                                    ' Usage can exceed the budget, so the result is clamped. For
                                    ' example, a budget of 4096 MiB with usage of 4200 MiB reports
                                    ' 0 rather than a negative number.
                                    Dim available = Math.Max(0L, info.Budget - info.CurrentUsage)
                                    ' The adapter description is a fixed-length field padded with
                                    ' null characters, so it is trimmed before display.
                                    entries.Add(New AssetEntry(
                                        label,
                                        $"{dxgiAdapter.Description1.Description.TrimEnd(ControlChars.NullChar).Trim()}  /  game uses {MiB(info.CurrentUsage)}. Available in the game's Windows budget: {MiB(available)} of {MiB(info.Budget)}.",
                                        "", Nothing, ""))
                                Next
                            End Using
                        Catch ex As SharpDXException
                            entries.Add(New AssetEntry("GPU counters unavailable",
                                                       dxgiAdapter.Description1.Description.TrimEnd(ControlChars.NullChar).Trim(),
                                                       "", Nothing, ""))
                        End Try
                    End Using
                Next
            End Using

            ' A count of 2 means only the RAM entries exist. Every adapter was skipped as
            ' software, or none were listed.
            If entries.Count = 2 Then entries.Add(New AssetEntry("GPU counters unavailable",
                                                                 "Windows reported no hardware adapter.",
                                                                 "", Nothing, ""))
        Catch ex As Exception When TypeOf ex Is SharpDXException OrElse TypeOf ex Is DllNotFoundException
            ' This catches failures in creating the factory or enumerating adapters. Entries
            ' already added for earlier adapters stay in the list.
            entries.Add(New AssetEntry("GPU counters unavailable",
                                       "Windows could not enumerate graphics adapters.",
                                       "", Nothing, ""))
        End Try

        Return entries
    End Function

    Private Shared Function MiB(bytes As Long) As String
        ' The value is divided by 1048576 as a Double. For example, 1572864 bytes gives "1.5 MiB".
        ' N1 adds digit grouping for the current culture.
        Return $"{bytes / 1048576.0:N1} MiB"
    End Function
End Class
