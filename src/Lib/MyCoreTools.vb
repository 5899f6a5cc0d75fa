Imports System.Collections.Specialized
Imports System.Web.Security
Imports System.Web.UI.HtmlControls

Namespace Global.MyCoreTools

    Public Class EnumFun
        Public Enum PageAction
            None
            Add
            Modify
            WithIn
            Edit
            Cancel
            OKBtn
            btnSearch
            btnDetailPass
        End Enum
    End Class

    ''' <summary>The query string values of a page.</summary>
    Public Class ParamBox
        Private ReadOnly objValues As NameValueCollection

        Public Sub New(ByVal parValues As NameValueCollection)
            objValues = parValues
        End Sub

        Default Public ReadOnly Property Item(ByVal parKey As String) As String
            Get
                ' A missing key gives "" rather than Nothing, through & "". For example ?mod=edit
                ' makes Get_Mode "edit", and no mod makes it "".
                Return objValues(parKey) & ""
            End Get
        End Property

        Public ReadOnly Property Get_Mode As String
            Get
                Return Item("mod")
            End Get
        End Property
    End Class

    ''' <summary>Base of the pages: sign-in and session checks, no-cache, the page's action and its query string.</summary>
    Public Class MyBasePage
        Inherits Page

        Public Property CheckAuthentication As Boolean
        Public Property CheckSession As Boolean
        Public Property AddMetaNoCache As Boolean

        Public ReadOnly Property objParamBox As ParamBox
            Get
                ' Each read creates a new ParamBox over the live query string.
                Return New ParamBox(Request.QueryString)
            End Get
        End Property

        Public Property PageAction As EnumFun.PageAction
            Get
                ' ViewState keeps the value across postbacks of the same page; until it is set,
                ' the action reads as None.
                Return If(ViewState("PageAction"), EnumFun.PageAction.None)
            End Get
            Set(value As EnumFun.PageAction)
                ViewState("PageAction") = value
            End Set
        End Property

        Protected Overrides Sub OnPreLoad(ByVal e As EventArgs)
            ' Runs before the page's Load. When sign-in is required and missing, or the session
            ' check is on and the session has no user name, the user is sent to the login page.
            ' Response.End then stops the request, so the base PreLoad and the page's handlers
            ' never run.
            If (CheckAuthentication AndAlso Not User.Identity.IsAuthenticated) _
                OrElse (CheckSession AndAlso MySessionTools.SessionManager.Login_UserName = "") Then
                FormsAuthentication.RedirectToLoginPage()
                Response.End()
            End If
            If AddMetaNoCache Then
                Response.Cache.SetCacheability(HttpCacheability.NoCache)
                ' Header is Nothing when the page has no server-side head, and then only the
                ' response cache setting applies.
                If Header IsNot Nothing Then Header.Controls.Add(New HtmlMeta With {.HttpEquiv = "Pragma", .Content = "no-cache"})
            End If
            MyBase.OnPreLoad(e)
        End Sub
    End Class
End Namespace
