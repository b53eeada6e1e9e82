' Stand-in for DotNetNuke, the CMS that loads this module (it can't be had here and is not rebuilt):
' only the members that the module's files call.

Namespace Entities.Modules

    Public Interface IPortable
        Function ExportModule(ByVal ModuleID As Integer) As String
        Sub ImportModule(ByVal ModuleID As Integer, ByVal Content As String, ByVal Version As String, ByVal UserID As Integer)
    End Interface

    ' A module control, loaded by the host page (Framework.DefaultPage) into its container panel.
    Public Class PortalModuleBase
        Inherits UserControl

        Public ReadOnly Property UserInfo() As Users.UserInfo
            Get
                Return New Users.UserInfo(Request.Cookies("user"))
            End Get
        End Property

        Public ReadOnly Property UserId() As Integer
            Get
                Return UserInfo.UserID
            End Get
        End Property

        Public ReadOnly Property ContainerControl() As Control
            Get
                Return Parent
            End Get
        End Property

        Public Function EditUrl() As String
            Return Request.Path & "?ctl=Edit"
        End Function

    End Class

    Public Class ModuleSettingsBase
        Inherits PortalModuleBase
    End Class

End Namespace

Namespace Entities.Users

    ' Sign-in stand-in: the user is the value of the cookie "user": admin is in the Administrators role,
    ' host is a superuser, any other value is a user with no role; no cookie is an anonymous visitor.
    Public Class UserInfo
        Public UserID As Integer = Common.Utilities.Null.NullInteger
        Public IsSuperUser As Boolean
        Private ReadOnly userName As String

        Public Sub New(ByVal cookie As HttpCookie)
            If cookie Is Nothing Then Return
            UserID = 1
            userName = cookie.Value
            IsSuperUser = userName = "host"
        End Sub

        Public Function IsInRole(ByVal roleName As String) As Boolean
            Return userName = "admin" AndAlso roleName = "Administrators"
        End Function
    End Class

End Namespace

Namespace Common.Utilities

    Public Class Null
        Public Const NullInteger As Integer = -1
    End Class

    Public Class XmlUtils
        Public Shared Function XMLEncode(ByVal text As String) As String
            Return SecurityElement.Escape(text)
        End Function
    End Class

End Namespace

Namespace Common

    Public Module Globals
        ' The URL of the page that the module is on.
        Public Function NavigateURL() As String
            Return HttpContext.Current.Request.Path
        End Function

        ' Parses Content and returns its node that ContentType names.
        Public Function GetContent(ByVal Content As String, ByVal ContentType As String) As XmlNode
            Dim doc As New XmlDocument
            doc.LoadXml(Content)
            Return doc.SelectSingleNode(ContentType)
        End Function
    End Module

End Namespace

Namespace Services.Exceptions

    Public Class Exceptions
        ' Shows the exception's message inside the module, so that a failure is seen on the page.
        Public Shared Sub ProcessModuleLoadException(ByVal ctrl As Control, ByVal exc As Exception)
            ctrl.Controls.Add(New LiteralControl(HttpUtility.HtmlEncode(exc.Message)))
        End Sub
    End Class

End Namespace
