/*
 * Turns the "forums" config section into the default provider's name and a table of providers,
 * each holding every attribute of its providers/add element. ForumsDataProvider.Instance reads
 * this to choose the type to build. GetConfig returns null when the section is absent.
 */
using System.Collections;
using System.Collections.Specialized;
using System.Configuration;
using System.Xml;

namespace AspNetForums.Configuration {
  // Handler of the "forums" config section: the default provider and the providers' attributes.
  public class ForumConfiguration : IConfigurationSectionHandler {
    public string DefaultProvider;
    public Hashtable Providers = new Hashtable();

    public static ForumConfiguration GetConfig() {
      return (ForumConfiguration)ConfigurationManager.GetSection("forums");
    }

    public object Create(object parent, object configContext, XmlNode section) {
      ForumConfiguration config = new ForumConfiguration();
      config.DefaultProvider = section.Attributes["defaultProvider"].Value;
      foreach (XmlNode node in section.SelectNodes("providers/add")) {
        Provider provider = new Provider();
        foreach (XmlAttribute attribute in node.Attributes)
          provider.Attributes[attribute.Name] = attribute.Value;
        // Keyed by the name attribute, so a later element with the same name replaces an earlier
        // one.
        config.Providers[provider.Name] = provider;
      }
      return config;
    }
  }

  public class Provider {
    public NameValueCollection Attributes = new NameValueCollection();

    public string Name { get { return Attributes["name"]; } }

    public string Type { get { return Attributes["type"]; } }
  }
}
