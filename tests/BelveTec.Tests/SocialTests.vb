Imports ClassBelveTec
Imports Xunit

Public Class SocialTests
    <Fact>
    Public Sub ChatIsFoundInEitherOrderAndTakesMessages()
        Dim ann = NewMember(), bob = NewMember()
        Dim chat = UserChat.UserChat_Get(ann, bob, Dbcs)
        Assert.True(chat.Result)
        Assert.Equal(chat.ChatId, UserChat.UserChat_Get(bob, ann, Dbcs).ChatId)
        Assert.Equal(1, CInt(Scalar("select count(*) from Table_UserChat where First_UserID=@p0 or Second_UserID=@p0", ann)))
        Assert.True(UserChat.ChatMessage_Add(bob, "Hi Ann", chat.ChatId, Dbcs).Result)
        Assert.Equal("Hi Ann", Scalar("select Message from Table_UserChatMessage where ChatId=@p0", chat.ChatId))
        Assert.NotEqual(chat.ChatId, UserChat.UserChat_Create(ann, bob, Dbcs).ChatId)
    End Sub

    <Fact>
    Public Sub LikeNeedsASignedInMember()
        Assert.Equal("Please signin to use this function.", UserLike.UserLike_Add(2, UserLike.IsLikeEnum.IsLike, 1, 5, 0, Dbcs).My_Error_message)
        Dim ann = NewMember()
        Assert.True(UserLike.UserLike_Add(ann, UserLike.IsLikeEnum.IsDisLike, 1, 5, 0, Dbcs).Result)
        Assert.Equal("IsDisLike", Scalar("select IsLike from Table_UserLike where UserId=@p0", ann))
    End Sub

    <Fact>
    Public Sub NotificationsAreAddedAndCleared()
        Dim ann = NewMember(), bob = NewMember()
        Assert.True(UserNotification.Notification_Add(bob, ann, "Bob followed you", "~/User/bob", 0, Dbcs).Result)
        Assert.True(UserNotification.Notification_Add(bob, ann, "Bob liked", "~/x", 0, Dbcs).Result)
        Assert.False(UserNotification.Notification_Add(bob, ann, "No target", Nothing, 0, Dbcs).Result)
        Assert.Equal(2, CInt(Scalar("select count(*) from Table_UserNotification where Notify2UserID=@p0", ann)))
        UserNotification.Notification_ClearAll(ann, Dbcs)
        Assert.Equal(0, CInt(Scalar("select count(*) from Table_UserNotification where Notify2UserID=@p0", ann)))
    End Sub

    <Fact>
    Public Sub FollowsAreSeenFromEitherSide()
        Dim ann = NewMember(), bob = NewMember()
        Assert.False(UserRelation.UserRelation_FollowAction(ann, bob, "ann", "bob", UserRelation.FollowerActionEnum.Unfollow, Dbcs).Result)
        Assert.False(UserRelation.UserRelation_GetInOrder(ann, bob, Dbcs).Result)
        Assert.True(UserRelation.UserRelation_FollowAction(ann, bob, "ann", "bob", UserRelation.FollowerActionEnum.Follow, Dbcs).Result)
        Assert.Equal(UserRelation.FollowStatusEnum.Following, UserRelation.UserRelation_GetInOrder(ann, bob, Dbcs).FollowStatus)
        Dim fromBob = UserRelation.UserRelation_GetInOrder(bob, ann, Dbcs)
        Assert.Equal(UserRelation.FollowStatusEnum.Follower, fromBob.FollowStatus)
        Assert.Equal(UserRelation.FollowStatusEnum.Following, fromBob.DB_FollowStatus)
        Assert.Equal(ann, fromBob.DB_First_UserId)
        UserRelation.UserRelation_FollowAction(bob, ann, "bob", "ann", UserRelation.FollowerActionEnum.Follow, Dbcs)
        Assert.Equal(UserRelation.FollowStatusEnum.Connected, UserRelation.UserRelation_GetInOrder(ann, bob, Dbcs).FollowStatus)
        UserRelation.UserRelation_FollowAction(bob, ann, "bob", "ann", UserRelation.FollowerActionEnum.Unfollow, Dbcs)
        Assert.Equal(UserRelation.FollowStatusEnum.Following, UserRelation.UserRelation_GetInOrder(ann, bob, Dbcs).FollowStatus)
        UserRelation.UserRelation_FollowAction(ann, bob, "ann", "bob", UserRelation.FollowerActionEnum.Unfollow, Dbcs)
        UserRelation.UserRelation_FollowAction(bob, ann, "bob", "ann", UserRelation.FollowerActionEnum.Follow, Dbcs)
        Assert.Equal(UserRelation.FollowStatusEnum.Following, UserRelation.UserRelation_GetInOrder(bob, ann, Dbcs).FollowStatus)
        Assert.Equal(UserRelation.FollowStatusEnum.Follower, UserRelation.UserRelation_GetInOrder(ann, bob, Dbcs).FollowStatus)
    End Sub

    <Fact>
    Public Sub FriendshipTakesOnlyItsAllowedSteps()
        Dim ann = NewMember(), bob = NewMember()
        Dim action = Function(first As Long, second As Long, what As UserRelation.FriendActionEnum) UserRelation.UserRelation_FriendAction(first, second, "a", "b", what, Dbcs)
        Assert.Equal("Wrong Action Sent 1", action(ann, bob, UserRelation.FriendActionEnum.Accept_Friend_Request).My_Error_message)
        Assert.True(action(ann, bob, UserRelation.FriendActionEnum.Add_Friend).Result)
        Assert.Equal(UserRelation.FriendStatusEnum.RequestSent, UserRelation.UserRelation_GetInOrder(ann, bob, Dbcs).FriendStatus)
        Assert.Equal(UserRelation.FriendStatusEnum.RequestReceived, UserRelation.UserRelation_GetInOrder(bob, ann, Dbcs).FriendStatus)
        Assert.Equal("Wrong Action Sent 5", action(ann, bob, UserRelation.FriendActionEnum.Accept_Friend_Request).My_Error_message)
        Assert.Equal("Wrong Action Sent 3", action(bob, ann, UserRelation.FriendActionEnum.Cancel_Friend_Request).My_Error_message)
        Assert.True(action(bob, ann, UserRelation.FriendActionEnum.Reject_Friend_Request).Result)
        Assert.Equal(UserRelation.FriendStatusEnum.Unknown, UserRelation.UserRelation_GetInOrder(ann, bob, Dbcs).FriendStatus)
        Assert.Equal("Wrong Action Sent 7", action(bob, ann, UserRelation.FriendActionEnum.Remove_Friend).My_Error_message)
        Assert.True(action(bob, ann, UserRelation.FriendActionEnum.Add_Friend).Result)
        Assert.Equal(UserRelation.FriendStatusEnum.RequestSent, UserRelation.UserRelation_GetInOrder(bob, ann, Dbcs).FriendStatus)
        Assert.True(action(ann, bob, UserRelation.FriendActionEnum.Accept_Friend_Request).Result)
        Assert.Equal(UserRelation.FriendStatusEnum.Friend, UserRelation.UserRelation_GetInOrder(bob, ann, Dbcs).FriendStatus)
        Assert.Equal("Wrong Action Sent 2e", action(ann, bob, UserRelation.FriendActionEnum.Add_Friend).My_Error_message)
        Dim removed = action(bob, ann, UserRelation.FriendActionEnum.Remove_Friend)
        Assert.True(removed.Result)
        Assert.Equal("Action Sent 2s", removed.My_Error_message)
        Assert.Equal(UserRelation.FriendStatusEnum.Unknown, UserRelation.UserRelation_GetInOrder(ann, bob, Dbcs).FriendStatus)
    End Sub

    <Fact>
    Public Sub WallPostsAreAddedFeaturedCommentedAndDeleted()
        Dim ann = NewMember()
        Dim heading = Unique("Wall ")
        Assert.True(UserWall.UserWall_Add(heading, "Hello", 0, ann, ann, 777, 0, "", Dbcs).Result)
        Dim wallId = CLng(Scalar("select WallId from Table_UserWall where Heading=@p0", heading))
        Assert.Equal("Visible", Scalar("select Status from Table_UserWall where WallId=@p0", wallId))
        UserWall.UserWall_Set_Fetured(wallId, True, Dbcs)
        Assert.Equal("True", Scalar("select Featured from Table_UserWall where WallId=@p0", wallId))
        Assert.True(UserWallComment.UserWallCommentPost_Add("Nice", ann, wallId, Dbcs).Result)
        Assert.Equal("Nice", Scalar("select Comment from Table_UserWallComment where WallId=@p0", wallId))
        UserWall.UserWall_Delete(wallId, Dbcs)
        Assert.Equal(0, CInt(Scalar("select count(*) from Table_UserWall where WallId=@p0", wallId)))
        Dim blogId = NewMember()
        UserWall.UserWall_Add("One", "m", 0, ann, ann, blogId, 0, "", Dbcs)
        UserWall.UserWall_Add("Two", "m", 0, ann, ann, blogId, 0, "", Dbcs)
        Assert.True(UserWall.UserWall_DeleteAll(0, 0, 0, 0, blogId, Dbcs).Result)
        Assert.Equal(0, CInt(Scalar("select count(*) from Table_UserWall where Wall_BlogID=@p0", blogId)))
    End Sub
End Class
