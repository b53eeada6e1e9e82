Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Xml
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Globals
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Search
Imports DotNetNuke.Entities.Modules
Imports System.Data.SqlClient

#Region " IPortable Implementation"

Public Class FeatureController
    Implements IPortable

#Region "Public Methods"

    ''' <summary>
    ''' Builds one &lt;ipcountrycode&gt; element holding a &lt;row&gt; for every IPCountryCode row,
    ''' whatever ModuleID is. Each value goes into an element named after its column, so the element
    ''' order follows the SELECT * column order.
    ''' </summary>
    Public Function ExportModule(ByVal ModuleID As Integer) As String Implements IPortable.ExportModule
        Dim Content As String = ""
        Dim arrColumns() As String
        Dim ds As DataSet = New DataSet
        Dim value As Object
        Dim dr As DataRow
        Dim i As Integer

        ds = HexaDB.exportData()
        i = 0

        ReDim arrColumns(ds.Tables(0).Columns.Count - 1)
        For i = 0 To arrColumns.Length - 1
            arrColumns(i) = ds.Tables(0).Columns(i).ColumnName
        Next

        Content = Content & "<ipcountrycode>"
        For Each dr In ds.Tables(0).Rows
            i = 0
            Content = Content & "<row>"
            For Each value In dr.ItemArray
                ' ItemArray is walked in the same order as the column list, so i pairs each value
                ' with its column name. Only the value is XML-encoded, and a database null becomes
                ' an empty element because DBNull.ToString gives an empty string.
                Content = Content & "<" & arrColumns(i) & ">" & XmlUtils.XMLEncode(value.ToString) & "</" & arrColumns(i) & ">"
                i = i + 1
            Next
            Content = Content & "</row>"
        Next
        Content = Content & "</ipcountrycode>"

        Return Content
    End Function

    Public Sub ImportModule(ByVal ModuleID As Integer, ByVal Content As String, ByVal Version As String, ByVal UserID As Integer) Implements IPortable.ImportModule
        Dim xmlRow As XmlNode
        Dim xmlContent As XmlNode

        xmlContent = GetContent(Content, "ipcountrycode")

        ' The table is emptied before any row is read, so an import replaces the whole list rather
        ' than merging into it.
        HexaDB.truncateIPCountryCode()

        For Each xmlRow In xmlContent.SelectNodes("row")
            ' Child 0 of each row is skipped and children 1, 2 and 3 are passed as code, name and
            ' URL. This depends on the exported column order putting those values at exactly these
            ' positions.
            HexaDB.addCountry(xmlRow.ChildNodes(1).InnerText, xmlRow.ChildNodes(2).InnerText, xmlRow.ChildNodes(3).InnerText)
        Next
    End Sub

#End Region

End Class

#End Region
