<%@ Page Language="vb" %>
<%-- Stand-in for the report module, another program that is not here: it shows which batch it was asked to print. --%>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>報表選單</title></head>
<body>
    報表選單：列印批號 <span id="csmBatchNo"><%= HttpUtility.HtmlEncode(Request.QueryString("csmBatchNo")) %></span>
    （年度 <%= HttpUtility.HtmlEncode(Request.QueryString("csmYear")) %>，系統號 <%= HttpUtility.HtmlEncode(Request.QueryString("csmNo")) %>）
</body>
</html>
