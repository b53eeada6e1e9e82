Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Exceptions.Exceptions
Imports DotNetNuke.Services.Localization
Imports System.Web.UI
Imports System.Data.SqlClient

Partial Public Class View
    Inherits IPCountryRedirectionVBModuleBase

#Region "Event Handlers"

    ''' <summary>
    ''' Visitors are looked up and possibly redirected. Administrators and superusers see their
    ''' detected country and block status instead, so they are never redirected.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim useForwardedFor As Integer
        Dim strIP As String

        ' X-Forwarded-For counts only from a proxy on this machine, and its last address is the one that proxy saw
        If Not Request.ServerVariables("HTTP_X_FORWARDED_FOR") Is Nothing Then
            ' The header is used only when it is not blank and the direct peer in REMOTE_ADDR is a
            ' loopback address.
            If Request.ServerVariables("HTTP_X_FORWARDED_FOR").Trim = "" OrElse Not System.Net.IPAddress.IsLoopback(System.Net.IPAddress.Parse(Request.ServerVariables("REMOTE_ADDR"))) Then
                useForwardedFor = 0
            Else
                useForwardedFor = 1
            End If
        Else
            useForwardedFor = 0
        End If

        strIP = CStr(IIf(useForwardedFor <> 0, Trim(Mid(Request.ServerVariables("HTTP_X_FORWARDED_FOR"), InStrRev(Request.ServerVariables("HTTP_X_FORWARDED_FOR"), ",") + 1)), Request.ServerVariables("REMOTE_ADDR")))

        Try
            If Not UserInfo.IsInRole("Administrators") AndAlso UserInfo.IsSuperUser = False Then
                ContainerControl.Visible = False
                lnkSettings.Visible = False
                adminGuideLabel.Visible = False

                Dim dsVelvaNor As DataSet = HexaDB.getVelvaNor(strIP)

                If dsVelvaNor.Tables(0).Rows.Count > 0 Then
                    Dim strCountrySHORT As String = CStr(dsVelvaNor.Tables(0).Rows(0)("countrySHORT"))
                    ' A redirect happens only when the visitor's country code is listed. Redirect
                    ' with True ends the response, so nothing after it runs.
                    Dim dsRedirectPage As DataSet = HexaDB.redirectPage(strCountrySHORT)

                    If dsRedirectPage.Tables(0).Rows.Count > 0 Then
                        Response.Redirect(CStr(dsRedirectPage.Tables(0).Rows(0)("pageURL")), True)
                    End If
                End If
            Else
                lnkSettings.Visible = True
                lnkSettings.NavigateUrl = EditUrl()
                labelStatus.Visible = True

                GetCountry(strIP)
            End If
        Catch exc As Exception
            ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    ''' <summary>
    ''' A nonzero blockCountry count selects the blocked message, otherwise the visitor's country is
    ''' shown. If the lookup finds no row, the label keeps its existing text.
    ''' </summary>
    Public Sub GetCountry(ByVal strIP As String)
        Dim dsVelvaNor As DataSet = HexaDB.getVelvaNor(strIP)

        If dsVelvaNor.Tables(0).Rows.Count > 0 Then
            Dim strCountryLONG As String = CStr(dsVelvaNor.Tables(0).Rows(0)("countryLONG"))
            Dim strCountrySHORT As String = CStr(dsVelvaNor.Tables(0).Rows(0)("countrySHORT"))
            Dim status As Integer
            Dim strCountry As String
            Dim strText As String

            strCountry = StrConv(strCountryLONG, VbStrConv.ProperCase)

            strText = "Visitor from " & strCountry & " is not allowed to view the content on this module."

            status = HexaDB.blockCountry(strCountrySHORT)

            If status = 0 Then
                strText = "You are from " & strCountry & "."
            End If

            labelStatus.Text = strText
        End If
    End Sub

#End Region

End Class
