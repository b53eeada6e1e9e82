Imports System
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports System.Collections.Generic

Imports System.Numerics

Public Class HexaDB
    ''' <summary>
    ''' Read once from the SiteSqlServer appSettings key when the class is first used. Each query
    ''' below opens its own connection from this string.
    ''' </summary>
    Public Shared strConnection As String = ConfigurationManager.AppSettings("SiteSqlServer")

#Region "Query functions"

    ''' <summary>
    ''' Runs the SQL text as given and returns all its result sets. Fill opens and closes the
    ''' connection itself, so no connection stays open after the call.
    ''' </summary>
    Public Shared Function doQuery(ByVal strSQL As String) As DataSet
        Dim sqlRead As SqlDataAdapter = New SqlDataAdapter(strSQL, strConnection)
        Dim dsCommand As DataSet = New DataSet

        'Extracts results into DataSet
        sqlRead.Fill(dsCommand)

        'Close up shop
        sqlRead.Dispose()

        Return dsCommand
    End Function

    ''' <summary>
    ''' Returns the row count reported by ExecuteNonQuery. The Finally closes the connection even
    ''' when the statement throws, and the exception still reaches the caller.
    ''' </summary>
    Public Shared Function doNonQuery(ByVal strSQL As String) As Integer
        Dim dbConnect As SqlConnection = New SqlConnection(strConnection)
        Dim cmdSQL As SqlCommand = New SqlCommand(strSQL, dbConnect)
        Dim intReturn As Integer = 0

        'Open connection & execute update query + Close connection
        cmdSQL.Connection.Open()
        Try
            intReturn = cmdSQL.ExecuteNonQuery()
        Finally
            cmdSQL.Connection.Close()

            'Close up shop
            cmdSQL.Dispose()
        End Try

        Return intReturn
    End Function

    Private Shared Function doQueryParams(ByVal strSQL As String, ByVal ParamArray sqlParams() As SqlParameter) As DataSet
        Dim sqlRead As SqlDataAdapter = New SqlDataAdapter(strSQL, strConnection)
        Dim dsCommand As DataSet = New DataSet

        For Each sqlParam As SqlParameter In sqlParams
            ' A parameter whose value is Nothing is sent as an empty string, so the command always
            ' carries a value for every placeholder.
            If sqlParam.Value Is Nothing Then sqlParam.Value = ""
            sqlRead.SelectCommand.Parameters.Add(sqlParam)
        Next

        sqlRead.Fill(dsCommand)
        sqlRead.Dispose()

        Return dsCommand
    End Function

    ''' <summary>
    ''' Same open, execute and close pattern as doNonQuery, with each parameter added to the command
    ''' first; empty values are handled as in doQueryParams.
    ''' </summary>
    Private Shared Function doNonQueryParams(ByVal strSQL As String, ByVal ParamArray sqlParams() As SqlParameter) As Integer
        Dim dbConnect As SqlConnection = New SqlConnection(strConnection)
        Dim cmdSQL As SqlCommand = New SqlCommand(strSQL, dbConnect)
        Dim intReturn As Integer = 0

        For Each sqlParam As SqlParameter In sqlParams
            If sqlParam.Value Is Nothing Then sqlParam.Value = ""
            cmdSQL.Parameters.Add(sqlParam)
        Next

        cmdSQL.Connection.Open()
        Try
            intReturn = cmdSQL.ExecuteNonQuery()
        Finally
            cmdSQL.Connection.Close()
            cmdSQL.Dispose()
        End Try

        Return intReturn
    End Function

#End Region

#Region "DB functions"

    ''' <summary>
    ''' When strStatus is not blank it is spliced in right after the WHERE conditions, so it has to
    ''' be text that continues that clause, such as one starting with AND. Blank and '-' codes are
    ''' always excluded, and rows are sorted by countryLONG.
    ''' </summary>
    Public Shared Function displayCountry(ByVal strStatus As String) As DataSet
        Dim strSQL As String

        strSQL = " SELECT DISTINCT countrySHORT, countryLONG FROM IPCountry WHERE countrySHORT <> '' AND countrySHORT <> '-'"

        If strStatus.Trim <> "" Then
            strSQL += " " & strStatus & " "
        End If

        strSQL += " ORDER BY countryLONG "

        Return doQuery(strSQL)
    End Function

    Public Shared Function checkCountryExist(ByVal strCountryCode As String) As Integer
        Dim dsCommand As DataSet = New DataSet
        Dim count As Integer = 0
        Dim i As Integer
        Dim strResult As String
        Dim strSQL As String

        strSQL = " SELECT COUNT(*) "
        strSQL += " FROM IPCountryCode "

        ' With a blank code the WHERE is left out and the count covers the whole table. The
        ' parameter is still attached but goes unused.
        If strCountryCode.Trim <> "" Then
            strSQL += " WHERE countryCODE = @countryCODE"
        End If

        dsCommand = doQueryParams(strSQL, New SqlParameter("@countryCODE", strCountryCode))

        ' COUNT(*) yields a single row, so the loop sets count once. Blank text is read as 0.
        For i = 0 To dsCommand.Tables(0).Rows.Count - 1
            strResult = dsCommand.Tables(0).Rows(i).Item(0).ToString

            If strResult.Trim = "" Then
                strResult = "0"
            End If

            count = Int32.Parse(strResult)
        Next

        Return count
    End Function

    Public Shared Function addCountry(ByVal strCountryCode As String, ByVal strCountryName As String, ByVal strPageURL As String) As Integer
        Dim strSQL As String
        Dim count As Integer

        ' ProperCase capitalises each word, so "UNITED KINGDOM" is stored as "United Kingdom".
        strCountryName = StrConv(strCountryName, VbStrConv.ProperCase)

        strSQL = " INSERT INTO IPCountryCode (countryCODE, countryNAME, pageURL) VALUES (@countryCODE, @countryNAME, @pageURL)"

        count = doNonQueryParams(strSQL, New SqlParameter("@countryCODE", strCountryCode), New SqlParameter("@countryNAME", strCountryName), New SqlParameter("@pageURL", strPageURL))

        ' Rows affected: 1 for a successful insert. Edit treats 0 as failure.
        Return count
    End Function

    Public Shared Function listCountry() As DataSet
        Dim strSQL As String

        strSQL = " SELECT ID, countryCODE, countryNAME, pageURL FROM IPCountryCode ORDER BY ID "

        Return doQuery(strSQL)
    End Function

    Public Shared Sub deleteCountry(ByVal strCountryID As String)
        Dim strSQL As String

        strSQL = " DELETE FROM IPCountryCode WHERE ID = @ID"
        doNonQueryParams(strSQL, New SqlParameter("@ID", strCountryID))
    End Sub

    ''' <summary>
    ''' Returns one row per matching entry, so a code added more than once gives several URLs; View
    ''' uses the first.
    ''' </summary>
    Public Shared Function redirectPage(ByVal strCountryCode As String) As DataSet
        Dim strSQL As String

        strSQL = " SELECT pageURL FROM IPCountryCode WHERE countryCODE = @countryCODE"

        Return doQueryParams(strSQL, New SqlParameter("@countryCODE", strCountryCode))
    End Function

    ''' <summary>
    ''' Converts the address to its decimal form, then takes the row with the smallest ipTO not
    ''' below it. Only ipTO is compared, never a range start.
    ''' </summary>
    Public Shared Function getVelvaNor(ByVal strIP As String) As DataSet
        Dim strCommand As String
        Dim strIPN As String

        strIPN = IP2Decimal(strIP)

        strCommand = " SELECT TOP 1 countrySHORT, countryLONG FROM IPCountry "
        ' Padding to 39 digits, the length of the largest 128-bit value, makes this text
        ' comparison follow numeric order only when ipTO holds digit strings padded the same way.
        strCommand += " WHERE ipTO >= '" & strIPN.PadLeft(39, "0"c) & "' ORDER BY ipTO"

        Return doQuery(strCommand)
    End Function

    ''' <summary>
    ''' GetAddressBytes gives network (big-endian) order. On a little-endian host the array is
    ''' reversed so BitConverter reads the intended value. Because the array is passed ByRef, the
    ''' caller's array is replaced.
    ''' </summary>
    Public Shared Sub LittleEndian(ByRef byteArr As Byte())
        If BitConverter.IsLittleEndian Then
            Dim bytelist As New List(Of Byte)(byteArr)

            bytelist.Reverse()

            byteArr = bytelist.ToArray()
        End If
    End Sub

    ' Convert IPv4 and IPv6 to decimal numbers
    Public Shared Function IP2Decimal(ByVal strParam As String) As String
        Dim ipAddr As IPAddress = Nothing
        ' We declare 2 variables for keeping the results (IPv4 and IPv6 are 32-bit and 128-bit numbers respectively)
        Dim numIP As BigInteger = BigInteger.Zero

        ' We use the IPAddress class's TryParse method to check 
        ' whether the given string can be parsed into an IP Address object
        If IPAddress.TryParse(strParam, ipAddr) Then
            ' If the IP Address can be parsed, get the bytes of that IP Address
            Dim ipBytes As Byte() = ipAddr.GetAddressBytes()

            ' The IP bytes are returned as big-endian order, and we need to convert to little-endian
            LittleEndian(ipBytes)

            ' If the number of bytes are more than 8, it is IPv6
            If ipBytes.Length > 8 Then
                ' Convert to BigInteger, first 8 bytes
                numIP = BitConverter.ToUInt64(ipBytes, 8)
                ' Shift the value to the left by 8 bytes (64 bits)
                numIP <<= 64
                ' And add the last 8 bytes to form a 128-bit value
                numIP += BitConverter.ToUInt64(ipBytes, 0)
            Else
                ' Otherwise, it is IPv4, convert to BigInteger
                numIP = BitConverter.ToUInt32(ipBytes, 0)
            End If
        End If

        ' If the input is a dotted IPv4 address, map it into the IPv4-mapped IPv6 range (::FFFF:0:0/96)
        If Regex.IsMatch(strParam, "^\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}$") Then
            Dim ipv4MappedPrefix As BigInteger = New BigInteger(281470681743360)
            numIP = numIP + ipv4MappedPrefix
        End If

        ' Returns the finalised value in string
        Return numIP.ToString()
    End Function

    ''' <summary>
    ''' Returns all columns of IPCountryCode in table order. ExportModule names its elements after
    ''' these columns.
    ''' </summary>
    Public Shared Function exportData() As DataSet
        Dim strCommand As String

        strCommand = " SELECT * FROM IPCountryCode"

        Return doQuery(strCommand)
    End Function

    ''' <summary>
    ''' Removes every row at once. ImportModule calls this before re-adding the imported rows.
    ''' </summary>
    Public Shared Sub truncateIPCountryCode()
        Dim strCommand As String

        strCommand = "TRUNCATE TABLE IPCountryCode"

        doNonQuery(strCommand)
    End Sub

    ''' <summary>
    ''' Same logic as checkCountryExist. It counts rows with this code, or the whole table when the
    ''' code is blank; View treats any nonzero count as blocked.
    ''' </summary>
    Public Shared Function blockCountry(ByVal strCountrySHORT As String) As Integer
        Dim dsCommand As DataSet = New DataSet
        Dim count As Integer = 0
        Dim i As Integer
        Dim strResult As String
        Dim strSQL As String

        strSQL = " SELECT COUNT(*) "
        strSQL += "FROM IPCountryCode "

        If strCountrySHORT.Trim <> "" Then
            strSQL += " WHERE countryCODE = @countryCODE"
        End If

        dsCommand = doQueryParams(strSQL, New SqlParameter("@countryCODE", strCountrySHORT))

        For i = 0 To dsCommand.Tables(0).Rows.Count - 1
            strResult = dsCommand.Tables(0).Rows(i).Item(0).ToString

            If strResult.Trim = "" Then
                strResult = "0"
            End If

            count = Int32.Parse(strResult)
        Next

        Return count
    End Function

#End Region

End Class
