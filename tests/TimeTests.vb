Imports VBLibraries.Utils.BaseUtility
Imports Xunit

Public Class TimeTests
    <Fact>
    Public Sub WaitTakesAtLeastTheTime()
        Dim Watch = Diagnostics.Stopwatch.StartNew()
        Time.Wait(200)
        ' The tick count starts in the middle of a millisecond, so allow that one.
        Assert.True(Watch.Elapsed.TotalMilliseconds >= 199, Watch.Elapsed.TotalMilliseconds.ToString())
    End Sub

    <Fact>
    Public Sub WaitWithTheStopFlagSetReturnsAtOnce()
        Dim Watch = Diagnostics.Stopwatch.StartNew()
        ' With the stop flag set, the 5000 ms wait should end almost at once.
        Time.Wait(5000, True)
        Assert.True(Watch.ElapsedMilliseconds < 1000, Watch.ElapsedMilliseconds.ToString())
    End Sub

    <Fact>
    Public Sub DisplayComputerTimeGivesTheLocalTime()
        Dim Before As Date = Now
        Dim Shown As String = Time.DisplayComputerTime(True, "-")
        Dim After As Date = Now
        ' Hours, minutes and seconds are two digits each and milliseconds are three, all joined by
        ' the separator.
        Assert.Matches("^\d\d-\d\d-\d\d-\d\d\d$", Shown)
        Dim Parts As String() = Shown.Split("-"c)
        ' The shown time is rebuilt on Before's date so it can be compared with the two readings.
        Dim Read As Date = Before.Date.Add(New TimeSpan(0, CInt(Parts(0)), CInt(Parts(1)), CInt(Parts(2)), CInt(Parts(3))))
        ' The extra millisecond allows for the shown time being cut to whole milliseconds.
        Assert.InRange(Read, Before.AddMilliseconds(-1), After)
    End Sub
End Class
