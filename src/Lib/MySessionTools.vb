Namespace Global.MySessionTools

    ''' <summary>The signed-in user's values, kept in Session.</summary>
    Public Class SessionManager

        Public Shared Property Default_Year As Integer
            Get
                ' A missing value reads as "" and so as 0, and Val's Double is narrowed to
                ' Integer. This needs a current request with session state.
                Return Val(HttpContext.Current.Session("Default_Year") & "")
            End Get
            Set(value As Integer)
                HttpContext.Current.Session("Default_Year") = value
            End Set
        End Property

        Public Shared Property Default_Month As Integer
            Get
                Return Val(HttpContext.Current.Session("Default_Month") & "")
            End Get
            Set(value As Integer)
                HttpContext.Current.Session("Default_Month") = value
            End Set
        End Property

        Public Shared Property Login_UserName As String
            Get
                ' Gives "" when no one has signed in, which MyBasePage's session check treats as
                ' not signed in.
                Return HttpContext.Current.Session("Login_UserName") & ""
            End Get
            Set(value As String)
                HttpContext.Current.Session("Login_UserName") = value
            End Set
        End Property
    End Class
End Namespace
