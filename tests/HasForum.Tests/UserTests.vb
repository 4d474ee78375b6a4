Imports ClassHasForum
Imports Xunit

Public Class UserTests
    <Fact>
    Public Sub MemberJoinsSignsInEditsAndChangesPassword()
        Dim name = Unique("ann")
        ' The role is passed as plain text.
        Assert.True(MyUser.Create_User(name, "pw1", "Member", name & "@example.com", Dbcs).Result)
        Assert.StartsWith("PBKDF2$", Scalar("select Password from table_user where UserName=@p0", name))
        ' A second account under a name already taken is refused, even with a different email.
        Assert.False(MyUser.Create_User(name, "pw2", "Member", "other@example.com", Dbcs).Result)
        ' Members sign in here by user name, not by email.
        Dim signedIn = MyUser.SignIn_User(name, "pw1", Dbcs)
        Assert.True(signedIn.Result)
        Assert.Equal("No", signedIn.EmailVerified)
        Assert.Equal("Unverified", signedIn.AccountStatus)
        Assert.False(MyUser.SignIn_User(name, "wrong", Dbcs).Result)
        ' Edit_User changes nothing unless the password matches; the empty strings leave the other
        ' fields alone.
        Assert.Equal("UserName Password Not Matched.", MyUser.Edit_User(name, "wrong", "", "", "x@example.com", "", Dbcs).My_Error_message)
        ' Changing the email stores the new address and sets a new eight-character EmailVCode.
        Assert.True(MyUser.Edit_User(name, "pw1", "", "", "new@example.com", "", Dbcs).Result)
        Dim detail = MyUser.GetDetail_User(name, Dbcs)
        Assert.Equal("new@example.com", detail.Email)
        Assert.Equal(8, detail.EmailVCode.Length)
        Assert.True(MyUser.SignIn_User(name, "pw1", Dbcs).Result)
        Assert.True(MyUser.ChangePassword_User(name, "pw1", "pw2", Dbcs).Result)
        Assert.True(MyUser.SignIn_User(name, "pw2", Dbcs).Result)
        ' Signing in with the stored hash itself fails, so the input is hashed before the
        ' comparison rather than compared as raw text.
        Assert.False(MyUser.SignIn_User(name, CStr(Scalar("select Password from table_user where UserName=@p0", name)), Dbcs).Result)
        Assert.False(MyUser.GetDetail_User(Unique("nobody"), Dbcs).Result)
    End Sub

    <Fact>
    Public Sub PasswordChangeNeedsAllFieldsAndTheOldPassword()
        Dim name = Unique("bob")
        MyUser.Create_User(name, "pw1", "Member", name & "@example.com", Dbcs)
        ' An old password of a single blank counts as missing, which gives a different message
        ' from a wrong one.
        Dim missing = MyUser.ChangePassword_User(name, " ", "pw2", Dbcs)
        Assert.False(missing.Result)
        Assert.StartsWith("Please provide UserName", missing.My_Error_message)
        Dim wrong = MyUser.ChangePassword_User(name, "bad", "pw2", Dbcs)
        Assert.False(wrong.Result)
        Assert.StartsWith("Password change failed.", wrong.My_Error_message)
    End Sub

    <Fact>
    Public Sub AdministratorExistsOnceOneJoins()
        ' Other tests may already have made an administrator; this one only ensures that at least
        ' one exists.
        MyUser.Create_User(Unique("admin"), "pw", "Administrator", "admin@example.com", Dbcs)
        Assert.True(MyUser.AdminUserExist(Dbcs))
    End Sub

    <Fact>
    Public Sub MailedCodeVerifiesTheMember()
        ' Verification mail is sent from the Noreply_System account, so that account is seeded
        ' first.
        AddNoreplyAccount()
        Dim name = Unique("cat")
        MyUser.Create_User(name, "pw", "Member", name & "@example.com", Dbcs)
        Assert.True(MyUser.SendEmailVerifyMail(name, "forum.example", Dbcs).Result)
        Dim mail = MailTo(name & "@example.com")
        Assert.Contains("Verify Account For forum.example", mail)
        ' The six-digit code in the mail equals the stored EmailVCode, so sending the mail
        ' replaces the code set when the account was made.
        Dim code = Text.RegularExpressions.Regex.Match(mail, "Code Is '(\d{6})'").Groups(1).Value
        Assert.Equal(code, MyUser.GetDetail_User(name, Dbcs).EmailVCode)
        ' Error number "1" means a wrong code and "2" an unknown user; a failed attempt leaves the
        ' account unverified.
        Assert.Equal("1", MyUser.UserAccountVerify(name, "000000", Dbcs).My_Error_Num)
        Assert.Equal("2", MyUser.UserAccountVerify(Unique("nobody"), code, Dbcs).My_Error_Num)
        Assert.Equal("No", MyUser.GetDetail_User(name, Dbcs).EmailVerified)
        Assert.True(MyUser.UserAccountVerify(name, code, Dbcs).Result)
        Dim detail = MyUser.GetDetail_User(name, Dbcs)
        Assert.Equal("Yes", detail.EmailVerified)
        Assert.Equal("Verified", detail.AccountStatus)
        Assert.Equal("User Info not found.", MyUser.SendEmailVerifyMail(Unique("nobody"), "forum.example", Dbcs).My_Error_message)
    End Sub

    <Fact>
    Public Sub RecoveryMailsANewPassword()
        AddNoreplyAccount()
        Dim byMail = Unique("dan")
        MyUser.Create_User(byMail, "secret1", "Member", byMail & "@example.com", Dbcs)
        Assert.True(MyUser.SendAccountRecoveryMail("", byMail & "@example.com", "forum.example", Dbcs).Result)
        Dim mail = MailTo(byMail & "@example.com")
        Assert.DoesNotContain("secret1", mail)
        ' The new password is everything between "New Password -" and the next comma.
        Dim mailed = Text.RegularExpressions.Regex.Match(mail, "UserName -" & byMail & ",<br>New Password -([^,]+),").Groups(1).Value
        Assert.True(MyUser.SignIn_User(byMail, mailed, Dbcs).Result)
        Assert.False(MyUser.SignIn_User(byMail, "secret1", Dbcs).Result)
        Dim byName = Unique("eve")
        MyUser.Create_User(byName, "secret2", "Member", byName & "@example.com", Dbcs)
        Assert.True(MyUser.SendAccountRecoveryMail(byName, "", "forum.example", Dbcs).Result)
        Assert.Contains("New Password -", MailTo(byName & "@example.com"))
        Dim unknown = MyUser.SendAccountRecoveryMail(Unique("nobody"), "nobody@example.com", "forum.example", Dbcs)
        Assert.False(unknown.Result)
        Assert.StartsWith("This Email/UserName does not have any account.", unknown.My_Error_message)
    End Sub

    <Fact>
    Public Sub FollowsMakeTheRelation()
        Dim ann = Unique("ann"), bob = Unique("bob")
        ' The same name in another case counts as the same user.
        Assert.Equal("SameUser", MyUser.Get_UserRelation(ann, ann.ToUpper(), Dbcs).status)
        ' Neither name was ever created as a user; follows are kept by name alone.
        Assert.Equal("NotConnected", MyUser.Get_UserRelation(ann, bob, Dbcs).status)
        Assert.True(MyUserFollow.Follow_User(ann, bob, Dbcs).Result)
        Assert.True(MyUserFollow.Follow_Status(ann, bob, Dbcs).Result)
        Assert.False(MyUserFollow.Follow_Status(bob, ann, Dbcs).Result)
        ' After ann follows bob, ann's view of bob is "Follower" and bob's view of ann is
        ' "Following"; once each follows the other, both see "Connected".
        Assert.Equal("Follower", MyUser.Get_UserRelation(ann, bob, Dbcs).status)
        Assert.Equal("Following", MyUser.Get_UserRelation(bob, ann, Dbcs).status)
        MyUserFollow.Follow_User(bob, ann, Dbcs)
        Assert.Equal("Connected", MyUser.Get_UserRelation(ann, bob, Dbcs).status)
        Assert.True(MyUserFollow.UNFollow_User(ann, bob, Dbcs).Result)
        Assert.False(MyUserFollow.Follow_Status(ann, bob, Dbcs).Result)
        ' After ann unfollows, bob still follows ann, so bob's view of ann goes back to
        ' "Follower".
        Assert.Equal("Follower", MyUser.Get_UserRelation(bob, ann, Dbcs).status)
    End Sub

    <Fact>
    Public Sub WallPostIsStoredAndRead()
        ' ImageWithText is stored as walltype "3", and the lowercase "followers" is read back as
        ' the Followers value.
        Dim posted = MyUserWall.Set_wallDetails(MyUserWall.UserWallTypeEnum.ImageWithText, "Hello", "Body", "~/x", "77", "ann", "followers", Dbcs)
        Assert.True(posted.Result)
        Dim read = MyUserWall.Get_wallDetails(posted.Id, Dbcs)
        Assert.True(read.Result)
        Assert.Equal("3", read.walltype)
        Assert.Equal("Hello", read.heading)
        Assert.Equal("77", read.ImageID)
        Assert.Equal(MyUserWall.UserWallVisibleToEnum.Followers, read.VisibleTo)
        ' "1" is not an id that Set_wallDetails gives out, so the lookup fails.
        Assert.False(MyUserWall.Get_wallDetails("1", Dbcs).Result)
        ' A post whose visibility is Nothing and which has no image is still stored and can be
        ' read back.
        Dim unset = MyUserWall.Set_wallDetails(MyUserWall.UserWallTypeEnum.Text, "Hi", "Body", "~/y", "", "ann", Nothing, Dbcs)
        Assert.True(MyUserWall.Get_wallDetails(unset.Id, Dbcs).Result)
    End Sub
End Class
