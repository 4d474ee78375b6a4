Imports ClassHasForum
Imports Xunit

Public Class HelperTests
    <Fact>
    Public Sub ActivityIsLoggedUnderAFreshId()
        ' Activity ids are five-digit numbers, 10000 to 99999.
        Dim id = MyActivity.ActivityId(Dbcs)
        Assert.InRange(CInt(id), 10000, 99999)
        ' A unique activity type lets the inserted row be found again, since Create_Activity does
        ' not hand back its id.
        Dim kind = Unique("Kind")
        Assert.True(MyActivity.Create_Activity("ann", kind, "home", "did something", Dbcs).Result)
        Assert.Equal("did something", Scalar("select Activity from table_Activity where ActivityType=@p0", kind))
    End Sub

    <Fact>
    Public Sub ServerTimeRandomNumbersAndEmails()
        ' The server time must fall within a minute either side of the local clock.
        Assert.InRange(HasForum.GetServerGateTime(Dbcs), Now.AddMinutes(-1), Now.AddMinutes(1))
        For i = 1 To 20
            ' Twenty draws must each land inside 3 to 5; the check counts both ends as allowed.
            Assert.InRange(HasForum.GetRandomNumber(3, 5), 3, 5)
        Next
        Assert.True(HasForum.ValidEmail("ann.lee@mail.example.com"))
        ' A domain with no dot is refused, and so is a local part that starts with a dot.
        Assert.False(HasForum.ValidEmail("ann@example"))
        Assert.False(HasForum.ValidEmail(".ann@example.com"))
    End Sub
End Class
