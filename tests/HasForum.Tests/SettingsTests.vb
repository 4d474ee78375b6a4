Imports ClassHasForum
Imports Xunit

Public Class SettingsTests
    <Fact>
    Public Sub SettingIsInsertedReadChangedAndCounted()
        Dim name = Unique("Setting")
        ' The count is compared with its earlier value because other tests add settings to the
        ' same database.
        Dim before = CInt(MyWebSettings.Count_Websettings(Dbcs))
        Assert.True(MyWebSettings.Insert_websetting(name, "one", Dbcs).Result)
        Assert.Equal(before + 1, CInt(MyWebSettings.Count_Websettings(Dbcs)))
        ' A name padded with spaces still finds the setting, so lookups trim the name.
        Dim read = MyWebSettings.Get_websetting(" " & name & " ", Dbcs)
        Assert.True(read.Result)
        Assert.Equal("one", read.value)
        ' dvalue keeps the value given at insert; Set_websetting changes only value, as the later
        ' read shows.
        Assert.Equal("one", read.dvalue)
        ' A new setting starts out enabled.
        Assert.True(read.Enabled)
        Assert.True(MyWebSettings.Set_websetting(name, "two", Dbcs).Result)
        Assert.True(MyWebSettings.Set_websetting_enabled(name, False, Dbcs).Result)
        read = MyWebSettings.Get_websetting(name, Dbcs)
        Assert.Equal("two", read.value)
        Assert.Equal("one", read.dvalue)
        Assert.False(read.Enabled)
    End Sub

    <Fact>
    Public Sub UnknownSettingIsNotFound()
        Assert.False(MyWebSettings.Get_websetting(Unique("None"), Dbcs).Result)
        ' Each Unique call gives a different name, so every lookup here is for a setting that was
        ' never stored.
        Dim changed = MyWebSettings.Set_websetting(Unique("None"), "x", Dbcs)
        Assert.False(changed.Result)
        Assert.Equal("Setting Not Found.", changed.My_Error_message)
        Assert.Equal("Setting Not Found.", MyWebSettings.Set_websetting_enabled(Unique("None"), True, Dbcs).My_Error_message)
    End Sub

    <Fact>
    Public Sub TakenSettingNameIsRefused()
        Dim name = Unique("Setting")
        MyWebSettings.Insert_websetting(name, "one", Dbcs)
        ' Inserting under a name that is already taken is refused.
        Assert.False(MyWebSettings.Insert_websetting(name, "two", Dbcs).Result)
    End Sub

    <Fact>
    Public Sub RequiredSettingsNeedAllSeven()
        ' This relies on none of the seven names existing at the start: every pass checks that the
        ' full set still fails while any one is missing, then adds one more, and after the seventh
        ' the set loads.
        Dim names = {"SiteName", "CaptchaEnabled", "ForumCanCreate", "TopicCanCreate", "TopicReplyCanPost", "HomeWelcomeNote", "MenuTopVisible"}
        For Each name In names
            Assert.False(MyWebSettings.GetRequired_websettings(Dbcs).Result)
            MyWebSettings.Insert_websetting(name, name & " value", Dbcs)
        Next
        Dim all = MyWebSettings.GetRequired_websettings(Dbcs)
        Assert.True(all.Result)
        ' Each field carries the value of its own setting.
        Assert.Equal("SiteName value", all.SiteName)
        Assert.Equal("MenuTopVisible value", all.MenuTopVisible)
    End Sub

    <Fact>
    Public Sub ClosedDatabaseCannotBeOpened()
        ' Pointing the connection at a database that does not exist makes both calls report the
        ' same message instead of throwing.
        Dim closed = Dbcs.Replace("HasForum", "NoSuchDatabase")
        Assert.Equal("Unable to Open DataBase", MyWebSettings.Get_websetting("SiteName", closed).My_Error_message)
        Assert.Equal("Unable to Open DataBase", MyWebSettings.GetRequired_websettings(closed).My_Error_message)
    End Sub
End Class
