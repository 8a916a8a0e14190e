/*
 * Loading and saving a domain's settings both go through ForumsDataProvider.Instance, so
 * SiteSettings keeps nothing beyond its Hashtable. Globals picks the settings by the current
 * request's host name. ResourceManager loads an XML file of strings on the first lookup and
 * answers every later lookup from the copy it kept.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Web;
using System.Xml;
using AspNetForums.Enumerations;

namespace AspNetForums.Components {
  // The settings of one site domain; each is kept in the Settings table under its property's
  // name and has its default while the table lacks it.
  public class SiteSettings {
    public string SiteDomain = "";
    public bool ForumsDisabled;
    public Hashtable Settings = new Hashtable();

    public static SiteSettings GetSiteSettings(string domain) {
      return ForumsDataProvider.Instance().LoadSiteSettings(domain);
    }

    public void Save() {
      ForumsDataProvider.Instance().SaveSiteSettings(this);
    }

    /// <summary>
    /// CallerMemberName fills in the calling property's name, so AvatarHeight reads the key
    /// "AvatarHeight". A stored value of another type than T throws InvalidCastException on
    /// unboxing, for example a long stored for an int property; a key stored with null throws for
    /// value types.
    /// </summary>
    T Get<T>(T defaultValue, [CallerMemberName] string name = null) {
      return Settings.Contains(name) ? (T)Settings[name] : defaultValue;
    }

    /// <summary>
    /// Storing a value equal to the default still adds the key, so Get stops falling back from then
    /// on.
    /// </summary>
    void Set(object value, [CallerMemberName] string name = null) {
      Settings[name] = value;
    }

    /// <summary>
    /// With an empty table this reads 5; after setting it to 10, the table holds 10 under
    /// "SiteSettingsCacheWindowInMinutes".
    /// </summary>
    public int SiteSettingsCacheWindowInMinutes { get => Get(5); set => Set(value); }
    public bool AllowUserSignatures { get => Get(true); set => Set(value); }
    public bool EnableUserSignatures { get => Get(true); set => Set(value); }
    public int UserSignatureMaxLength { get => Get(256); set => Set(value); }
    public AccountActivation AccountActivation { get => Get(AccountActivation.Automatic); set => Set(value); }
    public PasswordRecovery PasswordRecovery { get => Get(PasswordRecovery.Reset); set => Set(value); }
    public UserPasswordFormat PasswordFormat { get => Get(UserPasswordFormat.Sha1Hash); set => Set(value); }
    public bool EnableUsernameChange { get => Get(false); set => Set(value); }
    public bool AllowNewUserRegistration { get => Get(true); set => Set(value); }
    public bool AllowLogin { get => Get(true); set => Set(value); }
    public ModerationLevel NewUserModerationLevel { get => Get(ModerationLevel.Unmoderated); set => Set(value); }
    public bool AllowGender { get => Get(true); set => Set(value); }
    public int MemberCustomTitle { get => Get(0); set => Set(value); }
    public bool EnableAvatars { get => Get(true); set => Set(value); }
    public bool EnableRemoteAvatars { get => Get(false); set => Set(value); }
    public int AvatarHeight { get => Get(80); set => Set(value); }
    public int AvatarWidth { get => Get(80); set => Set(value); }
    public AvatarEnums AvatarUpload { get => Get(AvatarEnums.Database); set => Set(value); }
  }

  public class Globals {
    // The settings of the site that the current request was made to.
    public static SiteSettings GetSiteSettings() {
      // Url.Host leaves out the port, so requests to one host on different ports share settings.
      // This works only during a request, since HttpContext.Current is null outside one.
      return SiteSettings.GetSiteSettings(HttpContext.Current.Request.Url.Host);
    }
  }

  // The page's strings, read from Resources.xml in the web root.
  public class ResourceManager {
    static XmlDocument resources;

    public static string GetString(string name) {
      if (resources == null) {
        XmlDocument document = new XmlDocument();
        document.Load(HttpContext.Current.Server.MapPath("~/Resources.xml"));
        resources = document;
      }
      // When no resource has this name, SelectSingleNode returns null and InnerText throws
      // NullReferenceException.
      return resources.SelectSingleNode("resources/resource[@name='" + name + "']").InnerText;
    }
  }
}
