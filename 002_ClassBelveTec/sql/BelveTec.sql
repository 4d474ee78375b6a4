-- Schema of the BelveTec database (SQL Server), the tables that ClassBelveTec reads and writes.
CREATE TABLE table_image (
    ImageID bigint NOT NULL PRIMARY KEY,
    ImageFileName nvarchar(400)
);
-- The default picture that every member starts with.
INSERT INTO table_image (ImageID, ImageFileName) VALUES (11111111, 'DefaultUser.png');
CREATE TABLE table_user (
    UserID bigint NOT NULL PRIMARY KEY,
    UserName nvarchar(100),
    RoutUserName nvarchar(100) UNIQUE,
    Password nvarchar(100),
    UserType nvarchar(50),
    Email nvarchar(200),
    EmailVerified nvarchar(10) DEFAULT 'No',
    EmailVCode bigint,
    AccountStatus nvarchar(50) DEFAULT 'Unverified',
    JoinDate datetime,
    LastLogInDate datetime,
    Facebook_ID nvarchar(100),
    Twitter_ID nvarchar(100),
    Imageid bigint DEFAULT 11111111,
    BannerImageID bigint DEFAULT 11111111
);
CREATE TABLE Table_Websetting (
    SettingName nvarchar(100) NOT NULL PRIMARY KEY,
    SettingValue nvarchar(4000)
);
CREATE TABLE Table_Activity (
    ActivityId bigint NOT NULL PRIMARY KEY,
    Activity nvarchar(4000),
    ActivityDate datetime,
    UserID bigint,
    ActivityPoint bigint,
    ActivityImportance int,
    Activity_UserID bigint,
    Activity_WorkGroupID bigint,
    Activity_BlogBoardID bigint,
    Activity_BlogID bigint,
    Activity_ForumBoardID bigint,
    Activity_ForumID bigint,
    Activity_ErrorNum bigint,
    Activity_ErrorMessage nvarchar(4000)
);
CREATE TABLE Table_ErrorPublic (
    ErrorTime datetime,
    ErrorCode nvarchar(50),
    ErrorLocation nvarchar(4000),
    message nvarchar(4000)
);
CREATE TABLE Table_Blog (
    BlogId bigint NOT NULL PRIMARY KEY,
    Heading nvarchar(400),
    Highlight nvarchar(4000),
    Containt nvarchar(4000),
    BlogBoard_ID bigint,
    Imageid bigint,
    UserID bigint,
    PostDate datetime,
    Status nvarchar(50),
    ShowInHome nvarchar(10) DEFAULT 'No'
);
CREATE TABLE Table_BlogBoard (
    Board_Id bigint NOT NULL PRIMARY KEY,
    BoardName nvarchar(50),
    Description nvarchar(500),
    UserID bigint,
    Status nvarchar(50)
);
CREATE TABLE Table_BlogBoardUser (
    ID bigint NOT NULL PRIMARY KEY,
    Board_Id bigint,
    UserID bigint,
    Status nvarchar(20)
);
CREATE TABLE Table_Tag (
    TagId bigint NOT NULL PRIMARY KEY,
    TagName nvarchar(100) NOT NULL UNIQUE
);
CREATE TABLE Table_TagOfBlog (
    TagId bigint NOT NULL,
    BlogId bigint NOT NULL,
    PRIMARY KEY (TagId, BlogId)
);
CREATE TABLE table_forum (
    Forum_ID bigint NOT NULL PRIMARY KEY,
    Heading nvarchar(100),
    Drescption nvarchar(500),
    ForumBoard_ID bigint,
    VisibleTo nvarchar(50),
    CreateDate datetime,
    UserID bigint,
    Status nvarchar(50) DEFAULT 'Active',
    ShowInHome nvarchar(10) DEFAULT 'No'
);
CREATE TABLE table_ForumBoard (
    Board_Id bigint NOT NULL PRIMARY KEY,
    BoardName nvarchar(50),
    Description nvarchar(500),
    UserID bigint,
    WorkGroupID bigint DEFAULT 0,
    CreateDate datetime,
    Status nvarchar(50) DEFAULT 'Active',
    StatusLockedByWebAdmin nvarchar(10) DEFAULT 'No',
    StatusLockedByOwner nvarchar(10) DEFAULT 'No'
);
CREATE TABLE table_ForumBoardUser (
    ID bigint NOT NULL PRIMARY KEY,
    Board_Id bigint,
    UserID bigint,
    Status nvarchar(20)
);
CREATE TABLE table_ForumTopic (
    Topic_ID bigint NOT NULL PRIMARY KEY,
    Heading nvarchar(400),
    Body nvarchar(4000),
    UserID bigint,
    PostDate datetime,
    Forum_ID bigint,
    VisibleTo nvarchar(50),
    Tag nvarchar(400),
    Status nvarchar(50) DEFAULT 'Active'
);
CREATE TABLE table_PictureAlbum (
    Album_ID bigint NOT NULL PRIMARY KEY,
    AlbumName nvarchar(100),
    Description nvarchar(500),
    PictureBoard_id bigint,
    CoverImageID bigint,
    VisibleTo nvarchar(50),
    CreateDate datetime,
    UserID bigint,
    Status nvarchar(50) DEFAULT 'Active'
);
CREATE TABLE Table_UserChat (
    ChatId bigint NOT NULL PRIMARY KEY,
    First_UserID bigint,
    Second_UserID bigint,
    Status nvarchar(50)
);
CREATE TABLE Table_UserChatMessage (
    MessageId bigint NOT NULL PRIMARY KEY,
    UserID bigint,
    Message nvarchar(4000),
    PostDate datetime,
    ChatId bigint
);
CREATE TABLE Table_UserLike (
    LikeId bigint NOT NULL PRIMARY KEY,
    UserId bigint,
    IsLike nvarchar(20),
    Vote bigint,
    WallID bigint,
    WallCommentID bigint,
    PostDate datetime
);
CREATE TABLE Table_UserNotification (
    NotificationID bigint NOT NULL PRIMARY KEY,
    UserID bigint,
    Notify2UserID bigint,
    Notification nvarchar(4000),
    TargetURL nvarchar(400),
    ImageID bigint,
    NotifyDate datetime
);
CREATE TABLE Table_UserRelation (
    RelationID bigint NOT NULL PRIMARY KEY,
    First_UserId bigint,
    Second_UserId bigint,
    First_UserName nvarchar(100),
    Second_UserName nvarchar(100),
    FollowStatus nvarchar(20),
    FriendStatus nvarchar(20),
    Date_Follow datetime,
    Date_Friend datetime
);
CREATE TABLE Table_UserWall (
    WallId bigint NOT NULL PRIMARY KEY,
    Heading nvarchar(400),
    Message nvarchar(4000),
    PostDate datetime,
    ImageId bigint,
    UserID bigint,
    Wall_UserID bigint,
    Wall_BlogID bigint,
    Wall_ImageID bigint,
    Status nvarchar(20),
    Preview_Type nvarchar(20),
    Preview_Heading nvarchar(400),
    Preview_TargetURL nvarchar(400),
    Preview_BodyText nvarchar(4000),
    Wall_WorkGroupID bigint DEFAULT 0,
    Wall_ForumBoardID bigint DEFAULT 0,
    Wall_ForumId bigint DEFAULT 0,
    Wall_BlogBoardID bigint DEFAULT 0,
    Featured nvarchar(10) DEFAULT 'False'
);
CREATE TABLE Table_UserWallComment (
    WallCommentId bigint NOT NULL PRIMARY KEY,
    WallId bigint,
    Comment nvarchar(4000),
    UserID bigint,
    PostDate datetime
);
