Imports Xunit

Public Class SchedulerTests
    <Fact>
    Public Sub PictureStaysItsOwnTimeOrTheDefaultButNeverUnderTheInterval()
        Assert.Equal(TimeSpan.FromSeconds(5), PageController.Scheduler.calcSwitchTime(5, 10, 1))
        Assert.Equal(TimeSpan.FromSeconds(10), PageController.Scheduler.calcSwitchTime(0, 10, 1))
        Assert.Equal(TimeSpan.FromSeconds(10), PageController.Scheduler.calcSwitchTime(-3, 10, 1))
        Assert.Equal(TimeSpan.FromSeconds(3), PageController.Scheduler.calcSwitchTime(2, 10, 3))
    End Sub
End Class
