Imports ClassHasForum
Imports ClassBelveTec

''' <summary>
''' Does what a site does with a few of the libraries' calls and prints what each returns.
''' Arguments: the HasForum and the BelveTec connection strings.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim forumDb = If(args.Length > 0, args(0), "Data Source=127.0.0.1,1433;Initial Catalog=HasForum;User ID=sa;Password=x")
        Dim belveTecDb = If(args.Length > 1, args(1), "Data Source=127.0.0.1,1433;Initial Catalog=BelveTec;User ID=sa;Password=x")
        Dim stamp = DateTime.Now.ToString("HHmmss")

        Console.WriteLine("HasForum")
        For Each setting In {"SiteName", "CaptchaEnabled", "ForumCanCreate", "TopicCanCreate", "TopicReplyCanPost", "HomeWelcomeNote", "MenuTopVisible"}
            MyWebSettings.Insert_websetting(setting, setting & " value", forumDb)
        Next
        Dim required = MyWebSettings.GetRequired_websettings(forumDb)
        Console.WriteLine("  required settings: {0}, site name {1}", required.Result, required.SiteName)
        Dim name = "ann" & stamp
        Console.WriteLine("  Create_User: {0}", MyUser.Create_User(name, "secret", "Member", name & "@example.com", forumDb).Result)
        Dim member = MyUser.SignIn_User(name, "secret", forumDb)
        Console.WriteLine("  SignIn_User: {0}, e-mail {1}, status {2}", member.Result, member.Email, member.AccountStatus)
        Dim forum = MyForum.Create_Forum("Help Desk " & stamp, "Questions and answers", "Main", name, "EveryOne", forumDb)
        Console.WriteLine("  Create_Forum: {0}, route {1}", forum.Result, forum.ForumRoutHeading)
        Dim topic = MyTopic.Create_Topic("First topic " & stamp, "Hello", name, forum.ForumRoutHeading, "EveryOne", "news", forumDb)
        Console.WriteLine("  Create_Topic: {0}, route {1}, topics in forum {2}", topic.Result, topic.TopicRoutHeading, MyTopic.TopicCountByForum(forum.ForumRoutHeading, forumDb).OutPutString)

        Console.WriteLine("BelveTec")
        Dim bob = ClassBelveTec.User.Create_User("Bob Lee " & stamp, "secret", ClassBelveTec.User.UserType.Member, "bob" & stamp & "@example.com", belveTecDb)
        Console.WriteLine("  Create_User: {0}, id {1}, route name {2}", bob.Result, bob.UserID, bob.RoutUserName)
        Dim post = Blog.Blog_Add("Bob's first post", "A start", "Hello from Bob", 0, 0, bob.UserID, belveTecDb)
        Console.WriteLine("  Blog_Add: {0}, id {1}", post.Result, post.BlogId)
        Dim read = Blog.Blog_Get(post.BlogId, belveTecDb)
        Console.WriteLine("  Blog_Get: {0}, heading {1}, posted {2:yyyy-MM-dd HH:mm:ss}", read.Result, read.Heading, read.PostDate)
    End Sub
End Module
