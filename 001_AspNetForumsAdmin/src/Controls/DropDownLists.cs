/*
 * Dropdown controls that fill their items in OnInit, before posted values are applied, so a
 * posted-back choice can find its item. They list domains, avatar storage choices with the enum's
 * number as value, and moderation levels by name.
 */
using System;
using System.Web.UI.WebControls;
using AspNetForums.Components;
using AspNetForums.Enumerations;

namespace AspNetForums.Controls {
  // The domains that have settings, and the host of the current request.
  public class DomainDropDownList : DropDownList {
    protected override void OnInit(EventArgs e) {
      base.OnInit(e);
      foreach (SiteSettings settings in ForumsDataProvider.Instance().LoadAllSiteSettings())
        Items.Add(settings.SiteDomain);
      string host = Page.Request.Url.Host;
      // A host with no settings yet is added anyway, so the first GET can always preselect it.
      if (Items.FindByValue(host) == null)
        Items.Add(host);
      if (!Page.IsPostBack)
        SelectedValue = host;
    }

    public string SelectedDomain { get { return SelectedValue; } }
  }

  public class AvatorDropDownList : DropDownList {
    protected override void OnInit(EventArgs e) {
      base.OnInit(e);
      foreach (AvatarEnums avatar in Enum.GetValues(typeof(AvatarEnums)))
        Items.Add(new ListItem(avatar.ToString(), ((int)avatar).ToString()));
    }

    public int SelectedID { get { return int.Parse(SelectedValue); } }
  }

  public class ModerationLevelDropDownList : DropDownList {
    protected override void OnInit(EventArgs e) {
      base.OnInit(e);
      foreach (string level in Enum.GetNames(typeof(ModerationLevel)))
        Items.Add(level);
    }

    public new ModerationLevel SelectedValue {
      // Parses the selected text back into the enum; with no items, base.SelectedValue is empty
      // and Enum.Parse throws.
      get { return (ModerationLevel)Enum.Parse(typeof(ModerationLevel), base.SelectedValue); }
      set { base.SelectedValue = value.ToString(); }
    }
  }
}
