<%@ Page Language="C#" AutoEventWireup="false" Inherits="LabResult_ResultPrintPreview" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Lab Result</title>
    <script type="text/javascript">
        function ShowError(title, msg) { alert(title + ': ' + msg); }
        function SetWidth() { document.body.style.width = '100%'; }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="LBLerror" runat="server" Text="Panic result not yet viewed by a doctor." Visible="false" />
        <div id="PrintAreaDiv" runat="server"></div>
    </form>
</body>
</html>
