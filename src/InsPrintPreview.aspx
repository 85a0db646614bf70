<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="InsPrintPreview.aspx.vb" Inherits="EMR_PrintPreview" %>
<%-- Language is C# only because Mono compiles this markup's class at run time and has no VB compiler for that; the code is in the VB code-behind. --%>
<!DOCTYPE html>
<html>
<head>
    <title>Print Preview</title>
    <script type="text/javascript">
        function ShowError(title, message) { alert(title + ': ' + message); }
    </script>
</head>
<body>
    <form id="frmPrintPreview" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <div id="divTools" runat="server"><span id="spTitle" runat="server"></span> <input type="button" value="Print" onclick="window.print();" /></div>
        <div id="PrintAreaDiv" runat="server"></div>
        <input type="hidden" id="hdn_radiovalue" runat="server" />
    </form>
</body>
</html>
