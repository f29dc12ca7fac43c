<%@ Page Language="VB" AutoEventWireup="false" EnableSessionState="true" CodeBehind="PrintDisbill.aspx.vb"
    Inherits="IP_PrintDisbill" %>
<%@ Import Namespace="System.Web" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server" id="Head1">
    <meta content="width=device-width, initial-scale=1.0, maximum-scale=1.0, user-scalable=0"
        name="viewport" />
    <link href="../CSS/bluestyle.css" rel="stylesheet" type="text/css" />
    <link href="../CSS/StyleReport.css" rel="stylesheet" type="text/css" />
    <link href="../CSS/EMRPatientRecord.css" rel="Stylesheet" type="text/css" />
   <script type="text/javascript" src="../jqueryui/js/jquery-1.9.0.js"></script>
    <link rel="shortcut icon" href="../img/favicon.ico" />
    <title></title>
    <script type="text/javascript">
        $(document).ready(function () {
            //////////////Close dialogbox /////////////////////
            $('body').on('click', '#imgbtnclose,#btnDialogClose', '', function () {
                if ('<% Response.Write(HttpUtility.JavaScriptStringEncode(Request("Page"))) %>' == "OPAllsettlmentRFnd")
                {
                    window.history.back("OP/Allsettlement.aspx?OPNo=<%=HttpUtility.JavaScriptStringEncode(Convert.ToString(Session("OPNo"))) %>")
                }
                if ('<% Response.Write(HttpUtility.JavaScriptStringEncode(Request("Page"))) %>' == "EDPrintBill")
                {
                    window.history.back("ED/EDBill.aspx?AccessionNum=<%=HttpUtility.JavaScriptStringEncode(Convert.ToString(Session("AccessionNum"))) %>")
                }
                else {
                    if ('<% Response.Write(HttpUtility.JavaScriptStringEncode(Request("Page"))) %>' == "ResidentCashout") {

                        window.open("IP/IPCashout.aspx?IPNo=<%=HttpUtility.JavaScriptStringEncode(Request("IPNo")) %>&Page=ResidentCashout", "_self",'top=0,left=70,directories=no,location=no,menubar=no,titlebar=no,toolbar=no,resizable=yes,scrollbars=yes,status=no');
                    }
                    else {
                        window.history.go(-1);
                    }
                }
            }); 
        });  
    </script>
</head>
<body>
    <form id="form1" runat="server">
    <div>
        <div class="TitleDisplay" style="display:none"><span id="spTitle" runat="server">Print Preview</span>
      
        <div id="PrintAreaDiv" runat="server" style="display:block">
            </div>
        </div>
    </div>
    </form>
</body>
</html>
