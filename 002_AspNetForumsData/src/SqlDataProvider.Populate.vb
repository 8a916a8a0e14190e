''' <summary>
''' The readers' rows turned into the forum's objects, by the columns the stored procedures return.
''' </summary>
Partial Public Class SqlDataProvider

    ''' <summary>
    ''' Only the Application and ForumsDisabled columns are read directly; every other site value
    ''' comes from the Hashtable that BinaryFormatter rebuilds from the Settings byte column, so
    ''' that column must hold a serialized Hashtable or the cast fails.
    ''' </summary>
    Private Shared Function PopulateSiteSettingsFromIDataReader(ByVal dr As IDataReader) As SiteSettings
        Dim siteSettings As New SiteSettings()
        siteSettings.SiteDomain = CStr(dr("Application"))
        siteSettings.ForumsDisabled = CBool(dr("ForumsDisabled"))
        siteSettings.Settings = CType(New BinaryFormatter().Deserialize(New MemoryStream(CType(dr("Settings"), Byte()))), Hashtable)
        Return siteSettings
    End Function

    ''' <summary>
    ''' Only the ThreadID, ForumID and PostDate columns are read, so other Thread properties keep
    ''' whatever value a new Thread has; the search tests read only ThreadID.
    ''' </summary>
    Private Shared Function PopulateThreadFromIDataReader(ByVal dr As IDataReader) As Thread
        Dim thread As New Thread()
        thread.ThreadID = CInt(dr("ThreadID"))
        thread.ForumID = CInt(dr("ForumID"))
        thread.PostDate = CDate(dr("PostDate"))
        Return thread
    End Function

    ''' <summary>
    ''' Each listed column must be present and non-null: CInt, CStr, CDate and CBool throw on
    ''' DBNull, and a missing column name fails the indexer.
    ''' </summary>
    Private Shared Function PopulatePostFromIDataReader(ByVal dr As IDataReader) As Post
        Dim post As New Post()
        post.PostID = CInt(dr("PostID"))
        post.ThreadID = CInt(dr("ThreadID"))
        post.ForumID = CInt(dr("ForumID"))
        post.Subject = CStr(dr("Subject"))
        post.Body = CStr(dr("Body"))
        post.PostDate = CDate(dr("PostDate"))
        ' Only the author's ID is copied, into the User object the new Post already holds; no
        ' other user column is read here.
        post.User.UserID = CInt(dr("UserID"))
        post.IsLocked = CBool(dr("IsLocked"))
        post.IsElite = CBool(dr("IsElite"))
        post.IsReplace = CBool(dr("IsReplace"))
        Return post
    End Function

    ' The posts waiting to be indexed come back with the same columns as any other post.
    Private Shared Function PopulatePostSetFromIDataReader(ByVal dr As IDataReader) As Post
        Return PopulatePostFromIDataReader(dr)
    End Function

    ''' <summary>
    ''' Only ID, site and name are filled; the moderator test reads Name to check which forums a
    ''' user may moderate.
    ''' </summary>
    Private Shared Function PopulateForumFromIDataReader(ByVal dr As IDataReader) As Forum
        Dim forum As New Forum()
        forum.ForumID = CInt(dr("ForumID"))
        forum.SiteID = CInt(dr("SiteID"))
        forum.Name = CStr(dr("Name"))
        Return forum
    End Function

End Class
