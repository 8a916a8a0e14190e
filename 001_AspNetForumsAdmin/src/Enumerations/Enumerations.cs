/*
 * Setting choices for sites; the avatar dropdown posts AvatarEnums as numbers, the moderation
 * dropdown posts ModerationLevel by name.
 */
namespace AspNetForums.Enumerations {
  public enum AccountActivation { Automatic, Email, AdminApproval }

  public enum PasswordRecovery { Reset, Email, Disabled }

  public enum UserPasswordFormat { ClearText, MD5Hash, Sha1Hash }

  public enum AvatarEnums { Database, FileSystem }

  public enum ModerationLevel { Unmoderated, Moderated }
}
