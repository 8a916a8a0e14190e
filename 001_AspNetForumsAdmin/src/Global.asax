<%@ Application Language="C#" %>
<script runat="server">
  // Installs the database on first use, before any page reads it.
  void Application_Start(object sender, EventArgs e) {
    AspNetForums.Components.ForumsDataProvider.Instance().GetProviderPath();
  }
</script>
