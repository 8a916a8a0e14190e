/*
 * Option sets for the data provider: exception kinds, create or delete actions, moderation
 * toggles, search matching and sort orders.
 */
namespace AspNetForums.Components {
  public enum ForumExceptionType { GeneralException, NoResultSet }

  public enum DataProviderAction { Create, Delete }

  public enum ModeratePostSetting { IsAnnouncement, IsSticky, IsLocked, IsElite, IsReplace }

  public enum RegexRule { Exact, Contains }

  public enum ReturnSortEnum { Created, MostViewed, MostReplies }
}
