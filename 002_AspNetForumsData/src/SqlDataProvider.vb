' Implements the forum data provider on SQL Server: settings, search and moderation data live in
' the database and are reached through stored procedures, mostly via raw SqlCommand objects and
' sometimes via SqlHelper. The constructor reads the database owner, connection string and
' provider folder from the default provider's configuration, and every other member builds on
' those values. Most methods get an unopened connection from GetSqlConnection, open it, read or
' write, then close it and dispose it in a Finally block. ExecuteScript and GetProviderPath
' together run the install script when the version stored procedure cannot be called.
Imports System
Imports System.IO
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization.Formatters.Binary
Imports AspNetForums.Components
Imports AspNetForums.Configuration
Imports AspNetForums.Enumerations
Imports Microsoft.ApplicationBlocks.Data


#Region " SQL Data Provider "

''' <summary>
''' SQL Implementation of <see cref="ForumsDataProvider" />.
''' </summary>
Partial Public Class SqlDataProvider

    Inherits ForumsDataProvider

    ''' <summary>
    ''' Shared across all instances and starts out False.
    ''' </summary>
    Private Shared Debug As Boolean = False


    ''' <summary>
    ''' "dbo" holds only until the constructor runs, because the constructor always overwrites it
    ''' with the configured databaseOwner attribute.
    ''' </summary>
    Private _databaseOwner As String = "dbo"
    Private _connectionString As String

    ''' <summary>
    ''' Field initializers run before the constructor body, so this configuration is already loaded
    ''' when New looks up the default provider.
    ''' </summary>
    Private forumsConfig As ForumConfiguration = ForumConfiguration.GetConfig()

    Private _providerPath As String

    ''' <summary>
    ''' Provider constructor.
    ''' </summary>
    ''' <remarks>
    ''' Using provider model, load the web.config "provider" element values into the provider.
    ''' </remarks>
    Public Sub New()

        ' Get the configured provider information from the Web.config file
        Dim Provider As Provider = DirectCast(forumsConfig.Providers(forumsConfig.DefaultProvider), Provider)

        ' These three attributes come from the default provider entry, and every stored procedure
        ' name and connection below depends on them.
        _databaseOwner = Provider.Attributes("databaseOwner")
        _connectionString = Provider.Attributes("connectionString")
        _providerPath = Provider.Attributes("providerPath")


    End Sub

    '' Return the full path to this Provider's Providers folder (contains Install/Upgrade scripts)
    Public ReadOnly Property ProviderPath() As String
        Get
            Return _providerPath
        End Get
    End Property

    ''' <summary>
    ''' Only builds the connection and does not open it; a failure in the SqlConnection constructor
    ''' becomes a ForumException with a generic message, and the caller is responsible for opening
    ''' and disposing the connection.
    ''' </summary>
    Private Function GetSqlConnection() As SqlConnection
        Try
            Return New SqlConnection(ConnectionString)
        Catch
            Throw New ForumException(ForumExceptionType.GeneralException, "SQL Connection String is invalid.")

        End Try
    End Function

    Public ReadOnly Property DatabaseOwner() As String
        Get
            Return _databaseOwner
        End Get
    End Property

    Public ReadOnly Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
    End Property

    ''' <summary>
    ''' Runs the script without a transaction, so each statement commits on its own.
    ''' </summary>
    Public Overrides Function ExecuteScript(ByVal Script As String) As String
        Return ExecuteScript(Script, False)
    End Function

    ''' <summary>
    ''' Returns an empty string when every statement succeeds; otherwise it returns the concatenated
    ''' exception text and statement text for each failure, so callers test the result against "".
    ''' </summary>
    Public Overrides Function ExecuteScript(ByVal Script As String, ByVal UseTransactions As Boolean) As String

        ' Identify and remove the T-SQL "GO" keyword that can be found in SQL Scripts        
        Dim ScriptDelimiter As String = vbCrLf & "GO" & vbCrLf

        ' CompareMethod.Text makes the split case-insensitive, so a lowercase "go" line also
        ' separates batches; a GO that is not surrounded by CRLF pairs is not split off. For
        ' example "A" & vbCrLf & "GO" & vbCrLf & "B" gives the statements "A" and "B".
        Dim ScriptStatements As String() = Split(Script, ScriptDelimiter, , CompareMethod.Text)
        Dim CurrentStatement As String
        Dim Result As String = ""
        Dim AllowFailure As Boolean
        ' In transactional mode every statement runs on one connection inside one transaction, so
        ' the whole script commits or is rolled back together.
        If UseTransactions Then
            Dim Connection As New SqlConnection(ConnectionString)
            Connection.Open()
            Try
                Dim Transaction As SqlTransaction = Connection.BeginTransaction()

                ' Now split out each statement and execute it on the database
                For Each currentStatement In scriptStatements

                    ' Whitespace-only fragments, such as the text after a trailing GO, are skipped
                    ' rather than sent to the server.
                    If Trim(currentStatement) <> "" Then

                        ' Scripts write the owner as the {databaseOwner} token, and it is replaced
                        ' with the configured owner before execution.
                        currentStatement = currentStatement.Replace("{databaseOwner}", Me.databaseOwner)

                        allowFailure = False
                        ' The marker is checked only in this transactional branch; a statement
                        ' starting with {IgnoreError} may fail without affecting commit, and the
                        ' marker is stripped before the statement is sent.
                        If (currentStatement.Trim().StartsWith("{IgnoreError}")) Then
                            ' Current statement is allowed to fail
                            allowFailure = True
                            currentStatement = currentStatement.Replace("{IgnoreError}", "")
                        End If

                        Try
                            ' Running through the transaction keeps the statement on the open
                            ' connection; errors are collected instead of thrown so that later
                            ' statements still run.
                            SqlHelper.ExecuteNonQuery(Transaction, CommandType.Text, currentStatement)
                        Catch ex As SqlClient.SqlException
                            ' Ignored failures add nothing to the result, so they do not trigger
                            ' the rollback below.
                            If Not allowFailure Then
                                result &= ex.ToString() + vbCrLf + vbCrLf + currentStatement & vbCrLf & vbCrLf
                            End If
                        End Try
                    End If

                Next

                ' An empty result means no counted failure occurred, which is the only case that
                ' commits.
                If result.Length = 0 Then
                    Transaction.Commit()
                Else

                    Transaction.Rollback()

                    ' After the loop, currentStatement holds the last statement iterated, not
                    ' necessarily the one that failed.
                    result &= "SQL Execution failed.  Database was rolled back" & vbCrLf & vbCrLf & currentStatement & vbCrLf & vbCrLf
                End If

            Finally
                Connection.Close()

            End Try
            ' The Finally has already closed the connection, whether the script committed or
            ' rolled back.
            Return result

        Else

            'execute script non-transactional
            For Each currentStatement In scriptStatements

                If Trim(currentStatement) <> "" Then

                    currentStatement = currentStatement.Replace("{databaseOwner}", Me.databaseOwner)

                    Try

                        ' Each statement opens its own connection from the connection string, so
                        ' earlier successes stay committed even when a later statement fails.
                        SqlHelper.ExecuteNonQuery(connectionString, CommandType.Text, currentStatement)

                    Catch ex As SqlClient.SqlException

                        ' Failures are collected and the loop goes on, so the returned text can
                        ' list several failing statements.
                        result &= ex.ToString() + vbCrLf + vbCrLf + currentStatement & vbCrLf & vbCrLf

                    End Try
                End If
            Next
            Return result

        End If

    End Function

    '' Return the full path to this Provider's Providers folder (contains Install/Upgrade scripts)
    Public Overrides Function GetProviderPath() As String
        ' Requires a current HTTP request, because MapPath goes through the request's Server
        ' object.
        Dim context As HttpContext = HttpContext.Current
        Dim path As String = Me.ProviderPath

        ' The returned string is either the mapped folder path or a message starting with
        ' "ERROR:", and callers have to tell the two apart by its content.
        If path <> "" Then
            path = context.Server.MapPath(path)
            If Directory.Exists(path) Then
                '' This is Cheesy - If calling DB Version SPROC errors, then we must not have a database
                '' In this case, load the Install <root>\Providers\{DefaultProvider}\00.00.00.{DefaultProvider}
                Try
                    Dim result As IDataReader = Me.GetDatabaseVersion()
                    result.Close()
                Catch
                    ' The install file name is the mapped folder followed by "00.00.00." and the
                    ' default provider name, so the folder string has to end with a path separator
                    ' for the name to resolve.
                    Dim installReader As StreamReader = File.OpenText(path & "00.00.00." & forumsConfig.DefaultProvider)

                    ' Read the entire Install Script
                    Dim script As String = installReader.ReadToEnd()
                    installReader.Close()

                    ' Execute the installation script
                    If Me.ExecuteScript(script) <> "" Then
                        '' Database Scripts had problems executing
                        path = "ERROR: Could not connect to database specified in connectionString for SqlDataProvider"
                    End If
                End Try
            Else

                '' Return error message - at least providerPath EXISTS in web.config
                path = "ERROR: providerPath folder " & path & " specified for SqlDataProvider does not exist on web server"
            End If

        Else
            '' Return error message - providerPath DOES NOT EXIST in web.config
            path = "ERROR: providerPath folder value not specified in web.config for SqlDataProvider"
        End If
        ' After a successful install, the mapped path is returned the same way as when the version
        ' query succeeds.
        Return path
    End Function

    ''' <summary>
    ''' The reader owns a connection opened from the connection string; callers must close it, as
    ''' GetProviderPath does right after the call.
    ''' </summary>
    Public Overrides Function GetDatabaseVersion() As IDataReader
        Return SqlHelper.ExecuteReader(ConnectionString, Me.DatabaseOwner & ".forums_GetDatabaseVersion")

    End Function

    ''' <summary>
    ''' SqlHelper maps Major, Minor and Build to the stored procedure's parameters by position, so
    ''' their order must match the procedure's parameter list.
    ''' </summary>
    Public Overrides Sub UpdateDatabaseVersion(ByVal Major As Integer, ByVal Minor As Integer, ByVal Build As Integer)
        SqlHelper.ExecuteNonQuery(Me.ConnectionString, Me.DatabaseOwner & ".Forums_UpdateDatabaseVersion", Major, Minor, Build)

    End Sub


    Public Overrides Function FindDatabaseVersion(ByVal Major As Integer, ByVal Minor As Integer, ByVal Build As Integer) As IDataReader
        Return SqlHelper.ExecuteReader(Me.ConnectionString, Me.databaseOwner & ".Forums_FindDatabaseVersion", Major, Minor, Build)

    End Function

    ''' <summary>
    ''' Returns one settings object per row returned, and an empty list when the procedure returns
    ''' no rows.
    ''' </summary>
    Public Overrides Function LoadAllSiteSettings() As ArrayList

        Dim cn As SqlConnection = GetSqlConnection()

        Try
            Dim cmd As New SqlCommand(Me.DatabaseOwner & ".forums_SiteSettings_Get", cn)
            Dim SiteSettingSet As New ArrayList

            cmd.CommandType = CommandType.StoredProcedure
            ' Passes "*" instead of a single application name so that the procedure is asked for
            ' all settings rows in one call.
            cmd.Parameters.Add("@Application", SqlDbType.NVarChar, 512).Value = "*"
            cn.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader()

            Do While dr.Read()
                SiteSettingSet.Add(PopulateSiteSettingsFromIDataReader(dr))
            Loop

            cn.Close()

            Return SiteSettingSet
        Finally
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' When the application's settings cannot be read, a default SiteSettings is returned instead
    ''' of an exception; a failure to open the connection is turned into a ForumException.
    ''' </summary>
    Public Overrides Function LoadSiteSettings(ByVal application As String) As SiteSettings

        Dim cn As SqlConnection = GetSqlConnection()
        Try
            Dim siteSettings As SiteSettings = New SiteSettings()
            Dim cmd As New SqlCommand(Me.DatabaseOwner & ".forums_SiteSettings_Get", cn)


            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add("@Application", SqlDbType.NVarChar, 512).Value = application
            Try
                cn.Open()
            Catch ex As SqlClient.SqlException
                Throw New ForumException(ForumExceptionType.GeneralException, "Unable to open connection to data provider.", ex)
            End Try

            ' The return value of Read is not checked, so an empty result set goes straight into
            ' the populate call below.
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            dr.Read()
            Try
                ' If populating from the reader throws for any reason, the exception is swallowed
                ' and the default instance created above is returned.
                siteSettings = PopulateSiteSettingsFromIDataReader(dr)
            Catch
                cn.Close()
                Return siteSettings
            End Try
            cn.Close()
            Return siteSettings
        Finally
            cn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Saves the settings dictionary as a binary blob together with the domain key and disabled
    ''' flag, and it is read back by LoadSiteSettings through PopulateSiteSettingsFromIDataReader.
    ''' </summary>
    Public Overrides Sub SaveSiteSettings(ByVal siteSettings As SiteSettings)
        ' Use a binary serializer instead of XML Serialization
        ' This handles Dictionary object values.
        Dim bf As New BinaryFormatter()

        Dim stream As New MemoryStream
        Dim cn As SqlConnection = GetSqlConnection()

        Try

            Dim cmd As New SqlCommand(Me.DatabaseOwner & ".forums_SiteSettings_Save", cn)

            cmd.CommandType = CommandType.StoredProcedure

            ' Serialize SiteSettings.Settings Dictionary
            bf.Serialize(stream, siteSettings.Settings)
            stream.Position = 0

            Dim buffer As Byte()

            ' ReDim takes an upper bound, so Length - 1 gives exactly Length bytes; for example a
            ' 120-byte stream yields buffer(119), which has 120 elements.
            ReDim buffer(stream.Length - 1)

            stream.Read(buffer, 0, buffer.Length)

            cmd.Parameters.Add("@Application", SqlDbType.NVarChar, 512).Value = siteSettings.SiteDomain
            cmd.Parameters.Add("@ForumsDisabled", SqlDbType.SmallInt).Value = siteSettings.ForumsDisabled
            ' The parameter is declared as VarBinary with a size of 8000 bytes, which bounds the
            ' serialized dictionary sent to the procedure.
            cmd.Parameters.Add("@Settings", SqlDbType.VarBinary, 8000).Value = buffer
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Finally
            cn.Dispose()

        End Try
        bf = Nothing
        stream = Nothing
    End Sub

    ''' <summary>
    ''' Builds two SQL texts from search filters, a paged select and a row count, then passes both
    ''' to the forums_Search procedure. That procedure returns three result sets in order: the
    ''' threads, the total count and the duration.
    ''' </summary>
    Public Overrides Function GetSearchResults(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByVal userID As Integer, ByVal searchOption As AspNetForums.Components.SearchOption) As SearchResultSet

        Dim cn As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Dim selectSql As String
        Dim rowCount As String
        Dim resultSet As SearchResultSet
        selectSql = "Select  T.ThreadID, T.ForumID, T.PostDate " + _
                    "From forums_Threads T Join forums_Posts P ON T.ThreadID=P.ThreadID " + _
                    "Where P.PostLevel='1' {0}{1} {2} {3}  {4}"

        rowCount = "SELECT TotalRecords = COUNT(T.ThreadID) " + _
            "FROM forums_Threads T Join forums_Posts P ON T.ThreadID=P.ThreadID " + _
                    "Where P.PostLevel='1' {0}{1} {2} {3} "
        ' Fragment slots: 0 forum filter, 1 user filter, 2 subject filter, 3 date bound, 4 ORDER
        ' BY; ReDim(4) makes five entries, and any slot left Nothing formats as empty text.
        Dim wherestr() As String
        ReDim wherestr(4)
        Dim inputString As String = searchOption.Word

        'replace all non-alphanumeric characters with a space
        inputString = Regex.Replace(inputString, "[^\w]", " ", RegexOptions.Multiline Or RegexOptions.Compiled)
        'initial check for valid search
        If searchOption.UserID <= 0 Then
            ' Searching without a user requires a word; because punctuation was replaced with
            ' spaces rather than removed, input such as "#!" becomes two spaces and passes this
            ' check.
            If inputString = "" Then
                Throw New ForumException(ForumExceptionType.NoResultSet)
            End If
        End If
        Dim i As Integer
        Dim useridStrings() As String
        Dim searchforums() As String

        If Not searchOption.ForumSearch Is Nothing Then
            ' A trailing comma is dropped before splitting, so "3,7," gives {"3","7"};
            ' Integer.Parse below throws on any entry that is not an integer.
            searchforums = searchOption.ForumSearch.TrimEnd(",").Split(",")
        End If

        ' UserID is an Integer, so this always produces exactly one element, such as "42".
        Dim str As String = searchOption.UserID.ToString().TrimEnd(",")
        useridStrings = str.Split(",")

        ' A user ID of 0 means no user filter, and clearing the array skips the user clause below.
        If useridStrings(0) = "" Or useridStrings(0) = "0" Then
            useridStrings = Nothing
        End If

        ' Forum IDs become one parenthesized OR group; for example {"3","7"} gives " And
        ' (T.ForumID='3' OR T.ForumID='7')".
        If Not searchforums Is Nothing Then
            For i = 0 To searchforums.Length - 1
                If i = 0 Then
                    wherestr(0) = wherestr(0) + " And (T.ForumID='" + Integer.Parse(searchforums(i).Trim()).ToString() + "'"
                Else
                    wherestr(0) = wherestr(0) + " OR T.ForumID='" + Integer.Parse(searchforums(i).Trim()).ToString() + "'"
                End If
            Next
            wherestr(0) = wherestr(0) + ")"
        End If

        ' Same shape as the forum group, giving for example " AND (T.UserID='42')" for a single
        ' user.
        If Not useridStrings Is Nothing Then
            For i = 0 To useridStrings.Length - 1
                If i = 0 Then
                    wherestr(1) = wherestr(1) + " AND (T.UserID='" + useridStrings(i) + "'"
                Else
                    wherestr(1) = wherestr(1) + " OR T.UserID='" + useridStrings(i) + "'"
                End If
            Next
            wherestr(1) = wherestr(1) + ")"
        End If

        ' Exact mode compares the whole subject, and every other mode matches the cleaned text
        ' anywhere in the subject using LIKE with % on both sides.
        If inputString <> "" Then

            If searchOption.RegexBody = RegexRule.Exact Then
                wherestr(2) = " and P.Subject ='" + inputString + "'"
            Else
                wherestr(2) = " and P.Subject Like '%" & inputString & "%'"
            End If
        End If


        'order the results the way the user wants them returned
        Select Case searchOption.ReturnSort
            ' ReturnSort values without a case here leave slot 4 empty, so the select has no ORDER
            ' BY.
            Case ReturnSortEnum.Created
                wherestr(4) = " Order by T.ThreadDate DESC"

            Case ReturnSortEnum.MostViewed
                wherestr(4) = " Order by T.TotalViews DESC "

            Case ReturnSortEnum.MostReplies
                wherestr(4) = " Order by T.TotalReplies DESC "


        End Select

        'knock out results that are outside date options (ex 01/20/2001)
        If searchOption.DateBound > 0 Then
            ' DateBound counts days back from the server clock; for example 30 gives "T.ThreadDate
            ' >= DATEADD(day,-30,getdate())", and zero or less adds no date limit.
            wherestr(3) = " and T.ThreadDate >= DATEADD(day,-" + searchOption.DateBound.ToString() + ",getdate())"
        End If

        ' The array is passed as the format arguments, filling placeholders {0} to {4} in order.
        selectSql = String.Format(selectSql, wherestr)
        ' The count query takes only the four filter slots, because ordering does not change a
        ' count.
        rowCount = String.Format(rowCount, _
            wherestr(0), wherestr(1), wherestr(2), wherestr(3))
        resultSet = New SearchResultSet()
        cn = GetSqlConnection()
        ' Unlike the other procedures in this class, this one is named without the owner prefix.
        cmd = New SqlClient.SqlCommand("forums_Search", cn)

        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@SearchSQL", SqlDbType.NVarChar, 4000).Value = selectSql
        cmd.Parameters.Add("@RecordCountSQL", SqlDbType.NVarChar, 4000).Value = rowCount
        cmd.Parameters.Add("@PageIndex", SqlDbType.Int).Value = pageIndex
        cmd.Parameters.Add("@PageSize", SqlDbType.Int).Value = pageSize

        Try
        cn.Open()

        ' The first result set holds the page of threads, each filled by
        ' PopulateThreadFromIDataReader.
        dr = cmd.ExecuteReader()
        Dim thread As Thread
        While dr.Read()
            thread = PopulateThreadFromIDataReader(dr)
            resultSet.Threads.Add(thread)
        End While
        ' The second result set is read as a single value in column 0, the total number of
        ' matching records.
        If (dr.NextResult) Then
            dr.Read()
            resultSet.TotalRecords = Convert.ToInt32(dr(0))
        End If
        ' The third result set carries the search duration; when it is missing, SearchDuration
        ' keeps its default.
        If (dr.NextResult) Then
            dr.Read()
            ' The duration column is read as a Date and only its time of day is kept; for example
            ' 00:00:01.5 gives 1.5 seconds.
            Dim search_Duration As Date = dr("Duration")
            resultSet.SearchDuration = search_Duration.TimeOfDay.TotalSeconds
        End If

        Finally
        cn.Close()
        End Try

        Return resultSet

    End Function

    ''' <summary>
    ''' Returns the ignored words keyed by their stored hash, which matches the keys
    ''' CreateDeleteSearchIgnoreWords writes.
    ''' </summary>
    Public Overrides Function GetSearchIgnoreWords() As Hashtable

        Dim ht_words As New Hashtable()
        Dim word As String
        Dim wordHash As Integer
        Dim cn As SqlConnection = GetSqlConnection()

        Try
            Dim cmd As New SqlCommand(Me.DatabaseOwner & ".forums_Search_IgnoreWords", cn)
            Dim dr As SqlClient.SqlDataReader

            cmd.CommandType = CommandType.StoredProcedure

            cn.Open()

            dr = cmd.ExecuteReader()

            While dr.Read()

                ' Hashtable.Add throws if two rows carry the same hash, so the stored hashes must
                ' be unique.
                wordHash = Convert.ToInt32(dr("WordHash"))
                word = CType(dr("Word"), String)

                ' Each entry maps the integer hash to the word text.
                ht_words.Add(wordHash, word)


            End While

            dr.Close()
            cn.Close()

            Return ht_words
        Finally
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Applies the same action to every word in the list, running one command per word over a
    ''' single open connection; an empty list opens and closes the connection without running
    ''' anything.
    ''' </summary>
    Public Overrides Sub CreateDeleteSearchIgnoreWords(ByVal words As ArrayList, ByVal action As DataProviderAction)

        Dim wordsEnumerator As IEnumerator
        Dim word As String
        Dim cn As SqlClient.SqlConnection = GetSqlConnection()
        Dim result As New ArrayList
        Dim cmd As SqlClient.SqlCommand
        Try
            cmd = New SqlClient.SqlCommand(Me.DatabaseOwner & ".forums_Search_IgnoreWords_CreateDelete", cn)

            cmd.CommandType = CommandType.StoredProcedure

            ' Parameters are added once and only their values change per word; the action value is
            ' fixed for the whole batch.
            cmd.Parameters.Add("@WordHash", SqlDbType.Int)
            cmd.Parameters.Add("@Word", SqlDbType.NVarChar, 64)
            cmd.Parameters.Add("@Action", SqlDbType.Int).Value = action


            cn.Open()

            wordsEnumerator = words.GetEnumerator()

            Do While wordsEnumerator.MoveNext()

                word = CType(wordsEnumerator.Current, String)

                ' The stored hash is String.GetHashCode of the word as given, so any lookup
                ' against these hashes has to compute them the same way and on the same casing.
                cmd.Parameters("@WordHash").Value = word.GetHashCode()
                cmd.Parameters("@Word").Value = word

                cmd.ExecuteNonQuery()

            Loop

            cn.Close()
        Finally
            cn.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Returns up to setsize posts for re-indexing, as chosen by the procedure.
    ''' </summary>
    Public Overrides Function SearchReindexPosts(ByVal setsize As Integer) As PostSet

        Dim postSet As New PostSet
        Dim cn As SqlClient.SqlConnection = GetSqlConnection
        Try
            Dim cmd As New SqlClient.SqlCommand(Me.DatabaseOwner & ".forums_Search_PostReindex", cn)
            Dim dr As SqlClient.SqlDataReader


            cmd.CommandType = CommandType.StoredProcedure
            ' setsize is forwarded as @RowCount to limit how many posts come back.
            cmd.Parameters.Add("@RowCount", SqlDbType.Int).Value = setsize

            cn.Open()

            dr = cmd.ExecuteReader()
            ' The inner Finally closes the reader even if building a post throws, and the outer
            ' Finally then disposes the connection.
            Try
                While dr.Read()
                    postSet.Posts.Add(PopulatePostSetFromIDataReader(dr))
                End While
            Finally
                dr.Close()
            End Try
            cn.Close()

            Return postSet
        Finally
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes one search row per distinct word of a post, with a weight from
    ''' Search.CalculateWordRank, reusing one command over a single open connection.
    ''' </summary>
    Public Overrides Sub InsertIntoSearchBarrel(ByVal words As Hashtable, ByVal post As Post, ByVal totalBodyWords As Integer)

        Dim wordHash As Integer
        Dim weight As Double
        Dim word As Word
        Dim cn As SqlClient.SqlConnection = GetSqlConnection()
        Dim cmd As SqlClient.SqlCommand

        Try
            cmd = New SqlClient.SqlCommand(Me.DatabaseOwner & ".forums_Search_Add", cn)
            Dim wordsEnumerator As IEnumerator

            cmd.CommandType = CommandType.StoredProcedure

            cn.Open()

            ' Keys are integer word hashes, and each maps to its Word object.
            wordsEnumerator = words.Keys.GetEnumerator

            Do While wordsEnumerator.MoveNext()
                wordHash = CType(wordsEnumerator.Current, Integer)
                weight = 0.0
                word = DirectCast(words(wordHash), Word)


                weight = Search.CalculateWordRank(word, post, totalBodyWords)


                ' The first pass creates the parameters and later passes only reassign values; the
                ' post, thread and forum IDs are the same for every word.
                If Not cmd.Parameters.Contains("@WordHash") Then
                    cmd.Parameters.Add("@WordHash", SqlDbType.Int).Value = wordHash
                    cmd.Parameters.Add("@Word", SqlDbType.NVarChar, 64).Value = word.Name
                    cmd.Parameters.Add("@Weight", SqlDbType.Float).Value = weight
                    cmd.Parameters.Add("@PostID", SqlDbType.Int).Value = post.PostID
                    cmd.Parameters.Add("@ThreadID", SqlDbType.Int).Value = post.ThreadID
                    cmd.Parameters.Add("@ForumID", SqlDbType.Int).Value = post.ForumID

                Else
                    cmd.Parameters("@WordHash").Value = wordHash
                    cmd.Parameters("@Word").Value = word.Name
                    cmd.Parameters("@Weight").Value = weight
                    cmd.Parameters("@PostID").Value = post.PostID
                    cmd.Parameters("@ThreadID").Value = post.ThreadID
                    cmd.Parameters("@ForumID").Value = post.ForumID

                End If


                ' Each word is a separate procedure call, so an empty table performs no writes at
                ' all.
                cmd.ExecuteNonQuery()

            Loop
            cmd = Nothing
            cn.Close()
        Finally
            cn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns one Forum per row, for the given site and user.
    ''' </summary>
    Public Overrides Function GetForumsToModerate(ByVal siteID As Integer, ByVal userID As Integer) As ArrayList


        Dim cn As SqlClient.SqlConnection = GetSqlConnection
        Try
            Dim cmd As New SqlClient.SqlCommand(Me.DatabaseOwner & ".forums_Moderate_Forums", cn)
            Dim dr As SqlClient.SqlDataReader

            cmd.CommandType = CommandType.StoredProcedure

            Dim result As New ArrayList

            cmd.Parameters.Add("@SiteID", SqlDbType.Int).Value = siteID
            cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID

            cn.Open()

            dr = cmd.ExecuteReader()

            While dr.Read()

                result.Add(PopulateForumFromIDataReader(dr))

            End While

            dr.Close()

            cn.Close()

            Return result
        Finally
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one page of posts awaiting moderation, plus the total count when it is requested.
    ''' </summary>
    Public Overrides Function GetPostsToModerate(ByVal forumID As Integer, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByVal sortBy As Integer, ByVal sortOrder As Integer, ByVal userID As Integer, ByVal returnRecordCount As Boolean) As PostSet

        Dim cn As SqlClient.SqlConnection = GetSqlConnection
        Try
            Dim cmd As New SqlClient.SqlCommand(Me.DatabaseOwner & ".forums_Moderate_PostSet", cn)
            Dim dr As SqlClient.SqlDataReader

            cmd.CommandType = CommandType.StoredProcedure

            Dim result As New PostSet

            cmd.Parameters.Add("@ForumID", SqlDbType.Int).Value = forumID
            cmd.Parameters.Add("@PageIndex", SqlDbType.Int).Value = pageIndex
            cmd.Parameters.Add("@PageSize", SqlDbType.Int).Value = pageSize
            cmd.Parameters.Add("@SortBy", SqlDbType.Int).Value = sortBy
            cmd.Parameters.Add("@SortOrder", SqlDbType.Int).Value = sortOrder
            cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = userID
            cmd.Parameters.Add("@ReturnRecordCount", SqlDbType.Bit).Value = returnRecordCount

            cn.Open()

            dr = cmd.ExecuteReader()

            While dr.Read()

                result.Posts.Add(PopulatePostFromIDataReader(dr))

            End While

            ' VB And does not short-circuit, so NextResult is called even when no count was
            ' requested, but TotalRecords is only set when both sides are true.
            If returnRecordCount And dr.NextResult() Then
                dr.Read()
                result.TotalRecords = CType(dr.Item(0), Integer)
            End If

            dr.Close()

            cn.Close()

            Return result
        Finally
            cn.Dispose()
        End Try

    End Function
    Public Overrides Sub TogglePostSettings(ByVal setting As ModeratePostSetting, ByVal post As Post, ByVal moderatorID As Integer)

        Dim cn As SqlClient.SqlConnection = GetSqlConnection
        Dim cmd As SqlClient.SqlCommand
        Try
            cmd = New SqlClient.SqlCommand(Me.DatabaseOwner & ".forums_Post_ToggleSettings", cn)

            cmd.CommandType = CommandType.StoredProcedure


            cmd.Parameters.Add("@PostID", SqlDbType.Int).Value = post.PostID
            cmd.Parameters.Add("@IsAnnouncement", SqlDbType.Bit).Value = False

            cmd.Parameters.Add("@IsLocked", SqlDbType.Bit).Value = post.IsLocked
            cmd.Parameters.Add("@IsElite", SqlDbType.Bit).Value = post.IsElite
            cmd.Parameters.Add("@IsReplace", SqlDbType.Bit).Value = post.IsReplace
            cmd.Parameters.Add("@ModeratorID", SqlDbType.Int).Value = moderatorID

            cmd.Parameters.Add("@UserID", SqlDbType.Int, 4).Value = post.User.UserID

            ' Settings without a case here, such as IsSticky, send the post's flags unchanged.
            Select Case setting

                Case ModeratePostSetting.IsAnnouncement

                    ' Announcement toggling returns before the connection is opened, so nothing is
                    ' written; the Finally still disposes the connection.
                    Exit Sub

                Case ModeratePostSetting.IsLocked

                    ' The flip is based on the in-memory post value, so that value must reflect
                    ' the stored state for the toggle to invert it.
                    If post.IsLocked Then
                        cmd.Parameters("@IsLocked").Value = False
                    Else
                        cmd.Parameters("@IsLocked").Value = True
                    End If

                Case ModeratePostSetting.IsElite

                    If post.IsElite Then
                        cmd.Parameters("@IsElite").Value = False
                    Else
                        cmd.Parameters("@IsElite").Value = True
                    End If

                Case ModeratePostSetting.IsReplace

                    If post.IsReplace Then
                        cmd.Parameters("@IsReplace").Value = False
                    Else
                        cmd.Parameters("@IsReplace").Value = True
                    End If

            End Select

            cn.Open()

            cmd.ExecuteNonQuery()

            cn.Close()
        Finally
            cn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sends the thread's current announcement or sticky flag as given, without inverting it,
    ''' together with who made the change, the sticky date and the reason.
    ''' </summary>
    Public Overrides Sub ToggleThreadSettings(ByVal Action As ModeratePostSetting, ByVal username As String, ByVal thread As Thread, ByVal Reason As String)

        Dim cn As SqlClient.SqlConnection = GetSqlConnection
        Dim cmd As SqlClient.SqlCommand

        Try
            cmd = New SqlClient.SqlCommand(Me.DatabaseOwner & ".forums_Moderate_Thread_Stick", cn)

            cmd.CommandType = CommandType.StoredProcedure
            ' Only IsAnnouncement and IsSticky add @IsTogg; for any other action the command runs
            ' without that parameter.
            Select Case Action
                Case ModeratePostSetting.IsAnnouncement
                    cmd.Parameters.Add("@IsTogg", SqlDbType.Bit).Value = thread.IsAnnouncement

                Case ModeratePostSetting.IsSticky
                    cmd.Parameters.Add("@IsTogg", SqlDbType.Bit).Value = thread.IsSticky

            End Select

            cmd.Parameters.Add("@PostID", SqlDbType.Int, 4).Value = thread.PostID
            cmd.Parameters.Add("@StickBy", SqlDbType.NVarChar, 50).Value = username

            ' The enum is sent as its integer value, so the procedure depends on the
            ' ModeratePostSetting numbering.
            cmd.Parameters.Add("@Action", SqlDbType.Int, 4).Value = CInt(Action)

            cmd.Parameters.Add("@StickyDate", SqlDbType.DateTime).Value = thread.StickyDate
            cmd.Parameters.Add("@Reason", SqlDbType.NVarChar, 1014).Value = Reason


            cn.Open()

            cmd.ExecuteNonQuery()

            cn.Close()
        Finally
            cn.Dispose()
        End Try

    End Sub

End Class

#End Region
