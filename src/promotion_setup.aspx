<%@ Page AutoEventWireup="false" Inherits="Promotions_Promotion_Setup" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Promotion Setup</title></head>
<body>
<form id="PromotionSetup" runat="server">
    <div><asp:Label ID="LangList" runat="server" /></div>
    <h2><asp:Label ID="lb99" runat="server" Text="Promotion Setup" /></h2>
    <asp:HyperLink ID="hpPromotion" runat="server" NavigateUrl="Promotion_Price_Edit.aspx" Text="+" />
    <asp:Label ID="lb0" runat="server" Text="Show" />
    <asp:DropDownList ID="ddlActivated" runat="server" AutoPostBack="true">
        <asp:ListItem Value="-1" Text="All" />
        <asp:ListItem Value="1" Text="Activated" />
        <asp:ListItem Value="0" Text="Deactivated" />
    </asp:DropDownList>
    <div id="errorMsg" runat="server" style="color: red"></div>
    <div id="updateMessage" runat="server"></div>
    <asp:Label ID="lb1" runat="server" Visible="false" /><asp:Label ID="lb2" runat="server" Visible="false" />
    <asp:Label ID="lb3" runat="server" Visible="false" /><asp:Label ID="lb4" runat="server" Visible="false" />
    <asp:Label ID="lb5" runat="server" Visible="false" /><asp:Label ID="lb6" runat="server" Visible="false" />
    <asp:GridView ID="Result" runat="server" AutoGenerateColumns="false" DataKeyNames="PriceGroupID" AllowPaging="true" PageSize="5">
        <Columns>
            <asp:BoundField DataField="PromotionPriceName" />
            <asp:TemplateField><ItemTemplate><asp:Label ID="lbStatus" runat="server" /></ItemTemplate></asp:TemplateField>
            <asp:TemplateField><ItemTemplate><asp:LinkButton ID="lbnActivePro" runat="server" CommandName="ActivePro" /></ItemTemplate></asp:TemplateField>
            <asp:TemplateField><ItemTemplate><asp:Label ID="lbPromoSetting" runat="server" /></ItemTemplate></asp:TemplateField>
            <asp:TemplateField><ItemTemplate><asp:Label ID="lbProductSetting" runat="server" /></ItemTemplate></asp:TemplateField>
            <asp:TemplateField><ItemTemplate><asp:Label ID="lbLinkTo" runat="server" /></ItemTemplate></asp:TemplateField>
            <asp:TemplateField><ItemTemplate><asp:Label ID="lbApplyShop" runat="server" /></ItemTemplate></asp:TemplateField>
            <asp:TemplateField><ItemTemplate><asp:ImageButton ID="LnkEdit" runat="server" ImageUrl="~/Images/edit.gif" /></ItemTemplate></asp:TemplateField>
            <asp:TemplateField><ItemTemplate><asp:ImageButton ID="LnkDeleted" runat="server" ImageUrl="~/Images/delete.gif" /></ItemTemplate></asp:TemplateField>
        </Columns>
    </asp:GridView>
</form>
</body>
</html>
