Imports System.Web.UI.HtmlControls

Namespace Global.MyWebTools

    Public Class WebMsgBox
        ''' <summary>Shows the message as an alert when the current page loads in the browser.</summary>
        Public Shared Sub Show(ByVal parMsg As String)
            ' The current handler must be a Page, otherwise the cast throws.
            Dim objPage As Page = CType(HttpContext.Current.Handler, Page)
            ' A fresh Guid key on each call lets several messages in one request each register,
            ' where a repeated key would register only once. JavaScriptStringEncode with True adds
            ' the enclosing quotes and escapes the text inside the script.
            objPage.ClientScript.RegisterStartupScript(GetType(WebMsgBox), Guid.NewGuid().ToString(),
                "alert(" & HttpUtility.JavaScriptStringEncode(parMsg, True) & ");", True)
        End Sub
    End Class

    ''' <summary>Reads and writes the value of a control found by id.</summary>
    Public Class ObjCtrlTool

        Public Shared Function FindCtrl(ByVal parContainer As Control, ByVal parID As String) As Control
            ' FindControl searches only the container's naming container and gives Nothing when
            ' the id is not found.
            Return parContainer.FindControl(parID)
        End Function

        Public Shared Function GetCtrlVal(ByVal parContainer As Control, ByVal parID As String) As String
            Dim objCtrl As Control = FindCtrl(parContainer, parID)
            ' A CheckBox gives "1" or "0". A control that is not found, or is of none of these
            ' kinds, gives "".
            If TypeOf objCtrl Is CheckBox Then Return MyTools.BooleanTool.BooleanToString(CType(objCtrl, CheckBox).Checked)
            If TypeOf objCtrl Is ListControl Then Return CType(objCtrl, ListControl).SelectedValue
            If TypeOf objCtrl Is ITextControl Then Return CType(objCtrl, ITextControl).Text
            If TypeOf objCtrl Is HiddenField Then Return CType(objCtrl, HiddenField).Value
            If TypeOf objCtrl Is HtmlInputControl Then Return CType(objCtrl, HtmlInputControl).Value
            Return ""
        End Function

        Public Shared Sub SetCtrlVal(ByVal parContainer As Control, ByVal parID As String, ByVal parValue As Object)
            Dim objCtrl As Control = FindCtrl(parContainer, parID)
            ' A CheckBox is checked when ToMyBoolean accepts the value, and the other kinds take
            ' the text, with Nothing as "". A control that is not found or is of another kind is
            ' left alone.
            If TypeOf objCtrl Is CheckBox Then
                CType(objCtrl, CheckBox).Checked = MyExtensionsTools.ExtenBoolean.ToMyBoolean(parValue & "")
            ElseIf TypeOf objCtrl Is ITextControl Then
                CType(objCtrl, ITextControl).Text = parValue & ""
            ElseIf TypeOf objCtrl Is HiddenField Then
                CType(objCtrl, HiddenField).Value = parValue & ""
            ElseIf TypeOf objCtrl Is HtmlInputControl Then
                CType(objCtrl, HtmlInputControl).Value = parValue & ""
            End If
        End Sub

        Public Shared Sub SetCtrlVal(ByVal parID As String, ByVal parValue As Object)
            SetCtrlVal(CType(HttpContext.Current.Handler, Page), parID, parValue)
        End Sub

        Public Shared Sub SetCtrlToolTip(ByVal parID As String, ByVal parText As String)
            ' The control must exist and be a WebControl: one that is not found gives a null
            ' reference, and another kind gives an invalid cast.
            CType(FindCtrl(CType(HttpContext.Current.Handler, Page), parID), WebControl).ToolTip = parText
        End Sub
    End Class
End Namespace
