Imports ClassBelveTec
Imports Xunit

''' <summary>
''' Every test builds its names and emails with Unique, so repeated runs against the same database
''' never collide with rows that earlier runs left behind.
''' </summary>
Public Class UserTests
    <Fact>
    Public Sub NamesFollowTheirRules()
        ' "Ann Lee" passes with seven characters, while "  Ann  " also has seven but is refused
        ' for length, so the blanks around a name are not counted.
        Assert.True(User.ValidUsername("Ann Lee").Result)
        Assert.Equal("Name must be 6 to 20 character lenth.", User.ValidUsername("  Ann  ").My_Error_message)
        ' A blank inside a display name is allowed, but a character such as '@' is not.
        Assert.Equal("Name must not contain special character.", User.ValidUsername("Ann@Lee").My_Error_message)
        ' Route names forbid blanks, and Unique("Ann_") gives 4 + 8 = 12 characters, inside 6 to
        ' 20 and not yet taken, so the duplicate check against the database passes too.
        Assert.True(User.ValidRoutUsername(Unique("Ann_"), Dbcs).Result)
        Assert.Equal("Name must not contain special character or blank space.", User.ValidRoutUsername("Ann Lee", Dbcs).My_Error_message)
        ' Twenty-one characters is one past the upper bound of 20.
        Assert.Equal("Name must be 6 to 20 character lenth.", User.ValidRoutUsername(New String("a"c, 21), Dbcs).My_Error_message)
    End Sub

    <Fact>
    Public Sub MemberJoinsSignsInAndIsManaged()
        ' The name holds a space so that the route name derived from it differs from the display
        ' name.
        Dim name = Unique("Ann ")
        Dim email = name.Replace(" ", "") & "@example.com"
        Dim created = User.Create_User(name, "pw1", User.UserType.Member, email, Dbcs)
        Assert.True(created.Result, created.Sys_Error_message)
        ' The route name is the display name with each space turned into an underscore.
        Assert.Equal(name.Replace(" ", "_"), created.RoutUserName)
        ' User ids are eight-digit numbers.
        Assert.InRange(created.UserID, 10000000L, 99999999L)
        ' The stored password is a "PBKDF2$" string rather than the plain "pw1".
        Assert.StartsWith("PBKDF2$", Scalar("select Password from table_user where UserID=@p0", created.UserID))
        Assert.Equal("Failed to login, Given email and password not matched.", User.SignIn_User(email, "bad", Dbcs).My_Error_message)
        Dim signedIn = User.SignIn_User(email, "pw1", Dbcs)
        Assert.Equal(created.UserID, signedIn.UserID)
        Assert.Equal(User.AccountStatus.Unverified, signedIn.AccountStatus)
        Assert.Equal("No", signedIn.EmailVerified)
        ' The last login date is backdated first, so that the refresh done by UserlogedinEntry can
        ' be seen.
        Scalar("update table_user set LastLogInDate='2000-01-01T00:00:00' where UserID=@p0", created.UserID)
        User.UserlogedinEntry(created.UserID, Dbcs)
        Assert.NotEqual("2000-01-01T00:00:00", Scalar("select LastLogInDate from table_user where UserID=@p0", created.UserID))
        Assert.Equal(created.UserID, User.UserEmailExist(email, Dbcs).UserID)
        Assert.False(User.UserEmailExist(Unique("none") & "@example.com", Dbcs).Result)
        Dim detail = User.UserDetail_UserID(created.UserID, Dbcs)
        Assert.Equal(name, detail.UserName)
        ' A member with no images gets the default file for both the avatar and the banner.
        Assert.Equal("DefaultUser.png", detail.UserImage.ImageFileName)
        Assert.Equal("DefaultUser.png", detail.BannerImage.ImageFileName)
        Assert.Equal(created.UserID, User.UserDetail_RoutUserName(created.RoutUserName, Dbcs).UserID)
        Assert.False(User.UserDetail_RoutUserName(Unique("none"), Dbcs).Result)
        Assert.False(User.User_ChangePassword(created.UserID, "bad", "pw2", Dbcs).Result)
        Assert.True(User.User_ChangePassword(created.UserID, "pw1", "pw2", Dbcs).Result)
        Assert.True(User.SignIn_User(email, "pw2", Dbcs).Result)
        Assert.True(User.User_ChangeUserType(created.UserID, User.UserType.Administrator, Dbcs).Result)
        Assert.True(User.AdminUserExist(Dbcs))
        Assert.Equal("AccountStatus Changed to Suspended", User.User_ChangeAccountStatus(created.UserID, User.AccountStatus.Suspended, Dbcs).My_Error_message)
        Assert.Equal(User.AccountStatus.Suspended, User.UserDetail_UserID(created.UserID, Dbcs).AccountStatus)
        ' The image row reuses the user id as its ImageID, so one number serves both links below.
        Scalar("insert into table_image (ImageID, ImageFileName) values(@p0, @p1)", created.UserID, "ann.png")
        Assert.True(User.User_AddImageId(created.UserID, created.UserID, Dbcs).Result)
        Assert.True(User.User_AddBannerImageId(created.UserID, created.UserID, Dbcs).Result)
        detail = User.UserDetail_UserID(created.UserID, Dbcs)
        Assert.Equal("ann.png", detail.UserImage.ImageFileName)
        Assert.Equal("ann.png", detail.BannerImage.ImageFileName)
        ' "1" matches no eight-digit user id, so the change and the image link report failure.
        Assert.False(User.User_ChangeUserType("1", User.UserType.Member, Dbcs).Result)
        Assert.False(User.User_AddImageId("1", 5, Dbcs).Result)
        ' Setting the banner id to 0 succeeds and leaves an empty file name, unlike the default
        ' file a new member starts with; lookups by id and by route name agree.
        Assert.True(User.User_AddBannerImageId(created.UserID, 0, Dbcs).Result)
        Assert.Equal("", User.UserDetail_UserID(created.UserID, Dbcs).BannerImage.ImageFileName)
        Assert.Equal("", User.UserDetail_RoutUserName(created.RoutUserName, Dbcs).BannerImage.ImageFileName)
    End Sub

    <Fact>
    Public Sub JoiningNeedsAFreeEmailAndAFreeRouteName()
        ' email starts as Nothing and is filled in by NewMember, which returns the new member's
        ' id.
        Dim email As String = Nothing
        Dim first = NewMember(email)
        ' A second account on an email already in use is refused.
        Assert.Equal("Account exist with this email. If you forget password, you can recover it by Email.", User.Create_User("Another one", "pw", User.UserType.Member, email, Dbcs).My_Error_message)
        Assert.Equal("Need a valid email to create account.", User.Create_User("Another one", "pw", User.UserType.Member, " ", Dbcs).My_Error_message)
        ' A three-character name fails the length rule even with an otherwise usable email.
        Assert.Equal("Name must be 6 to 20 character lenth.", User.Create_User("Ann", "pw", User.UserType.Member, "ann@example.com", Dbcs).My_Error_message)
        Dim name = User.UserDetail_UserID(first, Dbcs).UserName
        ' The same display name joins again; its underscored route name is already taken, so the
        ' new account's route name falls back to its own numeric id.
        Dim second = User.Create_User(name, "pw", User.UserType.Member, Unique("m") & "@example.com", Dbcs)
        Assert.True(second.Result)
        Assert.Equal(CStr(second.UserID), second.RoutUserName)
        Assert.Equal("It must be unique. Duplicate exist.", User.ValidRoutUsername(name.Replace(" ", "_"), Dbcs).My_Error_message)
    End Sub

    <Fact>
    Public Sub SocialSignInJoinsANewEmailAndVerifiesAKnownOne()
        Dim email = Unique("s") & "@example.com"
        ' A social sign-in with an unseen email creates the account and stores "555" as its
        ' Facebook_ID.
        Dim joined = User.SignIn_SocialUser(email, Unique("Social "), "555", "0", Dbcs)
        Assert.True(joined.Result, joined.Sys_Error_message)
        Assert.Equal(11111111L, joined.Imageid)
        ' An account made this way counts as email-verified at once.
        Assert.Equal("Yes", User.UserEmailExist(email, Dbcs).EmailVerified)
        Assert.Equal("555", Scalar("select Facebook_ID from table_user where UserID=@p0", joined.UserID))

        Dim known As String = Nothing
        Dim id = NewMember(known)
        ' For an email that already has an account, the given name is ignored: it signs into that
        ' account, marks it verified and replaces its Facebook_ID with "777".
        Dim signedIn = User.SignIn_SocialUser(known, "whoever", "777", "0", Dbcs)
        Assert.Equal(id, signedIn.UserID)
        Assert.Equal("Yes", signedIn.EmailVerified)
        Assert.Equal("Verified", Scalar("select AccountStatus from table_user where UserID=@p0", id))
        Assert.Equal("777", Scalar("select Facebook_ID from table_user where UserID=@p0", id))
    End Sub

    <Fact>
    Public Sub MailedCodeVerifiesTheEmail()
        ' The mail goes to port 25, where the test mail server drops it into the MAILDIR that
        ' MailTo reads.
        Dim service = ServiceEmail()
        Assert.True(service.Result)
        Assert.Equal("25", service.Port)
        Dim email As String = Nothing
        Dim id = NewMember(email)
        Assert.True(User.SendEmailVerificationMail(email, service, Dbcs).Result)
        ' The eight-digit verification code is read back out of the delivered mail.
        Dim code = Text.RegularExpressions.Regex.Match(MailTo(email), "Verification Code - (\d{8})").Groups(1).Value
        ' A value of 1 is not the code that was mailed, so verification fails.
        Assert.Equal("Email verification failed.", User.User_EmailVerifY(email, 1, Dbcs).My_Error_message)
        Assert.True(User.User_EmailVerifY(email, CLng(code), Dbcs).Result)
        Assert.Equal(User.AccountStatus.Verified, User.UserDetail_UserID(id, Dbcs).AccountStatus)
        ' No mail is sent for an email with no account.
        Assert.False(User.SendEmailVerificationMail(Unique("none") & "@example.com", service, Dbcs).Result)
    End Sub

    <Fact>
    Public Sub RecoveryMailsANewPassword()
        Dim email As String = Nothing
        NewMember(email, "secret9")
        Assert.True(User.SendPasswordRecoveryMail(email, ServiceEmail(), Dbcs).Result)
        Dim mail = MailTo(email)
        ' The mail carries a freshly made password, never the old one.
        Assert.DoesNotContain("secret9", mail)
        ' The new password is the run of non-blank characters after "New Password - ".
        Dim mailed = Text.RegularExpressions.Regex.Match(mail, "New Password - (\S+) ").Groups(1).Value
        Assert.True(User.SignIn_User(email, mailed, Dbcs).Result)
        ' Once a recovery mail has gone out, the old password no longer signs in.
        Assert.False(User.SignIn_User(email, "secret9", Dbcs).Result)
        Dim unknown = User.SendPasswordRecoveryMail(Unique("none") & "@example.com", ServiceEmail(), Dbcs)
        Assert.False(unknown.Result)
        Assert.StartsWith("This Email is not associate with any account.", unknown.My_Error_message)
    End Sub
End Class
