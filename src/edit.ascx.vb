Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Globals
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Security
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Exceptions.Exceptions
Imports DotNetNuke.Services.Localization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Partial Public Class Edit
    Inherits IPCountryRedirectionVBModuleBase

#Region "Event Handlers"

    ''' <summary>
    ''' The access check runs only on the first load. Anonymous users, and anyone neither in
    ''' Administrators nor a superuser, are sent to the page's default URL and the response is
    ''' ended.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If Not Page.IsPostBack Then
                Dim ds As DataSet

                Dim strStatus As String = ""

                If UserId = Null.NullInteger OrElse (Not UserInfo.IsInRole("Administrators") AndAlso UserInfo.IsSuperUser = False) Then
                    Response.Redirect(NavigateURL(), True)
                End If

                ' With an empty status no extra filter is added, so every listed country appears.
                ds = HexaDB.displayCountry(strStatus)

                If ds.Tables(0).Rows.Count > 0 Then
                    countries.DataSource = ds
                    countries.DataTextField = "countryLONG"
                    countries.DataValueField = "countrySHORT"
                    countries.DataBind()

                    ' The placeholder has an empty value, which the blank-country check in
                    ' btnAdd_Click rejects.
                    countries.Items.Insert(0, New ListItem("Please select a country", ""))
                End If
            End If

            ' Runs on every request, postbacks included, so the grid shows the table as it stands
            ' after each action.
            ShowCountry()
        Catch exc As Exception
            ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    Protected Sub mainBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Response.Redirect(NavigateURL(), True)
    End Sub

    Public Sub ShowCountry()
        Dim dsCountry As DataSet = HexaDB.listCountry()

        If dsCountry.Tables(0).Rows.Count > 0 Then
            countryGridView.Visible = True
            countryGridView.DataSource = dsCountry
            countryGridView.DataBind()
        Else
            countryGridView.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' When the URL box is empty or only spaces, nothing is added and no message is shown.
    ''' </summary>
    Protected Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim strCountry As String = countries.SelectedValue
        Dim strCountryName As String = countries.SelectedItem.Text
        Dim trimUrlLink As String = urlLinkTextBox.Text.Trim

        If trimUrlLink.Length > 0 Then
            Dim validateMatch As Boolean = System.Text.RegularExpressions.Regex.IsMatch(trimUrlLink, "^(ht|f)tp(s?)\:\/\/[0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*(:(0-9)*)*(\/?)([a-zA-Z0-9\-\.\?\,\'\/\\\+&%\$#_]*)?$")
            Dim status As Integer

            If validateMatch = True Then
                Try
                    If strCountry.Trim <> "" Then
                        ' A nonzero count means the code is already listed, so it is not inserted
                        ' a second time.
                        If HexaDB.checkCountryExist(strCountry) > 0 Then
                            errorLabel.Text = "You are now blocking web visitors from this country to view your page."
                        Else
                            status = HexaDB.addCountry(strCountry, strCountryName, trimUrlLink)

                            If status <> 0 Then
                                errorLabel.Text = "You have successfully block this country from viewing this page."
                            Else
                                errorLabel.Text = "You have failed to block this country."
                            End If
                        End If

                        ShowCountry()
                    Else
                        errorLabel.Text = "Please select a country."

                        ShowCountry()
                    End If
                Catch exc As Exception
                    ProcessModuleLoadException(Me, exc)
                End Try
            Else
                errorLabel.Text = "Please enter the correct full URL address. For example: http://www.website.example"

                ShowCountry()
            End If
        End If
    End Sub

    Protected Sub countryGridView_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' JavaScriptStringEncode escapes the country name so a quote in it cannot end the
            ' confirm string. Every data row's template needs a control with ID btnDelete, or
            ' DirectCast fails on Nothing.
            DirectCast(e.Row.FindControl("btnDelete"), WebControl).Attributes.Add("onclick", "javascript:return confirm('Are you sure you want to remove this country: " & HttpUtility.JavaScriptStringEncode(CStr(DataBinder.Eval(e.Row.DataItem, "countryNAME"))) & "?');")
        End If
    End Sub

    Protected Sub countryGridView_RowCommand(ByVal sender As Object, ByVal e As GridViewCommandEventArgs)
        If e.CommandName = "Delete" Then
            ' CommandArgument carries the row ID as text; the DELETE parameter takes it as given.
            HexaDB.deleteCountry(CStr(e.CommandArgument))
        End If
    End Sub

    Protected Sub countryGridView_RowDeleting(ByVal sender As Object, ByVal e As GridViewDeleteEventArgs)
        If countryGridView.Rows.Count > 0 Then
            ' DataKeys works only when the grid's DataKeyNames names the ID column. ShowCountry
            ' then rebinds the grid so the removed row disappears.
            HexaDB.deleteCountry(CStr(countryGridView.DataKeys(e.RowIndex).Value))
        End If

        ShowCountry()
    End Sub

#End Region

End Class
