' Stand-in for the DotNetNuke host page (Default.aspx): it reads the module's manifest and loads the control
' whose key is the ctl query value (none: the view control) into its container panel. Administrators get the
' module's export at ?ctl=Export, wrapped in <content type="..." version="...">, and a POST of that XML to
' ?ctl=Import hands the inner content to the business controller class's ImportModule.
Namespace Framework

    Public Class DefaultPage
        Inherits Page

        Protected ContainerPanel As Panel

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            Dim manifest As New XmlDocument
            manifest.Load(Directory.GetFiles(Server.MapPath("~/DesktopModules"), "*.dnn", SearchOption.AllDirectories)(0))
            Dim package As XmlElement = manifest.SelectSingleNode("//package")
            Dim key As String = If(Request.QueryString("ctl"), "")

            If key = "Export" OrElse key = "Import" Then
                Dim user As New Entities.Users.UserInfo(Request.Cookies("user"))
                If Not user.IsInRole("Administrators") AndAlso Not user.IsSuperUser Then Response.Redirect(Request.Path, True)
                Dim controller As Entities.Modules.IPortable = Activator.CreateInstance(Type.GetType(manifest.SelectSingleNode("//businessControllerClass").InnerText, True))
                Response.ContentType = "text/xml"
                If key = "Export" Then
                    Response.Write("<content type=""" & package.GetAttribute("name") & """ version=""" & package.GetAttribute("version") & """>" & controller.ExportModule(-1) & "</content>")
                Else
                    Dim content As New XmlDocument
                    content.Load(Request.InputStream)
                    controller.ImportModule(-1, content.DocumentElement.InnerXml, content.DocumentElement.GetAttribute("version"), user.UserID)
                End If
                Response.End()
            End If

            ContainerPanel.Controls.Add(LoadControl("~/" & manifest.SelectSingleNode("//moduleControl[controlKey='" & key & "']/controlSrc").InnerText))
        End Sub

    End Class

End Namespace
