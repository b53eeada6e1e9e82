Imports System
Imports System.Web.UI.WebControls
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Exceptions

#Region " Base Classes "

Public Class IPCountryRedirectionVBModuleBase

    Inherits PortalModuleBase

    ''' <summary>
    ''' Reads tid from the query string. Returns -1 when it is absent or not a valid integer, so
    ''' callers can test for -1 instead of catching a parse error.
    ''' </summary>
    Public ReadOnly Property ItemId() As Integer
        Get
            Dim _itemId As String = Request.QueryString("tid")
            Dim _id As Integer
            If Not _itemId Is Nothing AndAlso Integer.TryParse(_itemId, _id) Then
                Return _id
            Else
                Return -1
            End If
        End Get
    End Property

End Class

''' <summary>
''' Adds no members to ModuleSettingsBase. It gives this module's settings control a shared base
''' type of its own.
''' </summary>
Public Class IPCountryRedirectionVBSettingsBase

    Inherits ModuleSettingsBase

End Class

#End Region
