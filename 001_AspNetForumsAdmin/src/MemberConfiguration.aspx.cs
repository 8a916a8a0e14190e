/*
 * Admin page that loads, edits, saves and resets the member settings (login, registration,
 * passwords, signatures, gender, custom titles, new-user moderation, avatars) of the domain chosen
 * in ddlDomain. Page_Load wires the three buttons, localizes their text, adds a confirm prompt to
 * Save and binds only on the first request. DataBind reads SiteSettings for the selected domain
 * and pushes each value into its control; Save_Click reads the controls back, saves and rebinds;
 * Reset_Click saves a newly constructed SiteSettings and rebinds. The settings field is reassigned
 * by each of these methods and carries nothing between requests.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using AspNetForums.Components;
using AspNetForums.Controls;
using AspNetForums.Enumerations;
using PasswordRecovery = AspNetForums.Enumerations.PasswordRecovery;

namespace AspNetForums.Admin {
  public class MemberConfiguration : Page {
    protected System.Web.UI.WebControls.Button btnSelectDomain;
    protected System.Web.UI.WebControls.RadioButtonList optAllowLogin;
    protected System.Web.UI.WebControls.RadioButtonList optAllowNewUserRegistration;
    protected System.Web.UI.WebControls.TextBox txtUsernameMinLength;
    protected System.Web.UI.WebControls.TextBox txtUsernameMaxLength;
    protected System.Web.UI.WebControls.RadioButtonList optAutoRegisterForWindowsAuthentication;
    protected System.Web.UI.WebControls.RadioButtonList optAccountActivation;
    protected System.Web.UI.WebControls.RadioButtonList optPasswordRecovery;
    protected System.Web.UI.WebControls.DropDownList ddlPasswordFormat;
    protected System.Web.UI.WebControls.RadioButtonList optEnableCOPPA;
    protected System.Web.UI.WebControls.RadioButtonList optEnableUsernameChange;
    protected System.Web.UI.WebControls.RadioButtonList optAllowSignatures;
    protected System.Web.UI.WebControls.RadioButtonList optEnableSignatures;
    protected System.Web.UI.WebControls.TextBox txtSignatureMaxLength;
    protected System.Web.UI.WebControls.RadioButtonList optAllowGender;
    protected System.Web.UI.WebControls.RadioButtonList optAllowUserToSelectTheme;
    protected System.Web.UI.WebControls.RadioButtonList optEnableUserReferrer;
    protected System.Web.UI.WebControls.RadioButtonList optEnableAvatars;
    protected System.Web.UI.WebControls.RadioButtonList optEnableRemoteAvatars;
    protected System.Web.UI.WebControls.TextBox txtAvatarHeight;
    protected System.Web.UI.WebControls.TextBox txtAvatarWidth;
    protected System.Web.UI.WebControls.Button btnSave;
    protected System.Web.UI.WebControls.Button btnReset;
    protected System.Web.UI.WebControls.TextBox customtitles;
    protected AspNetForums.Controls.AvatorDropDownList AvatorDropDownList1;
    protected AspNetForums.Controls.ModerationLevelDropDownList ddlNewUserModerationLevel;

    /// <summary>
    /// Holds the SiteSettings last loaded or built in this request by DataBind, Save_Click or
    /// Reset_Click.
    /// </summary>
    protected SiteSettings settings;
    protected AspNetForums.Controls.DomainDropDownList ddlDomain;

    private void Page_Load(object sender, System.EventArgs e) {
      // Handlers are attached on every request, postbacks included, because a new page instance
      // serves each request and click events are raised after Load.
      this.btnSelectDomain.Click += new EventHandler(this.SelectDomain_Click);
      this.btnSave.Click += new EventHandler(this.Save_Click);
      this.btnReset.Click += new EventHandler(this.Reset_Click);

      // localize form
      this.btnSelectDomain.Text = ResourceManager.GetString("Select");
      this.btnSave.Text = ResourceManager.GetString("Save");
      this.btnReset.Text = ResourceManager.GetString("Reset");

      // add javascript for save prompt
      this.btnSave.Attributes["onclick"] = "return confirm('" + string.Format(ResourceManager.GetString("Cache_Warning"), Globals.GetSiteSettings().SiteSettingsCacheWindowInMinutes).Replace("'", "\\'") + "');";

      // On postbacks the controls keep their posted values; the click handlers rebind themselves
      // after their work.
      if (!Page.IsPostBack)
        DataBind();
    }

    override protected void OnInit(EventArgs e) {
      //
      // CODEGEN: This call is required by the ASP.NET Web Form Designer.
      //
      InitializeComponent();
      base.OnInit(e);
    }

    /// <summary>
    ///		Required method for Designer support - do not modify
    ///		the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent() {
      this.Load += new System.EventHandler(this.Page_Load);
    }

    /// <summary>
    /// Rebinding loads the settings of the newly chosen domain into the form.
    /// </summary>
    private void SelectDomain_Click(object sender, EventArgs e) {
      DataBind();
    }

    public void Reset_Click(object sender, System.EventArgs e) {
      // A newly constructed object replaces whatever was stored. The domain is set before Save so
      // the object is stored under the selected domain.
      this.settings = new SiteSettings();
      this.settings.SiteDomain = this.ddlDomain.SelectedDomain;
      this.settings.Save();
      DataBind();
    }

    public void Save_Click(object sender, System.EventArgs e) {
      // Loading the stored settings first keeps any property this page does not edit at its saved
      // value.
      this.settings = SiteSettings.GetSiteSettings(this.ddlDomain.SelectedDomain);
      this.settings.SiteDomain = this.ddlDomain.SelectedDomain;

      // user signatures
      this.settings.AllowUserSignatures = bool.Parse(optAllowSignatures.SelectedItem.Value);
      this.settings.EnableUserSignatures = bool.Parse(optEnableSignatures.SelectedItem.Value);
      // No validation is done here; non-numeric or out-of-range text makes int.Parse throw before
      // anything is saved.
      this.settings.UserSignatureMaxLength = int.Parse(txtSignatureMaxLength.Text);

      // registration settings
      this.settings.AccountActivation = (AccountActivation)Enum.Parse(typeof(AccountActivation), optAccountActivation.SelectedItem.Value);
      this.settings.PasswordRecovery = (PasswordRecovery)Enum.Parse(typeof(PasswordRecovery), optPasswordRecovery.SelectedItem.Value);
      this.settings.PasswordFormat = (UserPasswordFormat)Enum.Parse(typeof(UserPasswordFormat), ddlPasswordFormat.SelectedItem.Value);
      this.settings.EnableUsernameChange = bool.Parse(optEnableUsernameChange.SelectedItem.Value);
      this.settings.AllowNewUserRegistration = bool.Parse(optAllowNewUserRegistration.SelectedItem.Value);
      this.settings.AllowLogin = bool.Parse(optAllowLogin.SelectedItem.Value);
      this.settings.NewUserModerationLevel = ddlNewUserModerationLevel.SelectedValue;
      this.settings.AllowGender = bool.Parse(optAllowGender.SelectedItem.Value);

      this.settings.MemberCustomTitle = int.Parse(customtitles.Text);

      // AVATARS
      this.settings.EnableAvatars = bool.Parse(this.optEnableAvatars.SelectedItem.Value);
      this.settings.EnableRemoteAvatars = bool.Parse(this.optEnableRemoteAvatars.SelectedItem.Value);
      this.settings.AvatarHeight = int.Parse(this.txtAvatarHeight.Text);
      this.settings.AvatarWidth = int.Parse(this.txtAvatarWidth.Text);
      // The selected numeric ID is cast straight to AvatarEnums, the reverse of DataBind matching
      // the item by the enum's integer value.
      this.settings.AvatarUpload = (AvatarEnums)this.AvatorDropDownList1.SelectedID;



      // save
      this.settings.Save();

      // Rebinding shows the values as read back through GetSiteSettings after the save.
      DataBind();
    }

    public override void DataBind() {
      this.settings = SiteSettings.GetSiteSettings(ddlDomain.SelectedDomain);
      // Selections are cleared first so a value left from view state does not remain selected
      // beside the new one; a DropDownList with two selected items throws when rendered.
      foreach (ListControl list in new ListControl[] { optAllowLogin, optAllowNewUserRegistration, optAccountActivation, optPasswordRecovery, ddlPasswordFormat, optEnableUsernameChange, optAllowSignatures, optEnableSignatures, optAllowGender, optEnableAvatars, optEnableRemoteAvatars, AvatorDropDownList1 })
        list.ClearSelection();

      // FindByValue returns null when no item has the value, so every item value must equal the
      // setting's ToString(), e.g. true gives "True"; otherwise this line throws.
      optAllowLogin.Items.FindByValue(settings.AllowLogin.ToString()).Selected = true;
      optAllowNewUserRegistration.Items.FindByValue(settings.AllowNewUserRegistration.ToString()).Selected = true;
      optAccountActivation.Items.FindByValue(settings.AccountActivation.ToString()).Selected = true;
      optPasswordRecovery.Items.FindByValue(settings.PasswordRecovery.ToString()).Selected = true;
      ddlPasswordFormat.Items.FindByValue(settings.PasswordFormat.ToString()).Selected = true;
      optEnableUsernameChange.Items.FindByValue(settings.EnableUsernameChange.ToString()).Selected = true;
      optAllowSignatures.Items.FindByValue(settings.AllowUserSignatures.ToString()).Selected = true;
      optEnableSignatures.Items.FindByValue(settings.EnableUserSignatures.ToString()).Selected = true;
      txtSignatureMaxLength.Text = settings.UserSignatureMaxLength.ToString();
      optAllowGender.Items.FindByValue(settings.AllowGender.ToString()).Selected = true;

      customtitles.Text = settings.MemberCustomTitle.ToString();

      // The moderation level is set through SelectedValue rather than FindByValue, so it is not in
      // the clearing list above.
      this.ddlNewUserModerationLevel.SelectedValue = settings.NewUserModerationLevel;

      // Avatars
      this.optEnableAvatars.Items.FindByValue(settings.EnableAvatars.ToString()).Selected = true;
      this.optEnableRemoteAvatars.Items.FindByValue(settings.EnableRemoteAvatars.ToString()).Selected = true;
      this.txtAvatarHeight.Text = settings.AvatarHeight.ToString();
      this.txtAvatarWidth.Text = settings.AvatarWidth.ToString();


      // Unlike the other enum settings, the avatar upload mode is matched by number: an enum value
      // of 2 selects the item whose value is "2".
      this.AvatorDropDownList1.Items.FindByValue(((int)settings.AvatarUpload).ToString()).Selected = true;


      // Page's own DataBind then binds the page and its child controls once the selections are in
      // place.
      base.DataBind();
    }

  }
}
