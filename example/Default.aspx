<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="Welravia.Web.Base.CBasePage" %>
<%@ Import Namespace="System.Data" %>
<%@ Import Namespace="System.Linq" %>
<%@ Import Namespace="Welravia.Library.Utils" %>
<%@ Import Namespace="Welravia.Web.Utils" %>
<script runat="server">
    const int ItemsPerPage = 5;
    DataRow[] rows;
    int numItems, page;

    void Page_Load(object sender, EventArgs e)
    {
        PageTitle = "Items";
        EnableMobileVersion = true;
        CLibraryUtils.GZipEncodePage(Response);
        DataTable table = CDataCommonV2.ExecuteDataSet(CDataCommonV2.GetNewCommand("spItemList")).Tables["table"];
        string column = SortGetOrderTypeInt(1, 1) == 2 ? "Price" : "Name";
        numItems = table.Rows.Count;
        page = PageNumber(1);
        if ((page - 1) * ItemsPerPage >= numItems)
        {
            AddMessage("There is no page " + page + ".", cPageMessageType.Message);
            page = 1;
        }
        rows = table.Select("", column + (SortGetOrderAsc(1, true) ? " ASC" : " DESC")).Skip((page - 1) * ItemsPerPage).Take(ItemsPerPage).ToArray();
    }
</script>
<asp:Content ContentPlaceHolderID="Main" runat="server">
  <p>Your address: <%= EncodeHTML(CLibraryUtils.GetUserIP().ClientIP) %>, layout: <%= LayoutTypeID %></p>
  <table>
    <tr><th><%= SortPrepareHeaderLink(1, "Name", 1, true, true) %></th><th><%= SortPrepareHeaderLink(1, "Price", 2, false, true) %></th></tr>
    <% foreach (DataRow row in rows) { %>
    <tr><td><%= EncodeHTML(row["Name"].ToString()) %></td><td><%= row["Price"] %></td></tr>
    <% } %>
  </table>
  <p class="pages"><%= BuildPageString(1, page, ItemsPerPage, numItems, true, 5) %></p>
  <p><a href="Download.ashx?file=sample.txt">Download</a> (<a href="Download.ashx?file=sample.txt&amp;range=1">with ranges</a>)</p>
</asp:Content>
