<%@ Page Language="C#" %>
<%@ Register TagPrefix="table" Namespace="BrivaVan" Assembly="BrivaVan.CompositeTableControl" %>
<%@ Register TagPrefix="adaptive" Namespace="BrivaVan" Assembly="BrivaVan.AdaptiveControl" %>
<%@ Register TagPrefix="composite" Namespace="BrivaVan" Assembly="BrivaVan.CompositeControl" %>
<%@ Register TagPrefix="lister" Namespace="BrivaVan" Assembly="BrivaVan.ICollectionLister" %>
<script runat="server">
void Page_Load(object sender, EventArgs e) {
    if (!IsPostBack) {
        Lister.DataSource = new string[] { "Apple", "Banana", "Cherry" };
        Lister.DataBind();
    }
}
</script>
<html><body><form runat="server">
<table:CompositeTableControl runat="server" />
<adaptive:AdaptiveControl runat="server" />
<composite:CompositeControl runat="server" />
<lister:ICollectionLister id="Lister" runat="server">
<HeadingStyle><h2>Fruit</h2></HeadingStyle>
<ItemStyle><p><%# Container.DataItem %></p></ItemStyle>
</lister:ICollectionLister>
<input type="submit" value="Submit" />
</form></body></html>
