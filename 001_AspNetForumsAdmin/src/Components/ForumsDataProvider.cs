/*
 * Abstract data access for the forums, covering scripts, database versions, site settings, search
 * and moderation. Callers reach the concrete provider through Instance, which builds it on the
 * first call and keeps it in a static field. Every later call in the process reuses that object,
 * so changes to the config after that first call have no effect.
 */
using System;
using System.Collections;
using System.Data;
using AspNetForums.Configuration;

namespace AspNetForums.Components {
  public abstract class ForumsDataProvider {
    static ForumsDataProvider instance;

    // Creates the configured default provider from its type name (provider model).
    public static ForumsDataProvider Instance() {
      if (instance == null) {
        ForumConfiguration config = ForumConfiguration.GetConfig();
        // A defaultProvider name with no matching providers entry gives null here, and the next
        // line then throws NullReferenceException on provider.Type.
        Provider provider = (Provider)config.Providers[config.DefaultProvider];
        // Passing true makes Type.GetType throw when the name cannot be resolved. The type needs a
        // public parameterless constructor, and a type not derived from ForumsDataProvider fails
        // the cast.
        instance = (ForumsDataProvider)Activator.CreateInstance(Type.GetType(provider.Type, true));
      }
      return instance;
    }

    public abstract string ExecuteScript(string script);
    public abstract string ExecuteScript(string script, bool useTransactions);
    public abstract string GetProviderPath();
    public abstract IDataReader GetDatabaseVersion();
    public abstract void UpdateDatabaseVersion(int major, int minor, int build);
    public abstract IDataReader FindDatabaseVersion(int major, int minor, int build);
    public abstract ArrayList LoadAllSiteSettings();
    public abstract SiteSettings LoadSiteSettings(string application);
    public abstract void SaveSiteSettings(SiteSettings siteSettings);
    public abstract SearchResultSet GetSearchResults(int pageIndex, int pageSize, int userID, SearchOption searchOption);
    public abstract Hashtable GetSearchIgnoreWords();
    public abstract void CreateDeleteSearchIgnoreWords(ArrayList words, DataProviderAction action);
    public abstract PostSet SearchReindexPosts(int setsize);
    public abstract void InsertIntoSearchBarrel(Hashtable words, Post post, int totalBodyWords);
    public abstract ArrayList GetForumsToModerate(int siteID, int userID);
    public abstract PostSet GetPostsToModerate(int forumID, int pageIndex, int pageSize, int sortBy, int sortOrder, int userID, bool returnRecordCount);
    public abstract void TogglePostSettings(ModeratePostSetting setting, Post post, int moderatorID);
    public abstract void ToggleThreadSettings(ModeratePostSetting action, string username, Thread thread, string reason);
  }
}
