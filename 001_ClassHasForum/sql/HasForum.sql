-- Schema of the HasForum database (SQL Server), the tables that ClassHasForum reads and writes.
CREATE TABLE table_websettings (
    setting nvarchar(100) NOT NULL PRIMARY KEY,
    value nvarchar(4000),
    Dvalue nvarchar(4000),
    Enabled nvarchar(10) DEFAULT 'True',
    Drescption nvarchar(500) DEFAULT ''
);
CREATE TABLE table_Activity (
    Id bigint NOT NULL PRIMARY KEY,
    UserName nvarchar(100),
    ActivityType nvarchar(50),
    ActivityLocation nvarchar(400),
    Activity nvarchar(4000),
    ActivityTime datetime
);
CREATE TABLE table_user (
    UserName nvarchar(100) NOT NULL PRIMARY KEY,
    Password nvarchar(100),
    UserType nvarchar(50),
    Email nvarchar(200),
    EmailVerified nvarchar(10) DEFAULT 'No',
    EmailVCode nvarchar(20),
    AccountStatus nvarchar(50) DEFAULT 'Unverified'
);
CREATE TABLE table_EmailAddress (
    EmailName nvarchar(100) NOT NULL PRIMARY KEY,
    EmailAddress nvarchar(200),
    Host nvarchar(200),
    Port nvarchar(10),
    [User] nvarchar(100),
    Password nvarchar(100)
);
CREATE TABLE table_userFollowers (
    Id bigint NOT NULL PRIMARY KEY,
    UserName nvarchar(100),
    FollowerName nvarchar(100)
);
CREATE TABLE table_UserWall (
    Id bigint NOT NULL PRIMARY KEY,
    WallType nvarchar(10),
    Heading nvarchar(400),
    Body nvarchar(4000),
    TargetURL nvarchar(400),
    ImageId nvarchar(20),
    UserName nvarchar(100),
    VisibleTo nvarchar(50),
    PostDate datetime
);
CREATE TABLE table_forum (
    ForumRoutHeading nvarchar(200) NOT NULL PRIMARY KEY,
    ForumName nvarchar(200),
    Drescption nvarchar(4000),
    Board nvarchar(100),
    VisibleTo nvarchar(50),
    CreateDate datetime,
    UserName nvarchar(100),
    Status nvarchar(50) DEFAULT 'Active'
);
CREATE TABLE table_topic (
    TopicRoutHeading nvarchar(200) NOT NULL PRIMARY KEY,
    Heading nvarchar(200),
    Body nvarchar(4000),
    UserName nvarchar(100),
    PostDate datetime,
    ForumRoutHeading nvarchar(200),
    VisibleTo nvarchar(50),
    Status nvarchar(50) DEFAULT 'Active'
);
CREATE TABLE table_topictag (
    Tag nvarchar(100),
    TopicRoutHeading nvarchar(200)
);
CREATE TABLE table_topicreply (
    Id bigint NOT NULL PRIMARY KEY,
    TopicRoutHeading nvarchar(200)
);
CREATE TABLE table_Menu (
    MenuID bigint NOT NULL PRIMARY KEY,
    MenuText nvarchar(200),
    MenuTarget nvarchar(400),
    MenuPosition int,
    ParentId bigint,
    menuDept int,
    menuvaluepath nvarchar(400),
    MenuGroup nvarchar(100)
);
CREATE TABLE table_CustomPage (
    RoutHeading nvarchar(200) NOT NULL PRIMARY KEY,
    Heading nvarchar(100),
    MetaTitle nvarchar(100),
    MetaDrescption nvarchar(500),
    Metakeyword nvarchar(100),
    PageBody nvarchar(4000),
    UserName nvarchar(100),
    MasterLayout nvarchar(200),
    PostDate datetime
);
