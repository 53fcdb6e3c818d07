<%@ Page Language="C#" AutoEventWireup="false" Inherits="Preferences_settingKDSSaleModeProperty" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>KDS Sale Mode Setting</title>
</head>
<body>
    <form id="mainForm" runat="server">
        <div id="dvAccessDenied" runat="server"></div>
        <div id="showContent" runat="server">
            <h2><asp:Label ID="lblHeader" runat="server" /></h2>
            <asp:DropDownList ID="cboShopName" runat="server" AutoPostBack="true" />
            <asp:Button ID="cmdSaveData" runat="server" />
            <div id="dvUpdateText" runat="server"></div>
            <div id="dvErrorMsg" runat="server"></div>
            <div id="dvDisplaySetting" runat="server"></div>
            <asp:Button ID="cmdSaveData2" runat="server" />
        </div>
    </form>
</body>
</html>
