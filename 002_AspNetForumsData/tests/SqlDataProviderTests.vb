''' <summary>
''' Installs the schema through ExecuteScript on the SQL Server stand-in, then writes the forum
''' data that the tests read.
''' </summary>
Public Class DatabaseFixture

    ''' <summary>
    ''' ForumsDataProvider.Instance() must yield a SqlDataProvider, or the cast throws when the
    ''' fixture is built and every test in the class fails.
    ''' </summary>
    Public ReadOnly Provider As SqlDataProvider = CType(ForumsDataProvider.Instance(), SqlDataProvider)
    ''' <summary>
    ''' The text ExecuteScript returned for the schema install; the first test takes an empty string
    ''' to mean the install had no errors.
    ''' </summary>
    Public ReadOnly InstallResult As String

    Public Sub New()
        ' The install script is read from the test output folder and must run before the inserts
        ' below, since they need its tables.
        InstallResult = Provider.ExecuteScript(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "00.00.00.SqlDataProvider")), True)
        ' Statements are joined with GO lines, the batch separator ExecuteScript splits on. Data:
        ' forums 1 and 2 are in site 1, forum 3 in site 2; user 7 moderates forums 1 and 3;
        ' threads are dated now, 10 and 40 days back; posts 10–12 are unapproved, with subjects b,
        ' a, c dated the 2nd, 3rd and 1st, so subject order and date order differ.
        Provider.ExecuteScript(String.Join(vbCrLf & "GO" & vbCrLf, New String() {
            "INSERT INTO forums_Forums (ForumID, SiteID, Name) VALUES (1, 1, 'General'), (2, 1, 'News'), (3, 2, 'Elsewhere')",
            "INSERT INTO forums_Moderators (UserID, ForumID) VALUES (7, 1), (7, 3)",
            "INSERT INTO forums_Threads (ThreadID, ForumID, UserID, PostDate, ThreadDate, TotalViews, TotalReplies) VALUES (1, 1, 5, getdate(), getdate(), 30, 1), (2, 2, 6, getdate(), DATEADD(day, -10, getdate()), 10, 5), (3, 1, 6, getdate(), DATEADD(day, -40, getdate()), 20, 3)",
            "INSERT INTO forums_Posts (PostID, ThreadID, ForumID, UserID, PostLevel, Subject, Body, PostDate) VALUES (1, 1, 1, 5, 1, 'Hello world', 'hello there', getdate()), (2, 2, 2, 6, 1, 'world news', 'news', getdate()), (3, 3, 1, 6, 1, 'Old world', 'old', getdate()), (4, 1, 1, 6, 2, 'Re: Hello world', 'reply', getdate())",
            "INSERT INTO forums_Posts (PostID, ThreadID, ForumID, UserID, PostLevel, Subject, Body, PostDate, IsApproved) VALUES (10, 1, 1, 8, 2, 'b', 'x', '2026-01-02', 0), (11, 1, 1, 8, 2, 'a', 'x', '2026-01-03', 0), (12, 1, 1, 8, 2, 'c', 'x', '2026-01-01', 0)"}))
    End Sub

    ''' <summary>
    ''' Each call opens and disposes its own connection, and returns the first column of the first
    ''' row, which the tests use to check tables directly.
    ''' </summary>
    Public Function Scalar(ByVal sql As String) As Object
        Using cn As New SqlConnection(Provider.ConnectionString)
            cn.Open()
            Return New SqlCommand(sql, cn).ExecuteScalar()
        End Using
    End Function

End Class

''' <summary>
''' With IClassFixture, xUnit builds one DatabaseFixture for the whole class, so every test shares
''' one database and sees rows and flags that other tests wrote.
''' </summary>
Public Class SqlDataProviderTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly db As DatabaseFixture
    Private ReadOnly provider As SqlDataProvider

    Public Sub New(ByVal fixture As DatabaseFixture)
        db = fixture
        provider = fixture.Provider
    End Sub

    <Fact>
    Public Sub InstallScriptRunsInOneTransaction()
        Assert.Equal("", db.InstallResult)
        Dim reader As IDataReader = provider.GetDatabaseVersion()
        Assert.True(reader.Read())
        reader.Close()

        ' The second batch fails on a missing table, so a non-empty error text comes back and
        ' forum 50 is absent: the first batch was rolled back with it.
        Assert.NotEqual("", provider.ExecuteScript("INSERT INTO forums_Forums (ForumID, SiteID, Name) VALUES (50, 9, 'kept?')" & vbCrLf & "GO" & vbCrLf & "INSERT INTO forums_Missing VALUES (1)", True))
        Assert.Equal(0, CInt(db.Scalar("SELECT COUNT(*) FROM forums_Forums WHERE ForumID = 50")))

        ' The {IgnoreError} prefix keeps that batch's failure out of the result, so the text is
        ' empty and forum 51 is committed.
        Assert.Equal("", provider.ExecuteScript("INSERT INTO forums_Forums (ForumID, SiteID, Name) VALUES (51, 9, 'kept')" & vbCrLf & "GO" & vbCrLf & "{IgnoreError}INSERT INTO forums_Missing VALUES (1)", True))
        Assert.Equal(1, CInt(db.Scalar("SELECT COUNT(*) FROM forums_Forums WHERE ForumID = 51")))
    End Sub

    <Fact>
    Public Sub DatabaseVersionIsUpdatedAndFound()
        provider.UpdateDatabaseVersion(1, 2, 3)
        Dim found As IDataReader = provider.FindDatabaseVersion(1, 2, 3)
        Assert.True(found.Read())
        found.Close()
        found = provider.FindDatabaseVersion(9, 9, 9)
        Assert.False(found.Read())
        found.Close()
        Dim current As IDataReader = provider.GetDatabaseVersion()
        current.Read()
        ' GetDatabaseVersion returns the version that UpdateDatabaseVersion wrote last, as
        ' separate Major, Minor and Build columns.
        Assert.Equal("1.2.3", current("Major") & "." & current("Minor") & "." & current("Build"))
        current.Close()
    End Sub

    <Fact>
    Public Sub AllSiteSettingsAreLoaded()
        For Each domain As String In New String() {"one.test", "two.test"}
            Dim settings As New SiteSettings()
            settings.SiteDomain = domain
            ' Both domains are eight characters long, so each saved site gets an AvatarWidth of 8,
            ' which is checked after the reload.
            settings.AvatarWidth = domain.Length
            settings.Save()
        Next
        Dim all As ArrayList = provider.LoadAllSiteSettings()
        Assert.Equal(New String() {"one.test", "two.test"}, all.Cast(Of SiteSettings)().Select(Function(s) s.SiteDomain).ToArray())
        Assert.Equal(8, CType(all(1), SiteSettings).AvatarWidth)
    End Sub

    Private Function Search(ByVal word As String, ByVal sort As ReturnSortEnum, Optional ByVal pageIndex As Integer = 0, Optional ByVal forums As String = Nothing, Optional ByVal userID As Integer = 0, Optional ByVal dateBound As Integer = 0, Optional ByVal rule As RegexRule = RegexRule.Contains) As String
        Dim options As New SearchOption()
        options.Word = word
        options.ReturnSort = sort
        options.ForumSearch = forums
        options.UserID = userID
        options.DateBound = dateBound
        options.RegexBody = rule
        ' Page size is fixed at 2; the result is flattened to "thread IDs/total records".
        Dim result As SearchResultSet = provider.GetSearchResults(pageIndex, 2, userID, options)
        Return String.Join(",", result.Threads.Cast(Of Thread)().Select(Function(t) t.ThreadID)) & "/" & result.TotalRecords
    End Function

    <Fact>
    Public Sub SearchFiltersSortsAndPages()
        ' "world" matches posts in threads 1, 2 and 3; newest thread first gives 1,2 on page 0 and
        ' 3 on page 1, with a total of 3 on both pages.
        Assert.Equal("1,2/3", Search("world", ReturnSortEnum.Created))
        Assert.Equal("3/3", Search("world", ReturnSortEnum.Created, 1))
        ' Exact needs the whole subject to match, so "Re: Hello world" does not count and only
        ' thread 1 is found.
        Assert.Equal("1/1", Search("Hello world", ReturnSortEnum.Created, rule:=RegexRule.Exact))
        ' A trailing comma in the forum list is accepted; only forum 2's thread is returned.
        Assert.Equal("2/1", Search("world", ReturnSortEnum.Created, forums:="2,"))
        ' A 30-day bound drops thread 3, whose thread date is 40 days back.
        Assert.Equal("1,2/2", Search("world", ReturnSortEnum.Created, forums:="1,2", dateBound:=30))
        ' An empty word with user 6 returns the threads user 6 started (2 and 3), not thread 1,
        ' where user 6 only replied; 20 views put 3 before 10 views.
        Assert.Equal("3,2/2", Search("", ReturnSortEnum.MostViewed, userID:=6))
        ' Thread 2's 5 replies put it ahead of thread 1's single reply; thread 3 falls outside the
        ' 30-day bound.
        Assert.Equal("2,1/2", Search("world", ReturnSortEnum.MostReplies, dateBound:=30))
        ' No word and no user leaves nothing to search on, and ForumException with NoResultSet is
        ' thrown.
        Dim e As ForumException = Assert.Throws(Of ForumException)(Function() Search("", ReturnSortEnum.Created))
        Assert.Equal(ForumExceptionType.NoResultSet, e.ExceptionType)
    End Sub

    <Fact>
    Public Sub IgnoreWordsAreCreatedListedAndDeleted()
        provider.CreateDeleteSearchIgnoreWords(New ArrayList(New String() {"the", "and"}), DataProviderAction.Create)
        ' GetSearchIgnoreWords keys each word by its String.GetHashCode value.
        Assert.Equal("the", provider.GetSearchIgnoreWords()("the".GetHashCode()))
        provider.CreateDeleteSearchIgnoreWords(New ArrayList(New String() {"the"}), DataProviderAction.Delete)
        Dim words As Hashtable = provider.GetSearchIgnoreWords()
        Assert.Equal(New Object() {"and"}, words.Values.Cast(Of Object)().ToArray())
    End Sub

    <Fact>
    Public Sub PostsAreIndexedWithTheirWordRank()
        ' Posts 1 and 2 are the first two posts waiting to be indexed.
        Dim waiting As PostSet = provider.SearchReindexPosts(2)
        Assert.Equal(New Integer() {1, 2}, waiting.Posts.Cast(Of Post)().Select(Function(p) p.PostID).ToArray())
        Dim words As New Hashtable()
        Dim hello As New Word()
        hello.Name = "hello"
        hello.Occurrences = 1
        words("hello".GetHashCode()) = hello
        provider.InsertIntoSearchBarrel(words, CType(waiting.Posts(0), Post), 2)
        Assert.Equal(1.5, CDbl(db.Scalar("SELECT Weight FROM forums_SearchBarrel WHERE Word = 'hello' AND PostID = 1")))
        ' Once post 1 has barrel rows, it no longer waits, so post 2 comes first.
        Assert.Equal(2, CType(provider.SearchReindexPosts(2).Posts(0), Post).PostID)
    End Sub

    <Fact>
    Public Sub ModeratorsSeeTheirForumsAndWaitingPosts()
        ' User 7 also moderates forum 3, but it belongs to site 2, so only General is listed for
        ' site 1.
        Assert.Equal(New String() {"General"}, provider.GetForumsToModerate(1, 7).Cast(Of Forum)().Select(Function(f) f.Name).ToArray())
        Dim bySubject As PostSet = provider.GetPostsToModerate(1, 0, 2, 1, 0, 7, True)
        ' With these arguments the unapproved posts come back by subject, a and b on page 0, while
        ' TotalRecords still counts all three.
        Assert.Equal(New String() {"a", "b"}, bySubject.Posts.Cast(Of Post)().Select(Function(p) p.Subject).ToArray())
        Assert.Equal(3, bySubject.TotalRecords)
        Assert.Equal("c", CType(provider.GetPostsToModerate(1, 1, 2, 1, 0, 7, True).Posts(0), Post).Subject)
        ' Swapping the two ordering arguments puts a first, the latest-dated of the three.
        Assert.Equal("a", CType(provider.GetPostsToModerate(1, 0, 2, 0, 1, 7, True).Posts(0), Post).Subject)
        ' User 8 moderates no forum, so no posts come back.
        Assert.Empty(provider.GetPostsToModerate(1, 0, 2, 0, 0, 8, True).Posts)
    End Sub

    <Fact>
    Public Sub PostAndThreadFlagsToggle()
        ' The same third post of a five-post page is read again after each toggle, so the page
        ' order must not change when only its flags do.
        Dim post As Post = CType(provider.GetPostsToModerate(1, 0, 5, 1, 0, 7, False).Posts(2), Post)
        provider.TogglePostSettings(ModeratePostSetting.IsLocked, post, 7)
        provider.TogglePostSettings(ModeratePostSetting.IsAnnouncement, post, 7)
        post = CType(provider.GetPostsToModerate(1, 0, 5, 1, 0, 7, False).Posts(2), Post)
        ' After the IsLocked and IsAnnouncement toggles, the post must show IsLocked set and
        ' IsElite still clear.
        Assert.True(post.IsLocked And Not post.IsElite)
        provider.TogglePostSettings(ModeratePostSetting.IsLocked, post, 7)
        Assert.False(CType(provider.GetPostsToModerate(1, 0, 5, 1, 0, 7, False).Posts(2), Post).IsLocked)

        Dim thread As New Thread()
        ' Only PostID is set; post 4 belongs to thread 1, so the toggles land on forums_Threads
        ' row 1.
        thread.PostID = 4
        provider.ToggleThreadSettings(ModeratePostSetting.IsSticky, "admin", thread, "important")
        Assert.Equal("True/False", db.Scalar("SELECT IsSticky FROM forums_Threads WHERE ThreadID = 1").ToString() & "/" & db.Scalar("SELECT IsAnnouncement FROM forums_Threads WHERE ThreadID = 1").ToString())
        ' With IsSticky set to True on the object, the next IsSticky toggle clears the flag, as
        ' the last assertion expects.
        thread.IsSticky = True
        provider.ToggleThreadSettings(ModeratePostSetting.IsSticky, "admin", thread, "done")
        provider.ToggleThreadSettings(ModeratePostSetting.IsAnnouncement, "admin", thread, "news")
        Assert.Equal("False/True", db.Scalar("SELECT IsSticky FROM forums_Threads WHERE ThreadID = 1").ToString() & "/" & db.Scalar("SELECT IsAnnouncement FROM forums_Threads WHERE ThreadID = 1").ToString())
    End Sub

End Class
