using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using Xunit;

namespace AspNetForums.Tests {
  // The admin page as a person uses it in a browser, over HTTP from the started web host; each
  // test works on a site domain of its own (the request's Host).
  public class MemberConfigurationTests {
    const string Url = "http://127.0.0.1:8080/MemberConfiguration.aspx";
    static readonly HttpClient client = new HttpClient();

    // Sends the form as a browser would: the page's fields with their current values, changed
    // by the given ones, and the pressed button.
    static Dictionary<string, string> Open(string host, Dictionary<string, string> form = null, Dictionary<string, string> changes = null) {
      HttpRequestMessage request = new HttpRequestMessage(form == null ? HttpMethod.Get : HttpMethod.Post, Url);
      request.Headers.Host = host;
      if (form != null) {
        // The raw HTML kept under "page" by the earlier call is not a form field, so it is dropped
        // before posting; the caller's form dictionary is changed in place.
        form.Remove("page");
        // changes must be given whenever form is; it overrides fields of the same name, and
        // btnSave=Save marks which button was pressed.
        foreach (KeyValuePair<string, string> change in changes) form[change.Key] = change.Value;
        request.Content = new FormUrlEncodedContent(form);
      }
      HttpResponseMessage response = client.SendAsync(request).Result;
      string page = response.Content.ReadAsStringAsync().Result;
      Assert.True(response.IsSuccessStatusCode, page);
      Dictionary<string, string> fields = new Dictionary<string, string>();
      // Submit buttons are left out so only the button named in changes counts as pressed, and of
      // each radio group only the checked input is kept; an input without a value attribute maps
      // to "".
      foreach (Match input in Regex.Matches(page, "<input[^>]*name=\"([^\"]+)\"[^>]*>"))
        if (!input.Value.Contains("type=\"submit\"") && (!input.Value.Contains("type=\"radio\"") || input.Value.Contains("checked")))
          fields[input.Groups[1].Value] = Regex.Match(input.Value, "value=\"([^\"]*)\"").Groups[1].Value;
      foreach (Match select in Regex.Matches(page, "<select name=\"([^\"]+)\".*?</select>", RegexOptions.Singleline)) {
        // Each select must render exactly one selected option, and the next regex expects
        // selected="selected" written right before value=.
        Assert.True(Regex.Matches(select.Value, "selected=").Count == 1, select.Value);
        fields[select.Groups[1].Value] = Regex.Match(select.Value, "selected=\"selected\" value=\"([^\"]*)\"").Groups[1].Value;
      }
      fields["page"] = page;
      return fields;
    }

    /// <summary>
    /// Each value differs from its default, for example AllowLogin True to False and PasswordFormat
    /// Sha1Hash to MD5Hash; "1" for AvatorDropDownList1 is the second AvatarEnums member,
    /// FileSystem.
    /// </summary>
    static readonly Dictionary<string, string> changes = new Dictionary<string, string> {
      { "optAllowSignatures", "False" }, { "txtSignatureMaxLength", "100" }, { "optAccountActivation", "Email" }, { "optPasswordRecovery", "Disabled" },
      { "ddlPasswordFormat", "MD5Hash" }, { "optEnableUsernameChange", "True" }, { "optAllowLogin", "False" }, { "ddlNewUserModerationLevel", "Moderated" },
      { "optAllowGender", "False" }, { "customtitles", "42" }, { "optEnableRemoteAvatars", "True" }, { "txtAvatarHeight", "64" }, { "AvatorDropDownList1", "1" },
      { "btnSave", "Save" }
    };

    /// <summary>
    /// Drops the raw page and the hidden fields beginning with __, such as view state, which can
    /// differ between two reads of the same settings.
    /// </summary>
    static Dictionary<string, string> Without(Dictionary<string, string> fields) {
      return fields.Where(f => !f.Key.StartsWith("__") && f.Key != "page").ToDictionary(f => f.Key, f => f.Value);
    }

    [Fact]
    public void OpenShowsTheDefaultsAndAsksBeforeSaving() {
      // A fresh host has no stored settings, so every field shows its default and the domain list
      // preselects the host.
      Dictionary<string, string> page = Open("open.test");
      Assert.Equal("open.test", page["ddlDomain"]);
      Assert.Equal("True", page["optAllowLogin"]);
      Assert.Equal("Sha1Hash", page["ddlPasswordFormat"]);
      Assert.Equal("80", page["txtAvatarHeight"]);
      Assert.Contains("return confirm(&#39;Saved settings may take up to 5 minutes", page["page"]);
    }

    [Fact]
    public void SavedSettingsShowWhenReopened() {
      // The inner Open fetches the form; the outer one posts it with the changes and Save pressed.
      Open("save.test", Open("save.test"), changes);
      Dictionary<string, string> reopened = Without(Open("save.test"));
      // Key and value are joined so that a failing assert names the field.
      foreach (KeyValuePair<string, string> change in changes.Where(c => c.Key != "btnSave"))
        Assert.Equal(change.Key + "=" + change.Value, change.Key + "=" + reopened[change.Key]);
    }

    [Fact]
    public void ResetBringsBackTheDefaults() {
      Dictionary<string, string> defaults = Without(Open("reset.test"));
      Dictionary<string, string> saved = Open("reset.test", Open("reset.test"), changes);
      // Reset must show the defaults in its own response, and the fresh GET after it must show
      // them too, so they were kept and not only displayed.
      Assert.Equal(defaults, Without(Open("reset.test", saved, new Dictionary<string, string> { { "btnReset", "Reset" } })));
      Assert.Equal(defaults, Without(Open("reset.test")));
    }

    [Fact]
    public void SelectShowsTheOtherDomainsSettings() {
      Open("other.test", Open("other.test"), changes);
      Dictionary<string, string> page = Open("select.test");
      Assert.Contains("<option value=\"other.test\">", page["page"]);
      // Picks other.test from select.test's page; the response must show other.test's saved
      // values, while a fresh GET on select.test still gives its own default of 0.
      Dictionary<string, string> other = Open("select.test", page, new Dictionary<string, string> { { "ddlDomain", "other.test" }, { "btnSelectDomain", "Select" } });
      Assert.Equal("other.test", other["ddlDomain"]);
      Assert.Equal("42", other["customtitles"]);
      Assert.Equal("MD5Hash", other["ddlPasswordFormat"]);
      Assert.Equal("0", Open("select.test")["customtitles"]);
    }
  }
}
