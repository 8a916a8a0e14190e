/*
 * Plain data holders with public fields and no logic, passed to and from the data provider.
 * PostSet and SearchResultSet carry their items in an untyped ArrayList, so readers cast each
 * element, next to a TotalRecords count.
 */
using System;
using System.Collections;

namespace AspNetForums.Components {
  public class User {
    public int UserID;
  }

  public class Post {
    public int PostID, ThreadID, ForumID;
    public string Subject, Body;
    public DateTime PostDate;
    public bool IsLocked, IsElite, IsReplace;
    /// <summary>
    /// Created with each post, so post.User.UserID can be set or read without a null check.
    /// </summary>
    public User User = new User();
  }

  public class PostSet {
    public ArrayList Posts = new ArrayList();
    public int TotalRecords;
  }

  public class Thread {
    public int ThreadID, ForumID, PostID;
    /// <summary>
    /// Only StickyDate starts at the time the object is built; PostDate starts at
    /// DateTime.MinValue.
    /// </summary>
    public DateTime PostDate, StickyDate = DateTime.Now;
    public bool IsSticky, IsAnnouncement;
  }

  public class Forum {
    public int ForumID, SiteID;
    public string Name;
  }

  public class Word {
    public string Name;
    public int Occurrences;
  }

  public class SearchOption {
    public string Word = "", ForumSearch;
    public int UserID, DateBound;
    public RegexRule RegexBody;
    public ReturnSortEnum ReturnSort;
  }

  public class SearchResultSet {
    public ArrayList Threads = new ArrayList();
    public int TotalRecords;
    public double SearchDuration;
  }
}
