' Reads and writes rows of the Company table in SQL Server, with a few joined lookups on
' ProductException, CompanyType, Group, CompanyContact, Suburb and State. Every method is Shared
' and works on a SqlConnection the caller supplies, building commands through
' SqlCommandFactory.Create with Nothing as the transaction. The exceptions are one GetPriceLevel
' overload, which forwards a transaction, and the export query, which opens its own connection
' from a string. Most single-value lookups read every matching row, keep the last non-null value,
' and return a fixed default such as -1, 0 or an empty string when nothing matches. Insert and
' InsertSalesForceCompany write a full row and read its identity back on the same connection,
' while Update builds its SET list from whatever parameters it is handed. Option Strict Off is
' what lets reader values typed as Object be assigned straight to Integer, Long and String
' variables.
Option Strict Off
Imports System.Data.SqlClient

Namespace SMSWinForm

''' <summary>
''' Declares no fields, so nothing carries over between calls; a call's outcome depends only on its
''' arguments and on the connection it receives. Methods that call ExecuteReader or ExecuteScalar
''' need a connection that is already open. The DataAdapter-based methods can also start from a
''' closed connection, because Fill opens the connection and closes it again itself.
''' </summary>
Public Class clsSMSCompany


    ''' <summary>
    ''' Returns the company rows whose CompanyCode equals the argument, as a DataTable named
    ''' "Company". If no code matches, the table is empty rather than Nothing; if the code is not
    ''' unique, it holds several rows. Only the four selected columns are present, so a caller that
    ''' reads another Company column by name from this table gets an error.
    ''' </summary>
    Friend Shared Function GetCompanyDataTableByCode(sqlconn As SqlClient.SqlConnection, strCompanyCode As String) As DataTable
        Dim strSQL As String = "SELECT CompanyID, CompanyName, CompanyNote, CompanyDiscount" & _
                          " FROM [Company]" & _
                          " WHERE CompanyCode=@CompanyCode"
        Dim dt As DataTable
        Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlconn, Nothing)
            ' AddWithValue infers the SQL type from the .NET value, so a String becomes NVarChar.
            ' Passing Nothing leaves the parameter without a value, and the command then fails
            ' with a missing-parameter error instead of looking for NULL codes.
            cmd.Parameters.AddWithValue("@CompanyCode", strCompanyCode)
            Dim da As New SqlClient.SqlDataAdapter(cmd)
            dt = New DataTable("Company")
            ' Fill opens the connection if it is closed and leaves it closed afterwards, so this
            ' method works with either connection state, unlike the reader-based lookups further
            ' down.
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns all companies, or only active ones when blnActiveOnly is True, with the same four
    ''' columns as GetCompanyDataTableByCode. No ORDER BY is added, so rows come back in whatever
    ''' order the server produces.
    ''' </summary>
    Friend Shared Function GetCompanyDataTable(ByVal sqlconn As SqlClient.SqlConnection, Optional blnActiveOnly As Boolean = False) As DataTable
        Dim strSQL As String = "SELECT CompanyID, CompanyName, CompanyNote, CompanyDiscount" & _
                          " FROM [Company]"
        If blnActiveOnly Then
            ' The filter tests CompanyInactive = 0. With blnActiveOnly set, this drops rows marked
            ' 1 and also rows whose CompanyInactive is NULL, because a comparison with NULL is
            ' never true in SQL.
            strSQL &= " WHERE CompanyInactive = 0"
        End If
        Dim dt As DataTable
        Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlconn, Nothing)
            Dim da As New SqlClient.SqlDataAdapter(cmd)
            dt = New DataTable("Company")
            da.Fill(dt)
        End Using
        Return dt
    End Function


    ''' <summary>
    ''' Returns the note of the company with the given code, or an empty string both when no row
    ''' matches and when the stored note is NULL.
    ''' </summary>
    Friend Shared Function GetCompanyNote(ByVal sqlconn As SqlClient.SqlConnection, ByVal strCompanyCode As String) As String
        Dim strText As String = ""
        Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyNote From Company WHERE (CompanyCode = @CompanyCode)", sqlconn, Nothing)
            cmd.Parameters.AddWithValue("@CompanyCode", strCompanyCode)
            ' ExecuteScalar yields Nothing when there is no row and DBNull.Value when the note is
            ' NULL. Concatenating with an empty string turns either case into "", which is why no
            ' separate null test is needed. If codes are duplicated, only the first row's note is
            ' used.
            strText = cmd.ExecuteScalar & ""
        End Using
        Return strText
    End Function

    ''' <summary>
    ''' Returns CompanyCustomText4 for the given ID, or an empty string when the company is missing
    ''' or the value is NULL. The loop keeps the last non-null value read, so if several rows
    ''' matched, the last one would win.
    ''' </summary>
    Friend Shared Function GetCustomText4(ByVal sqlconn As SqlClient.SqlConnection, ByVal lngCompanyID As Long) As String
        Dim strText As String = ""
        Using cmn As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyCustomText4 From Company WHERE (CompanyID = @CompanyID)", sqlconn, Nothing)
            cmn.Parameters.AddWithValue("@CompanyID", lngCompanyID)
            ' The reader is closed explicitly at the end. It must be closed before the caller runs
            ' another command on this connection, because SqlClient allows only one open reader
            ' per connection unless multiple active result sets are enabled.
            Dim dtrReader As SqlClient.SqlDataReader = cmn.ExecuteReader()
            While dtrReader.Read()
                ' The DBNull test is needed because converting DBNull.Value to String throws
                ' InvalidCastException. A NULL value therefore leaves the empty default in place.
                If Not dtrReader(0) Is System.DBNull.Value Then strText = dtrReader(0)
            End While
            dtrReader.Close()
        End Using
        Return strText
    End Function

    ''' <summary>
    ''' Returns the FreightCompanyID stored on a company, or -1 when the company does not exist or
    ''' its freight company is NULL. Callers can test for -1 but cannot tell these two cases apart.
    ''' </summary>
    Friend Shared Function GetFreightCompanyID(ByVal sqlConn As SqlConnection, ByVal lngCompanyID As Long) As Integer
        Dim intID As Integer = -1
        Using sqlc As SqlCommand = SqlCommandFactory.Create("SELECT FreightCompanyID FROM Company WHERE (CompanyID = @CompanyID)", sqlConn, Nothing)
            sqlc.Parameters.AddWithValue("@CompanyID", lngCompanyID)
            Using objSQLDR As SqlDataReader = sqlc.ExecuteReader
                Do While objSQLDR.Read()
                    ' With Option Strict Off, the Object returned by the reader is converted to
                    ' Integer at run time. A stored value outside the Integer range would throw
                    ' OverflowException here.
                    If Not objSQLDR(0) Is DBNull.Value Then intID = objSQLDR(0)
                Loop
                objSQLDR.Close()
            End Using
        End Using
        Return intID
    End Function

    ''' <summary>
    ''' Builds the export list: one row for each company-and-contact pair in which both the company
    ''' and the contact carry a non-empty SFID, joined with suburb and state names and sorted by
    ''' company name. The strConnectionString argument has no declared type, so under Option Strict
    ''' Off it is an Object and is converted to String when the connection is created.
    ''' </summary>
    Friend Shared Function GetCompanyListForSalesForceExporting(strConnectionString) As DataTable
        ' All three joins are INNER. A company with no qualifying contact, or whose SuburbID or
        ' StateID finds no row, is left out. A company with three qualifying contacts appears
        ' three times, once per contact, with its company columns repeated on each row.
        Dim strSql As String = "SELECT Company.CompanyID, Company.CompanyName, Company.CompanyAddress, Company.SalesForceAccountSFID, CompanyContact.CompanyContactFirstName, CompanyContact.CompanyContactLastName, CompanyContact.SalesForceContactSFID, Suburb.SuburbName, Suburb.SuburbPostcode, State.StateName, Company.CompanyPostalAddress " & _
" , Company.CompanyWebsite, Company.CompanyTel, Company.CompanyFax, Company.CompanyEmailAddress " & _
" , Company.CompanyCode " & _
" , Company.CompanyCustomText1, Company.CompanyCustomText2, Company.CompanyCustomText3, Company.CompanyCustomText4, Company.CompanyCustomText5" & _
" FROM Company INNER JOIN CompanyContact ON Company.CompanyID = CompanyContact.CompanyID" & _
" INNER JOIN Suburb ON Company.SuburbID = Suburb.SuburbID" & _
" INNER JOIN State ON Company.StateID = State.StateID" & _
" WHERE Company.SalesForceAccountSFID IS NOT NULL AND Company.SalesForceAccountSFID <>''" & _
" AND CompanyContact.SalesForceContactSFID IS NOT NULL AND CompanyContact.SalesForceContactSFID <>''" & _
" ORDER BY Company.CompanyName"
        Dim dt As DataTable
        ' Unlike the other methods, this one owns its connection: it opens a new connection from
        ' the string, and the Using block closes and disposes it. The caller's connections and
        ' transactions are not involved.
        Using sqlConn As New SqlClient.SqlConnection(strConnectionString)
            sqlConn.Open()
            Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                Dim da As New SqlClient.SqlDataAdapter(cmd)
                dt = New DataTable("Company")
                da.Fill(dt)
            End Using
            sqlConn.Close()
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns the CompanyCode for the ID, or an empty string when no row matches or the code is
    ''' NULL. The reader is closed before the method returns, so the caller's connection is free for
    ''' its next command.
    ''' </summary>
    Friend Shared Function GetCode(ByVal sqlConn As SqlClient.SqlConnection, ByVal lngCompanyID As Long) As String
        Dim strCode As String = ""
        Dim sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyCode FROM Company WHERE (CompanyID = @CompanyID)", sqlConn, Nothing)
        sqlc.Parameters.AddWithValue("@CompanyID", lngCompanyID)
        Dim objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader
        Do While objSQLDR.Read()
            If Not objSQLDR(0) Is System.DBNull.Value Then strCode = objSQLDR(0)
        Loop
        objSQLDR.Close()
        Return strCode
    End Function

    ''' <summary>
    ''' Works the same way as GetCode but reads CompanyName. An empty result means either that the
    ''' ID was not found or that the name is NULL.
    ''' </summary>
    Friend Shared Function GetCompanyName(ByVal sqlConn As SqlClient.SqlConnection, ByVal lngCompanyID As Long) As String
        Dim strName As String = ""
        Dim sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyName FROM Company WHERE (CompanyID = @CompanyID)", sqlConn, Nothing)
        sqlc.Parameters.AddWithValue("@CompanyID", lngCompanyID)
        Dim objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader
        Do While objSQLDR.Read()
            If Not objSQLDR(0) Is System.DBNull.Value Then strName = objSQLDR(0)
        Loop
        objSQLDR.Close()
        Return strName
    End Function

    ''' <summary>
    ''' Maps an external account identifier stored in SalesForceAccountSFID back to its CompanyID,
    ''' and returns -1 when no company holds it. The match uses =, so characters such as % in the
    ''' argument are compared literally. If several companies share the identifier, the ID of the
    ''' last row read is returned.
    ''' </summary>
    Friend Shared Function GetIDBySalesForceAccountSFID(ByVal sqlConn As SqlClient.SqlConnection, ByVal strSalesForceAccountSFID As String) As Integer
        Dim intID As Integer = -1
        Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE (SalesForceAccountSFID = @SalesForceAccountSFID)", sqlConn, Nothing)
            sqlc.Parameters.AddWithValue("@SalesForceAccountSFID", strSalesForceAccountSFID)
            Dim objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader()
            Do While objSQLDR.Read()
                If Not objSQLDR(0) Is System.DBNull.Value Then intID = objSQLDR(0)
            Loop
            objSQLDR.Close()
        End Using
        Return intID
    End Function

    ''' <summary>
    ''' Finds a company by CompanyExoAccNo using LIKE rather than =, so % and _ in strAccNo act as
    ''' wildcards. For example, "AB%" matches any account number starting with AB, and the last
    ''' matching row read wins. The method returns 0, not -1, when nothing matches, so its callers
    ''' test a different sentinel from the name lookups.
    ''' </summary>
    Friend Shared Function GetIDByAccno(ByVal sqlConn As SqlConnection, ByVal strAccNo As String) As Integer
        Dim intID As Integer = 0
        Using sqlc As SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE (CompanyExoAccNo LIKE @CompanyExoAccNo)", sqlConn, Nothing)
            sqlc.Parameters.AddWithValue("@CompanyExoAccNo", strAccNo)
            Dim objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader()
            Do While objSQLDR.Read()
                If Not objSQLDR(0) Is DBNull.Value Then intID = objSQLDR(0)
            Loop
            objSQLDR.Close()
        End Using
        Return intID
    End Function

    ''' <summary>
    ''' Stored names are compared with all spaces removed, with LIKE, so the argument (without spaces)
    ''' may carry wildcards: "%-123" finds a stored "North Depot -123". Returns -1 when nothing
    ''' matches, else the last row's ID.
    ''' </summary>
    Friend Shared Function GetIDByNameCoupa(ByVal cnn As SqlClient.SqlConnection, ByVal strCompanyName As String) As Integer
        Dim intID As Integer = -1
        ' Only the space character is stripped from stored names. Tabs or other whitespace inside
        ' a stored name stay in place and must be matched by the pattern.
        Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE (REPLACE(CompanyName, ' ', '') LIKE @CompanyName)", cnn, Nothing)
            sqlc.Parameters.AddWithValue("@CompanyName", strCompanyName)
            Using dtrReader As SqlClient.SqlDataReader = sqlc.ExecuteReader()
                Do While dtrReader.Read()
                    ' Unlike most lookups here, no DBNull test guards the value; CInt converts the
                    ' CompanyID directly.
                    intID = CInt(dtrReader(0))
                Loop
                dtrReader.Close()
            End Using
        End Using
        Return intID
    End Function

    ''' <summary>
    ''' Looks up a company by exact name and returns -1 when no company has that CompanyName. If the
    ''' name is duplicated, the ID of the last row read is returned; with no ORDER BY, that is
    ''' whichever matching row the server produces last.
    ''' </summary>
    Friend Shared Function GetIDByName(ByVal cnn As SqlClient.SqlConnection, ByVal strCompanyName As String) As Integer
        Dim intID As Integer = -1
        Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE CompanyName = @CompanyName", cnn, Nothing)
            sqlc.Parameters.AddWithValue("@CompanyName", strCompanyName)
            Using dtrReader As SqlClient.SqlDataReader = sqlc.ExecuteReader()
                Do While dtrReader.Read()
                    intID = CInt(dtrReader(0))
                Loop
                dtrReader.Close()
            End Using
        End Using
        Return intID
    End Function

    ''' <summary>
    ''' Matches companies whose CompanyName satisfies two LIKE patterns at once, one for the name
    ''' part and one for the site part; both patterns apply to the same column. For example,
    ''' strCompanyName "Riverside%" with strSite "%12" matches a stored "Riverside Store 12" but not
    ''' "Riverside Store 13". Returns -1 when no row matches.
    ''' </summary>
    Friend Shared Function GetIDByName(ByVal cnn As SqlClient.SqlConnection, ByVal strCompanyName As String, strSite As String) As Integer
        Dim intID As Integer = -1
        ' A pattern without wildcards acts like equality with the whole name. If neither argument
        ' contains a wildcard, both must equal the full stored name, so two different arguments
        ' can never match.
        Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE (CompanyName LIKE @CompanyName) AND (CompanyName LIKE @CompanySite)", cnn, Nothing)
            With sqlc
                .Parameters.AddWithValue("@CompanyName", strCompanyName)
                .Parameters.AddWithValue("@CompanySite", strSite)
            End With

            Using dtrReader As SqlClient.SqlDataReader = sqlc.ExecuteReader()
                Do While dtrReader.Read()
                    intID = CInt(dtrReader(0))
                Loop
                dtrReader.Close()
            End Using
        End Using
        Return intID
    End Function


    ''' <summary>
    ''' Looks up a company by exact VendorName and returns its ID as a Long, or -1 when there is
    ''' none. Any failure, such as a closed connection or a conversion error, is rethrown as an
    ''' ApplicationException. Its message names this method, and its InnerException keeps the
    ''' original error.
    ''' </summary>
    Friend Shared Function GetIDByVendorName(ByVal sqlConn As SqlClient.SqlConnection, ByVal strVendorName As String) As Long
        Dim lngCompanyID As Long = -1
        Try
            Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE (VendorName = @VendorName)", sqlConn, Nothing)
                sqlc.Parameters.AddWithValue("@VendorName", strVendorName)
                Using objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader()
                    Do While objSQLDR.Read()
                        If Not objSQLDR(0) Is System.DBNull.Value Then lngCompanyID = objSQLDR(0)
                    Loop
                    objSQLDR.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSCompany.GetIDByVendorName: Error selecting record to table ""Company"": " & ex.Message, ex)
        End Try
        Return lngCompanyID
    End Function

    ''' <summary>
    ''' Finds a company whose name ends with the given DC number and returns its ID, or -1 when no
    ''' name matches. The match is done by adding a leading % wildcard to the number.
    ''' </summary>
    Friend Shared Function GetIDforFTPorder(ByVal sqlConn As SqlConnection, ByVal strDCNumber As String) As Integer
        Dim intID As Integer = -1
        ' With strDCNumber "42" the pattern is "%42", which matches both "Store 42" and "Store
        ' 142"; the last such row read supplies the result. An empty DC number gives "%", which
        ' matches every non-null name. Wildcards inside the number also act as wildcards.
        Dim strDCNumberLk As String = "%" + strDCNumber
        Using sqlc As SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE (CompanyName Like @CompanyName)", sqlConn, Nothing)
            sqlc.Parameters.AddWithValue("@CompanyName", strDCNumberLk)
            Dim objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader
            Do While objSQLDR.Read()
                If Not objSQLDR(0) Is DBNull.Value Then intID = objSQLDR(0)
            Loop
            objSQLDR.Close()
        End Using
        Return intID
    End Function

    ''' <summary>
    ''' Identifies a company from the sender's EDI address, matched against its group's
    ''' GroupEDIAddress, together with the DC number, matched exactly against VendorNo. On a match
    ''' it returns CompanyID and also fills the ByRef strCompanyName and strGroupName with the
    ''' company and group names. When no row matches, it returns -1 and leaves both ByRef arguments
    ''' exactly as the caller passed them.
    ''' </summary>
    Friend Shared Function GetIDForEDIB2Border(ByVal sqlConn As SqlConnection, ByVal strDCNumber As String, ByVal strSenderEDIAddress As String, ByRef strCompanyName As String, ByRef strGroupName As String) As Integer
        Dim intID As Integer = -1
        ' Because the join to Group is INNER, a company whose GroupID is NULL, or points to no
        ' existing group, can never be found here, whatever its VendorNo.
        Using sqlc As SqlCommand = SqlCommandFactory.Create("SELECT CompanyID, CompanyName, [Group].[GroupName] " & _
                                                            " FROM Company " & _
                                                            " INNER JOIN [Group] ON Company.[GroupID] = [Group].[GroupID] " & _
                                                            " WHERE [Group].GroupEDIAddress=@GroupEDIAddress AND VendorNo = @VendorNo", sqlConn, Nothing)
            With sqlc
                .Parameters.AddWithValue("@GroupEDIAddress", strSenderEDIAddress)
                .Parameters.AddWithValue("@VendorNo", strDCNumber)
            End With

            Using objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader
                Do While objSQLDR.Read()
                    ' Column 0 is CompanyID, so a row is skipped only when its ID is NULL. The
                    ' three outputs are updated together from the same row, so with several
                    ' matches they all come from the last row read.
                    If Not objSQLDR(0) Is DBNull.Value Then
                        intID = objSQLDR("CompanyID")
                        ' Concatenating with "" turns a NULL name into an empty string; assigning
                        ' DBNull.Value directly to a String would throw instead.
                        strCompanyName = objSQLDR("CompanyName") & ""
                        strGroupName = objSQLDR("GroupName") & ""
                    End If
                Loop
                objSQLDR.Close()
            End Using
        End Using
        Return intID
    End Function


    ''' <summary>
    ''' Returns the given ID back when a Company row with that ID exists, and 0 otherwise, so it
    ''' works as an existence check. The Long argument is compared in SQL, and the result is
    ''' converted to Integer.
    ''' </summary>
    Friend Shared Function GetIDByCompanyID(ByVal sqlConn As SqlClient.SqlConnection, ByVal lngCompanyID As Long) As Integer
        Dim intID As Integer = 0
        Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE (CompanyID = @CompanyID)", sqlConn, Nothing)
            sqlc.Parameters.AddWithValue("@CompanyID", lngCompanyID)
            Using objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader()
                Do While objSQLDR.Read()
                    If Not objSQLDR(0) Is System.DBNull.Value Then intID = objSQLDR(0)
                Loop
                objSQLDR.Close()
            End Using
        End Using
        Return intID
    End Function


    ''' <summary>
    ''' Returns the CompanyID for an exact CompanyCode, or 0 when no company has that code.
    ''' GetCompanyDataTableByCode uses the same filter but returns the selected columns of every
    ''' matching row.
    ''' </summary>
    Friend Shared Function GetIDByCompanyCode(ByVal sqlConn As SqlClient.SqlConnection, ByVal strCompanyCode As String) As Integer
        Dim intID As Integer = 0
        Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE (CompanyCode = @CompanyCode)", sqlConn, Nothing)
            sqlc.Parameters.AddWithValue("@CompanyCode", strCompanyCode)
            Using objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader()
                Do While objSQLDR.Read()
                    If Not objSQLDR(0) Is System.DBNull.Value Then intID = objSQLDR(0)
                Loop
                objSQLDR.Close()
            End Using
        End Using
        Return intID
    End Function

    ''' <summary>
    ''' Returns the CompanyID for an exact VendorNo, or 0 when there is none. GetIDForEDIB2Border
    ''' also matches VendorNo exactly but additionally requires the group's EDI address to match.
    ''' </summary>
    Friend Shared Function GetIDByVendorNo(ByVal sqlConn As SqlClient.SqlConnection, ByVal strVendorNo As String) As Integer
        Dim intID As Integer = 0
        Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyID FROM Company WHERE (VendorNo = @VendorNo)", sqlConn, Nothing)
            sqlc.Parameters.AddWithValue("@VendorNo", strVendorNo)
            Using objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader()
                Do While objSQLDR.Read()
                    If Not objSQLDR(0) Is System.DBNull.Value Then intID = objSQLDR(0)
                Loop
                objSQLDR.Close()
            End Using
        End Using
        Return intID
    End Function

    ''' <summary>
    ''' Reads CompanyPricingLevel for a company. It returns 0 both when the company is missing and
    ''' when the level is NULL, so to the caller a stored level of 0 looks the same as no data.
    ''' </summary>
    Friend Shared Function GetPriceLevel(ByVal sqlConn As SqlClient.SqlConnection, ByVal lngCompanyID As Long) As Integer
        Dim intPriceLevel As Integer = 0
        ' This overload passes Nothing as the transaction. On a connection with a pending local
        ' transaction, SqlClient refuses to run a command that has no transaction set, which is
        ' why the overload below exists and forwards one.
        Dim sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyPricingLevel FROM Company WHERE (CompanyID = @CompanyID)", sqlConn, Nothing)
        sqlc.Parameters.AddWithValue("@CompanyID", lngCompanyID)
        Using objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader()
            Do While objSQLDR.Read()
                If Not objSQLDR(0) Is System.DBNull.Value Then intPriceLevel = objSQLDR(0)
            Loop
            objSQLDR.Close()
        End Using
        Return intPriceLevel
    End Function

    ''' <summary>
    ''' Performs the same pricing-level lookup as the overload above, but forwards stTransaction to
    ''' SqlCommandFactory.Create for use within the caller's transaction. The defaults and NULL
    ''' handling are the same: 0 for a missing company or a NULL level.
    ''' </summary>
    Friend Shared Function GetPriceLevel(ByVal SQLConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal lngCompanyID As Long) As Integer
        Dim intPriceLevel As Integer = 0
        Dim sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT CompanyPricingLevel FROM Company WHERE (CompanyID = @CompanyID)", SQLConnection, stTransaction)
        sqlc.Parameters.AddWithValue("@CompanyID", lngCompanyID)
        ' The reader is closed before returning. Inside a transaction the same connection usually
        ' runs further commands next, and an open reader would block them.
        Dim objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader()
        Do While objSQLDR.Read()
            If Not objSQLDR(0) Is System.DBNull.Value Then intPriceLevel = objSQLDR(0)
        Loop
        objSQLDR.Close()
        Return intPriceLevel
    End Function


    ''' <summary>
    ''' Returns a company's special price for one product from ProductException, using only active
    ''' rows. There are three outcomes. If there is no active row, or the price is NULL and the date
    ''' rule passes, the result is -1. If dates are required and the current moment is outside the
    ''' window, the result is 0. Otherwise the result is the stored price.
    ''' </summary>
    Friend Shared Function GetCompanyProductException(ByVal sqlConn As SqlConnection, ByVal lngCompanyID As Long, ByVal lngProductID As Long) As Decimal
        Dim decPrice As Decimal = 0
        Try
            Dim decExceptionPrice As Decimal = -1
            Dim blnDateRequired As Boolean
            Dim dtStartDate As Date
            Dim dtEndDate As Date
            Using sqlc As SqlCommand = SqlCommandFactory.Create("SELECT ExceptionPrice, ExceptionStartDate, ExceptionEndDate, ExceptionDateRequired FROM ProductException WHERE (CompanyID = @CompanyID) And (ProductID = @ProductID) And (ExceptionActive = @ExceptionActive)", sqlConn, Nothing)
                With sqlc
                    .Parameters.AddWithValue("@CompanyID", lngCompanyID)
                    .Parameters.AddWithValue("@ProductID", lngProductID)
                    ' The flag is passed as a Boolean, so AddWithValue types it as Bit, and only
                    ' rows whose ExceptionActive is 1 are read. An inactive exception never
                    ' affects the result.
                    .Parameters.AddWithValue("@ExceptionActive", True)
                End With

                Using objSQLDR As SqlClient.SqlDataReader = sqlc.ExecuteReader
                    ' Each column is assigned only when it is not NULL, and later rows overwrite
                    ' earlier ones field by field. With two active rows, the values used can
                    ' therefore combine one row's price with another row's dates wherever the
                    ' later row holds NULLs.
                    Do While objSQLDR.Read
                        If objSQLDR.Item("ExceptionDateRequired") IsNot DBNull.Value Then blnDateRequired = objSQLDR.Item("ExceptionDateRequired")
                        ' A NULL start or end date leaves the variable at Date.MinValue. When
                        ' dates are required, a missing start therefore always passes the start
                        ' test, while a missing end always fails the end test and gives a result
                        ' of 0.
                        If objSQLDR.Item("ExceptionStartDate") IsNot DBNull.Value Then dtStartDate = objSQLDR.Item("ExceptionStartDate")
                        If objSQLDR.Item("ExceptionEndDate") IsNot DBNull.Value Then dtEndDate = objSQLDR.Item("ExceptionEndDate")
                        If objSQLDR.Item("ExceptionPrice") IsNot DBNull.Value Then decExceptionPrice = objSQLDR.Item("ExceptionPrice")
                    Loop
                    objSQLDR.Close()
                End Using
            End Using
            ' Dates are compared with Date.Now, which includes the time of day and uses the
            ' machine's local clock. An end date stored at midnight stops matching as soon as that
            ' day begins: at 09:00 on the end day, dtEndDate >= Date.Now is False and the price
            ' falls to 0.
            If blnDateRequired Then
                If dtStartDate <= Date.Now And dtEndDate >= Date.Now Then
                    decPrice = decExceptionPrice
                End If
            Else
                decPrice = decExceptionPrice
            End If
        Catch ex As Exception
            Throw New ApplicationException("clsSMSCompany.GetCompanyProductException: Error selecting record from table ""ProductException"": " & ex.Message, ex)
        End Try
        Return decPrice
    End Function

    ''' <summary>
    ''' Returns CompanyRebate from the first row found for the ID, converted to Single, or 0 when
    ''' there is no row or the rebate is NULL. Values are read through a DataSet rather than a
    ''' reader, so the connection may also be closed on entry. Converting to Single keeps about
    ''' seven significant digits: 12.5 stays exact, but 1234567.89 becomes 1234567.875.
    ''' </summary>
    Friend Shared Function GetCompanyRebate(ByVal sqlConn As SqlClient.SqlConnection, ByVal lngCompanyID As Long) As Single
        Dim sngCompanyRebate As Single = 0
        Try
            Dim ds As DataSet
            Using sqlc As SqlCommand = SqlCommandFactory.Create("SELECT CompanyRebate FROM Company WHERE (CompanyID = " & lngCompanyID & ")", sqlConn, Nothing)
                Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sqlc)
                ds = New DataSet()
                da.Fill(ds, "tTable")
            End Using
            ' Tables(0) is the "tTable" table created by Fill. Fill creates it even when no rows
            ' come back, so the row Count test is what guards the empty case.
            If ds.Tables(0).Rows.Count > 0 Then
                If Not IsDBNull(ds.Tables(0).Rows(0).Item("CompanyRebate")) Then sngCompanyRebate = CSng(ds.Tables(0).Rows(0).Item("CompanyRebate"))
            End If
        Catch ex As Exception
            Throw New ApplicationException("clsSMSCompany.GetCompanyRebate: Error updating record in table ""Company"": " & ex.Message, ex)
        End Try
        Return sngCompanyRebate
    End Function

    ''' <summary>
    ''' Inserts a full Company row, taking one argument per column, and returns the new CompanyID.
    ''' The first twelve arguments, from intSuburbID to strCompanyCode, are written exactly as
    ''' given. Every later argument is sent as SQL NULL when it is Nothing or has no value.
    ''' Parameters are bound by name, so the Add calls need not follow the column order, but each
    ''' name in the VALUES clause must be added exactly once.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal intSuburbID As Int32, ByVal strCompanyName As String, ByVal strCompanyAddress As String, ByVal intStateID As Int32, ByVal shtCompanyPricingLevel As Int16, ByVal blnCompanyInactive As Boolean, ByVal strCompanyWebsite As String, ByVal intCompanyTruckRunNo As Int32, ByVal intCompanyDeliveryPriority As Int32, ByVal lngCompanyTerminalNo As Int64, ByVal shtCompanyTypeID As Int16, ByVal strCompanyCode As String, ByVal strCompanyPostalAddress As String, ByVal shtCompanyStatus As Int16?, ByVal dtCompanyEditDate As Date?, ByVal decCompanyRebate As System.Nullable(Of Decimal), ByVal intGroupID As Int32?, ByVal strCompanyCreditDays As String, ByVal blnCompanyRequiresOrderNo As Boolean?, ByVal strCompanyEmailAddress As String, ByVal strCompanyFax As String, ByVal strCompanyTel As String, ByVal strCompanyCustomText3 As String, ByVal strCompanyCustomText2 As String, ByVal strCompanyCustomText1 As String, ByVal strCompanyCustomText5 As String, ByVal strCompanyCustomText4 As String, ByVal dtCompanyStandingOrderNoDate As Date?, ByVal strCompanyStandingOrderNo As String, ByVal intHQID As Int32?, ByVal strCompanyNote As String, ByVal intHooksOnLoan As Int32?, ByVal strCompanyReferenceCode As String, ByVal strCompanyOrderNote As String, ByVal strCompanySalesNote As String, ByVal decCompanyDiscount As System.Nullable(Of Decimal), ByVal strCompanyEntity As String, ByVal strCompanyPostcode As String, ByVal strCompanyContact As String, ByVal blnCompanyIsSynch As Boolean?, ByVal blnCompanyIsEnableCarton As Boolean?, ByVal guidCountryID As Guid?, ByVal blnExcludeExport As Boolean?, ByVal blnCompanyNotifyBackOrder As Boolean?, ByVal blnCompanyReqCtnPacking As Boolean?, ByVal dtCompanyModified As Date?, ByVal blnCompanyEmailOnExport As Boolean?, ByVal decCompanyMargin As System.Nullable(Of Decimal), ByVal strCompanyExoAccNo As String, ByVal strCompanyConsumerKey As String, ByVal strCompanyConsumerSecret As String, ByVal intSiteID As Int32?, ByVal strCompanyABN As String, ByVal blnCompanyEnableBatchLot As Boolean?, ByVal intFreightCompanyID As Int32?) As Integer
        Dim intCompanyID As Integer
        Try
            Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO [Company] ([SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [HQID], [CompanyNote], [HooksOnLoan], [CompanyReferenceCode], [CompanyOrderNote], [CompanySalesNote], [CompanyDiscount], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CompanyIsSynch], [CompanyIsEnableCarton], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [SiteID], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID]) VALUES (@SuburbID, @CompanyName, @CompanyAddress, @StateID, @CompanyPricingLevel, @CompanyInactive, @CompanyWebsite, @CompanyTruckRunNo, @CompanyDeliveryPriority, @CompanyTerminalNo, @CompanyTypeID, @CompanyCode, @CompanyPostalAddress, @CompanyStatus, @CompanyEditDate, @CompanyRebate, @GroupID, @CompanyCreditDays, @CompanyRequiresOrderNo, @CompanyEmailAddress, @CompanyFax, @CompanyTel, @CompanyCustomText3, @CompanyCustomText2, @CompanyCustomText1, @CompanyCustomText5, @CompanyCustomText4, @CompanyStandingOrderNoDate, @CompanyStandingOrderNo, @HQID, @CompanyNote, @HooksOnLoan, @CompanyReferenceCode, @CompanyOrderNote, @CompanySalesNote, @CompanyDiscount, @CompanyEntity, @CompanyPostcode, @CompanyContact, @CompanyIsSynch, @CompanyIsEnableCarton, @CountryID, @ExcludeExport, @CompanyNotifyBackOrder, @CompanyReqCtnPacking, @CompanyModified, @CompanyEmailOnExport, @CompanyMargin, @CompanyExoAccNo, @CompanyConsumerKey, @CompanyConsumerSecret, @SiteID, @CompanyABN, @CompanyEnableBatchLot, @FreightCompanyID)", scConnection, Nothing)
                ' Explicit SqlDbType values are used so the parameter types follow the column
                ' types instead of being inferred. No size is given for NVarChar, so SqlClient
                ' sizes each of those parameters from its value.
                sqlc.Parameters.Add("@SuburbID", SqlDbType.Int).Value = intSuburbID
                ' The required strings are assigned directly. A Nothing here is not converted to
                ' DBNull.Value: it leaves the parameter unsupplied, so the insert fails and is
                ' rethrown as an ApplicationException.
                sqlc.Parameters.Add("@CompanyName", SqlDbType.NVarChar).Value = strCompanyName
                sqlc.Parameters.Add("@CompanyAddress", SqlDbType.NVarChar).Value = strCompanyAddress
                sqlc.Parameters.Add("@StateID", SqlDbType.Int).Value = intStateID
                sqlc.Parameters.Add("@CompanyPricingLevel", SqlDbType.SmallInt).Value = shtCompanyPricingLevel
                sqlc.Parameters.Add("@CompanyInactive", SqlDbType.Bit).Value = blnCompanyInactive
                sqlc.Parameters.Add("@CompanyWebsite", SqlDbType.NVarChar).Value = strCompanyWebsite
                sqlc.Parameters.Add("@CompanyTruckRunNo", SqlDbType.Int).Value = intCompanyTruckRunNo
                sqlc.Parameters.Add("@CompanyDeliveryPriority", SqlDbType.Int).Value = intCompanyDeliveryPriority
                sqlc.Parameters.Add("@CompanyTerminalNo", SqlDbType.BigInt).Value = lngCompanyTerminalNo
                sqlc.Parameters.Add("@CompanyTypeID", SqlDbType.SmallInt).Value = shtCompanyTypeID
                sqlc.Parameters.Add("@CompanyCode", SqlDbType.NVarChar).Value = strCompanyCode
                ' From here on, each optional value is mapped to DBNull.Value when it is absent.
                ' An empty string is not Nothing, so it is stored as an empty string rather than
                ' NULL.
                If strCompanyPostalAddress Is Nothing Then
                    sqlc.Parameters.Add("@CompanyPostalAddress", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyPostalAddress", SqlDbType.NVarChar).Value = strCompanyPostalAddress
                End If
                If Not shtCompanyStatus.HasValue Then
                    sqlc.Parameters.Add("@CompanyStatus", SqlDbType.SmallInt).Value = DBNull.Value
                Else
                    ' When HasValue is True, boxing the Nullable yields the underlying Int16
                    ' itself, which SqlClient accepts for a SmallInt parameter.
                    sqlc.Parameters.Add("@CompanyStatus", SqlDbType.SmallInt).Value = shtCompanyStatus
                End If
                If Not dtCompanyEditDate.HasValue Then
                    sqlc.Parameters.Add("@CompanyEditDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEditDate", SqlDbType.DateTime).Value = dtCompanyEditDate
                End If
                If Not decCompanyRebate.HasValue Then
                    ' CompanyRebate, and CompanyDiscount further down, are sent as Money, which
                    ' holds four decimal places. A Decimal with more places than that is reduced
                    ' to four when it is sent.
                    sqlc.Parameters.Add("@CompanyRebate", SqlDbType.Money).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyRebate", SqlDbType.Money).Value = decCompanyRebate
                End If
                If Not intGroupID.HasValue Then
                    sqlc.Parameters.Add("@GroupID", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@GroupID", SqlDbType.Int).Value = intGroupID
                End If
                If strCompanyCreditDays Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCreditDays", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCreditDays", SqlDbType.NVarChar).Value = strCompanyCreditDays
                End If
                If Not blnCompanyRequiresOrderNo.HasValue Then
                    sqlc.Parameters.Add("@CompanyRequiresOrderNo", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyRequiresOrderNo", SqlDbType.Bit).Value = blnCompanyRequiresOrderNo
                End If
                If strCompanyEmailAddress Is Nothing Then
                    sqlc.Parameters.Add("@CompanyEmailAddress", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEmailAddress", SqlDbType.NVarChar).Value = strCompanyEmailAddress
                End If
                If strCompanyFax Is Nothing Then
                    sqlc.Parameters.Add("@CompanyFax", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyFax", SqlDbType.NVarChar).Value = strCompanyFax
                End If
                If strCompanyTel Is Nothing Then
                    sqlc.Parameters.Add("@CompanyTel", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyTel", SqlDbType.NVarChar).Value = strCompanyTel
                End If
                If strCompanyCustomText3 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText3", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText3", SqlDbType.NVarChar).Value = strCompanyCustomText3
                End If
                If strCompanyCustomText2 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText2", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText2", SqlDbType.NVarChar).Value = strCompanyCustomText2
                End If
                If strCompanyCustomText1 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText1", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText1", SqlDbType.NVarChar).Value = strCompanyCustomText1
                End If
                If strCompanyCustomText5 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText5", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText5", SqlDbType.NVarChar).Value = strCompanyCustomText5
                End If
                If strCompanyCustomText4 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText4", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText4", SqlDbType.NVarChar).Value = strCompanyCustomText4
                End If
                If Not dtCompanyStandingOrderNoDate.HasValue Then
                    sqlc.Parameters.Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime).Value = dtCompanyStandingOrderNoDate
                End If
                If strCompanyStandingOrderNo Is Nothing Then
                    sqlc.Parameters.Add("@CompanyStandingOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyStandingOrderNo", SqlDbType.NVarChar).Value = strCompanyStandingOrderNo
                End If
                If Not intHQID.HasValue Then
                    sqlc.Parameters.Add("@HQID", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@HQID", SqlDbType.Int).Value = intHQID
                End If
                If strCompanyNote Is Nothing Then
                    sqlc.Parameters.Add("@CompanyNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyNote", SqlDbType.NVarChar).Value = strCompanyNote
                End If
                If Not intHooksOnLoan.HasValue Then
                    sqlc.Parameters.Add("@HooksOnLoan", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@HooksOnLoan", SqlDbType.Int).Value = intHooksOnLoan
                End If
                If strCompanyReferenceCode Is Nothing Then
                    sqlc.Parameters.Add("@CompanyReferenceCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyReferenceCode", SqlDbType.NVarChar).Value = strCompanyReferenceCode
                End If
                If strCompanyOrderNote Is Nothing Then
                    sqlc.Parameters.Add("@CompanyOrderNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyOrderNote", SqlDbType.NVarChar).Value = strCompanyOrderNote
                End If
                If strCompanySalesNote Is Nothing Then
                    sqlc.Parameters.Add("@CompanySalesNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanySalesNote", SqlDbType.NVarChar).Value = strCompanySalesNote
                End If
                If Not decCompanyDiscount.HasValue Then
                    sqlc.Parameters.Add("@CompanyDiscount", SqlDbType.Money).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyDiscount", SqlDbType.Money).Value = decCompanyDiscount
                End If
                If strCompanyEntity Is Nothing Then
                    sqlc.Parameters.Add("@CompanyEntity", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEntity", SqlDbType.NVarChar).Value = strCompanyEntity
                End If
                If strCompanyPostcode Is Nothing Then
                    sqlc.Parameters.Add("@CompanyPostcode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyPostcode", SqlDbType.NVarChar).Value = strCompanyPostcode
                End If
                If strCompanyContact Is Nothing Then
                    sqlc.Parameters.Add("@CompanyContact", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyContact", SqlDbType.NVarChar).Value = strCompanyContact
                End If
                If Not blnCompanyIsSynch.HasValue Then
                    sqlc.Parameters.Add("@CompanyIsSynch", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyIsSynch", SqlDbType.Bit).Value = blnCompanyIsSynch
                End If
                If Not blnCompanyIsEnableCarton.HasValue Then
                    sqlc.Parameters.Add("@CompanyIsEnableCarton", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyIsEnableCarton", SqlDbType.Bit).Value = blnCompanyIsEnableCarton
                End If
                If Not guidCountryID.HasValue Then
                    ' CountryID is a Guid? bound as UniqueIdentifier; it is the only parameter of
                    ' that type in this insert.
                    sqlc.Parameters.Add("@CountryID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CountryID", SqlDbType.UniqueIdentifier).Value = guidCountryID
                End If
                If Not blnExcludeExport.HasValue Then
                    sqlc.Parameters.Add("@ExcludeExport", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@ExcludeExport", SqlDbType.Bit).Value = blnExcludeExport
                End If
                If Not blnCompanyNotifyBackOrder.HasValue Then
                    sqlc.Parameters.Add("@CompanyNotifyBackOrder", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyNotifyBackOrder", SqlDbType.Bit).Value = blnCompanyNotifyBackOrder
                End If
                If Not blnCompanyReqCtnPacking.HasValue Then
                    sqlc.Parameters.Add("@CompanyReqCtnPacking", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyReqCtnPacking", SqlDbType.Bit).Value = blnCompanyReqCtnPacking
                End If
                If Not dtCompanyModified.HasValue Then
                    sqlc.Parameters.Add("@CompanyModified", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyModified", SqlDbType.DateTime).Value = dtCompanyModified
                End If
                If Not blnCompanyEmailOnExport.HasValue Then
                    sqlc.Parameters.Add("@CompanyEmailOnExport", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEmailOnExport", SqlDbType.Bit).Value = blnCompanyEmailOnExport
                End If
                If Not decCompanyMargin.HasValue Then
                    sqlc.Parameters.Add("@CompanyMargin", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyMargin", SqlDbType.Decimal).Value = decCompanyMargin
                End If
                If strCompanyExoAccNo Is Nothing Then
                    sqlc.Parameters.Add("@CompanyExoAccNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyExoAccNo", SqlDbType.NVarChar).Value = strCompanyExoAccNo
                End If
                If strCompanyConsumerKey Is Nothing Then
                    sqlc.Parameters.Add("@CompanyConsumerKey", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyConsumerKey", SqlDbType.NVarChar).Value = strCompanyConsumerKey
                End If
                If strCompanyConsumerSecret Is Nothing Then
                    sqlc.Parameters.Add("@CompanyConsumerSecret", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyConsumerSecret", SqlDbType.NVarChar).Value = strCompanyConsumerSecret
                End If
                If Not intSiteID.HasValue Then
                    sqlc.Parameters.Add("@SiteID", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@SiteID", SqlDbType.Int).Value = intSiteID
                End If
                If strCompanyABN Is Nothing Then
                    sqlc.Parameters.Add("@CompanyABN", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyABN", SqlDbType.NVarChar).Value = strCompanyABN
                End If
                If Not blnCompanyEnableBatchLot.HasValue Then
                    sqlc.Parameters.Add("@CompanyEnableBatchLot", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEnableBatchLot", SqlDbType.Bit).Value = blnCompanyEnableBatchLot
                End If
                If Not intFreightCompanyID.HasValue Then
                    sqlc.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = intFreightCompanyID
                End If
                ' ExecuteNonQuery runs the insert. A constraint violation or type error throws
                ' here, so the identity read below is skipped.
                sqlc.ExecuteNonQuery()
            End Using
            ' SELECT @@Identity runs as a separate command on the same connection, directly after
            ' the insert. It returns the most recent identity value produced on that connection,
            ' so no other insert may run on this connection between the two commands.
            Using sqlc2 As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ' @@Identity comes back as a numeric Object, which Option Strict Off converts to
                ' Integer on assignment. An ID above 2147483647 would throw OverflowException
                ' here.
                intCompanyID = sqlc2.ExecuteScalar()
            End Using
        Catch ex As Exception
            ' Any failure, including a Nothing passed in a required argument, is wrapped with the
            ' method name, and the original exception is kept as InnerException.
            Throw New ApplicationException("clsSMSCompany.Insert: Error inserting record to table ""Company"": " & ex.Message, ex)
        End Try
        Return intCompanyID
    End Function

    ''' <summary>
    ''' Does the same as Insert but writes one more column, SalesForceAccountSFID, taken from the
    ''' last argument and stored as NULL when that argument is Nothing. The two methods share the
    ''' same parameter list up to intFreightCompanyID, so a change to the Company columns must be
    ''' made in both if rows from either path are to stay alike.
    ''' </summary>
    Friend Shared Function InsertSalesForceCompany(ByVal scConnection As SqlClient.SqlConnection, ByVal intSuburbID As Int32, ByVal strCompanyName As String, ByVal strCompanyAddress As String, ByVal intStateID As Int32, ByVal shtCompanyPricingLevel As Int16, ByVal blnCompanyInactive As Boolean, ByVal strCompanyWebsite As String, ByVal intCompanyTruckRunNo As Int32, ByVal intCompanyDeliveryPriority As Int32, ByVal lngCompanyTerminalNo As Int64, ByVal shtCompanyTypeID As Int16, ByVal strCompanyCode As String, ByVal strCompanyPostalAddress As String, ByVal shtCompanyStatus As Int16?, ByVal dtCompanyEditDate As Date?, ByVal decCompanyRebate As System.Nullable(Of Decimal), ByVal intGroupID As Int32?, ByVal strCompanyCreditDays As String, ByVal blnCompanyRequiresOrderNo As Boolean?, ByVal strCompanyEmailAddress As String, ByVal strCompanyFax As String, ByVal strCompanyTel As String, ByVal strCompanyCustomText3 As String, ByVal strCompanyCustomText2 As String, ByVal strCompanyCustomText1 As String, ByVal strCompanyCustomText5 As String, ByVal strCompanyCustomText4 As String, ByVal dtCompanyStandingOrderNoDate As Date?, ByVal strCompanyStandingOrderNo As String, ByVal intHQID As Int32?, ByVal strCompanyNote As String, ByVal intHooksOnLoan As Int32?, ByVal strCompanyReferenceCode As String, ByVal strCompanyOrderNote As String, ByVal strCompanySalesNote As String, ByVal decCompanyDiscount As System.Nullable(Of Decimal), ByVal strCompanyEntity As String, ByVal strCompanyPostcode As String, ByVal strCompanyContact As String, ByVal blnCompanyIsSynch As Boolean?, ByVal blnCompanyIsEnableCarton As Boolean?, ByVal guidCountryID As Guid?, ByVal blnExcludeExport As Boolean?, ByVal blnCompanyNotifyBackOrder As Boolean?, ByVal blnCompanyReqCtnPacking As Boolean?, ByVal dtCompanyModified As Date?, ByVal blnCompanyEmailOnExport As Boolean?, ByVal decCompanyMargin As System.Nullable(Of Decimal), ByVal strCompanyExoAccNo As String, ByVal strCompanyConsumerKey As String, ByVal strCompanyConsumerSecret As String, ByVal intSiteID As Int32?, ByVal strCompanyABN As String, ByVal blnCompanyEnableBatchLot As Boolean?, ByVal intFreightCompanyID As Int32?, ByVal strSalesForceAccountSFID As String) As Integer
        Dim intCompanyID As Integer
        Try
            Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO [Company] ([SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [HQID], [CompanyNote], [HooksOnLoan], [CompanyReferenceCode], [CompanyOrderNote], [CompanySalesNote], [CompanyDiscount], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CompanyIsSynch], [CompanyIsEnableCarton], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [SiteID], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [SalesForceAccountSFID]) VALUES (@SuburbID, @CompanyName, @CompanyAddress, @StateID, @CompanyPricingLevel, @CompanyInactive, @CompanyWebsite, @CompanyTruckRunNo, @CompanyDeliveryPriority, @CompanyTerminalNo, @CompanyTypeID, @CompanyCode, @CompanyPostalAddress, @CompanyStatus, @CompanyEditDate, @CompanyRebate, @GroupID, @CompanyCreditDays, @CompanyRequiresOrderNo, @CompanyEmailAddress, @CompanyFax, @CompanyTel, @CompanyCustomText3, @CompanyCustomText2, @CompanyCustomText1, @CompanyCustomText5, @CompanyCustomText4, @CompanyStandingOrderNoDate, @CompanyStandingOrderNo, @HQID, @CompanyNote, @HooksOnLoan, @CompanyReferenceCode, @CompanyOrderNote, @CompanySalesNote, @CompanyDiscount, @CompanyEntity, @CompanyPostcode, @CompanyContact, @CompanyIsSynch, @CompanyIsEnableCarton, @CountryID, @ExcludeExport, @CompanyNotifyBackOrder, @CompanyReqCtnPacking, @CompanyModified, @CompanyEmailOnExport, @CompanyMargin, @CompanyExoAccNo, @CompanyConsumerKey, @CompanyConsumerSecret, @SiteID, @CompanyABN, @CompanyEnableBatchLot, @FreightCompanyID, @SalesForceAccountSFID)", scConnection, Nothing)
                sqlc.Parameters.Add("@SuburbID", SqlDbType.Int).Value = intSuburbID
                sqlc.Parameters.Add("@CompanyName", SqlDbType.NVarChar).Value = strCompanyName
                sqlc.Parameters.Add("@CompanyAddress", SqlDbType.NVarChar).Value = strCompanyAddress
                sqlc.Parameters.Add("@StateID", SqlDbType.Int).Value = intStateID
                sqlc.Parameters.Add("@CompanyPricingLevel", SqlDbType.SmallInt).Value = shtCompanyPricingLevel
                sqlc.Parameters.Add("@CompanyInactive", SqlDbType.Bit).Value = blnCompanyInactive
                sqlc.Parameters.Add("@CompanyWebsite", SqlDbType.NVarChar).Value = strCompanyWebsite
                sqlc.Parameters.Add("@CompanyTruckRunNo", SqlDbType.Int).Value = intCompanyTruckRunNo
                sqlc.Parameters.Add("@CompanyDeliveryPriority", SqlDbType.Int).Value = intCompanyDeliveryPriority
                sqlc.Parameters.Add("@CompanyTerminalNo", SqlDbType.BigInt).Value = lngCompanyTerminalNo
                sqlc.Parameters.Add("@CompanyTypeID", SqlDbType.SmallInt).Value = shtCompanyTypeID
                sqlc.Parameters.Add("@CompanyCode", SqlDbType.NVarChar).Value = strCompanyCode
                If strCompanyPostalAddress Is Nothing Then
                    sqlc.Parameters.Add("@CompanyPostalAddress", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyPostalAddress", SqlDbType.NVarChar).Value = strCompanyPostalAddress
                End If
                If Not shtCompanyStatus.HasValue Then
                    sqlc.Parameters.Add("@CompanyStatus", SqlDbType.SmallInt).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyStatus", SqlDbType.SmallInt).Value = shtCompanyStatus
                End If
                If Not dtCompanyEditDate.HasValue Then
                    sqlc.Parameters.Add("@CompanyEditDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEditDate", SqlDbType.DateTime).Value = dtCompanyEditDate
                End If
                If Not decCompanyRebate.HasValue Then
                    sqlc.Parameters.Add("@CompanyRebate", SqlDbType.Money).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyRebate", SqlDbType.Money).Value = decCompanyRebate
                End If
                If Not intGroupID.HasValue Then
                    sqlc.Parameters.Add("@GroupID", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@GroupID", SqlDbType.Int).Value = intGroupID
                End If
                If strCompanyCreditDays Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCreditDays", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCreditDays", SqlDbType.NVarChar).Value = strCompanyCreditDays
                End If
                If Not blnCompanyRequiresOrderNo.HasValue Then
                    sqlc.Parameters.Add("@CompanyRequiresOrderNo", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyRequiresOrderNo", SqlDbType.Bit).Value = blnCompanyRequiresOrderNo
                End If
                If strCompanyEmailAddress Is Nothing Then
                    sqlc.Parameters.Add("@CompanyEmailAddress", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEmailAddress", SqlDbType.NVarChar).Value = strCompanyEmailAddress
                End If
                If strCompanyFax Is Nothing Then
                    sqlc.Parameters.Add("@CompanyFax", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyFax", SqlDbType.NVarChar).Value = strCompanyFax
                End If
                If strCompanyTel Is Nothing Then
                    sqlc.Parameters.Add("@CompanyTel", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyTel", SqlDbType.NVarChar).Value = strCompanyTel
                End If
                If strCompanyCustomText3 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText3", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText3", SqlDbType.NVarChar).Value = strCompanyCustomText3
                End If
                If strCompanyCustomText2 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText2", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText2", SqlDbType.NVarChar).Value = strCompanyCustomText2
                End If
                If strCompanyCustomText1 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText1", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText1", SqlDbType.NVarChar).Value = strCompanyCustomText1
                End If
                If strCompanyCustomText5 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText5", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText5", SqlDbType.NVarChar).Value = strCompanyCustomText5
                End If
                If strCompanyCustomText4 Is Nothing Then
                    sqlc.Parameters.Add("@CompanyCustomText4", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyCustomText4", SqlDbType.NVarChar).Value = strCompanyCustomText4
                End If
                If Not dtCompanyStandingOrderNoDate.HasValue Then
                    sqlc.Parameters.Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime).Value = dtCompanyStandingOrderNoDate
                End If
                If strCompanyStandingOrderNo Is Nothing Then
                    sqlc.Parameters.Add("@CompanyStandingOrderNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyStandingOrderNo", SqlDbType.NVarChar).Value = strCompanyStandingOrderNo
                End If
                If Not intHQID.HasValue Then
                    sqlc.Parameters.Add("@HQID", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@HQID", SqlDbType.Int).Value = intHQID
                End If
                If strCompanyNote Is Nothing Then
                    sqlc.Parameters.Add("@CompanyNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyNote", SqlDbType.NVarChar).Value = strCompanyNote
                End If
                If Not intHooksOnLoan.HasValue Then
                    sqlc.Parameters.Add("@HooksOnLoan", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@HooksOnLoan", SqlDbType.Int).Value = intHooksOnLoan
                End If
                If strCompanyReferenceCode Is Nothing Then
                    sqlc.Parameters.Add("@CompanyReferenceCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyReferenceCode", SqlDbType.NVarChar).Value = strCompanyReferenceCode
                End If
                If strCompanyOrderNote Is Nothing Then
                    sqlc.Parameters.Add("@CompanyOrderNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyOrderNote", SqlDbType.NVarChar).Value = strCompanyOrderNote
                End If
                If strCompanySalesNote Is Nothing Then
                    sqlc.Parameters.Add("@CompanySalesNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanySalesNote", SqlDbType.NVarChar).Value = strCompanySalesNote
                End If
                If Not decCompanyDiscount.HasValue Then
                    sqlc.Parameters.Add("@CompanyDiscount", SqlDbType.Money).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyDiscount", SqlDbType.Money).Value = decCompanyDiscount
                End If
                If strCompanyEntity Is Nothing Then
                    sqlc.Parameters.Add("@CompanyEntity", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEntity", SqlDbType.NVarChar).Value = strCompanyEntity
                End If
                If strCompanyPostcode Is Nothing Then
                    sqlc.Parameters.Add("@CompanyPostcode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyPostcode", SqlDbType.NVarChar).Value = strCompanyPostcode
                End If
                If strCompanyContact Is Nothing Then
                    sqlc.Parameters.Add("@CompanyContact", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyContact", SqlDbType.NVarChar).Value = strCompanyContact
                End If
                If Not blnCompanyIsSynch.HasValue Then
                    sqlc.Parameters.Add("@CompanyIsSynch", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyIsSynch", SqlDbType.Bit).Value = blnCompanyIsSynch
                End If
                If Not blnCompanyIsEnableCarton.HasValue Then
                    sqlc.Parameters.Add("@CompanyIsEnableCarton", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyIsEnableCarton", SqlDbType.Bit).Value = blnCompanyIsEnableCarton
                End If
                If Not guidCountryID.HasValue Then
                    sqlc.Parameters.Add("@CountryID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CountryID", SqlDbType.UniqueIdentifier).Value = guidCountryID
                End If
                If Not blnExcludeExport.HasValue Then
                    sqlc.Parameters.Add("@ExcludeExport", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@ExcludeExport", SqlDbType.Bit).Value = blnExcludeExport
                End If
                If Not blnCompanyNotifyBackOrder.HasValue Then
                    sqlc.Parameters.Add("@CompanyNotifyBackOrder", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyNotifyBackOrder", SqlDbType.Bit).Value = blnCompanyNotifyBackOrder
                End If
                If Not blnCompanyReqCtnPacking.HasValue Then
                    sqlc.Parameters.Add("@CompanyReqCtnPacking", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyReqCtnPacking", SqlDbType.Bit).Value = blnCompanyReqCtnPacking
                End If
                If Not dtCompanyModified.HasValue Then
                    sqlc.Parameters.Add("@CompanyModified", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyModified", SqlDbType.DateTime).Value = dtCompanyModified
                End If
                If Not blnCompanyEmailOnExport.HasValue Then
                    sqlc.Parameters.Add("@CompanyEmailOnExport", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEmailOnExport", SqlDbType.Bit).Value = blnCompanyEmailOnExport
                End If
                If Not decCompanyMargin.HasValue Then
                    sqlc.Parameters.Add("@CompanyMargin", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyMargin", SqlDbType.Decimal).Value = decCompanyMargin
                End If
                If strCompanyExoAccNo Is Nothing Then
                    sqlc.Parameters.Add("@CompanyExoAccNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyExoAccNo", SqlDbType.NVarChar).Value = strCompanyExoAccNo
                End If
                If strCompanyConsumerKey Is Nothing Then
                    sqlc.Parameters.Add("@CompanyConsumerKey", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyConsumerKey", SqlDbType.NVarChar).Value = strCompanyConsumerKey
                End If
                If strCompanyConsumerSecret Is Nothing Then
                    sqlc.Parameters.Add("@CompanyConsumerSecret", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyConsumerSecret", SqlDbType.NVarChar).Value = strCompanyConsumerSecret
                End If
                If Not intSiteID.HasValue Then
                    sqlc.Parameters.Add("@SiteID", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@SiteID", SqlDbType.Int).Value = intSiteID
                End If
                If strCompanyABN Is Nothing Then
                    sqlc.Parameters.Add("@CompanyABN", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyABN", SqlDbType.NVarChar).Value = strCompanyABN
                End If
                If Not blnCompanyEnableBatchLot.HasValue Then
                    sqlc.Parameters.Add("@CompanyEnableBatchLot", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@CompanyEnableBatchLot", SqlDbType.Bit).Value = blnCompanyEnableBatchLot
                End If
                If Not intFreightCompanyID.HasValue Then
                    sqlc.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = intFreightCompanyID
                End If
                ' Once a non-empty value is stored in this column, the row becomes visible to
                ' GetIDBySalesForceAccountSFID. It also appears in the export query when at least
                ' one of its contacts has an SFID as well.
                If strSalesForceAccountSFID Is Nothing Then
                    sqlc.Parameters.Add("@SalesForceAccountSFID", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlc.Parameters.Add("@SalesForceAccountSFID", SqlDbType.NVarChar).Value = strSalesForceAccountSFID
                End If
                sqlc.ExecuteNonQuery()
            End Using
            ' As in Insert, the identity is read on the same connection directly after the insert,
            ' before any other command runs.
            Using sqlc2 As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                intCompanyID = sqlc2.ExecuteScalar()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSCompany.Insert: Error inserting record to table ""Company"": " & ex.Message, ex)
        End Try
        Return intCompanyID
    End Function


    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, ByVal intCompanyID As Int32, ByVal ParamArray aspParams() As SqlClient.SqlParameter)
        Dim listFields As New List(Of String)
        Try
            For Each spParam As SqlClient.SqlParameter In aspParams
                ' A name without @ would produce a column reference and a parameter name that no
                ' longer match, so it is rejected before any SQL is built. The
                ' ApplicationException raised here is caught below and wrapped a second time.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                ' TrimStart removes all leading @ characters, so "@@X" also maps to column [X],
                ' while the parameter keeps its full name.
                listFields.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
            Next
            ' With no parameters the SET list is empty, so the statement text is invalid; the
            ' server rejects it, and the call ends with the wrapped ApplicationException.
            Using sqlc As SqlClient.SqlCommand = SqlCommandFactory.Create( _
             "UPDATE [Company]" _
             & " SET " & String.Join(", ", listFields.ToArray) _
             & " WHERE [CompanyID] = @CompanyID" _
            , scConnection, Nothing)
                ' The key parameter is added before the caller's parameters, and the WHERE clause
                ' limits the update to that one ID. The row count returned by ExecuteNonQuery is
                ' not checked, so an ID with no matching row updates nothing and raises no error.
                sqlc.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID
                ' AddRange attaches the caller's SqlParameter objects themselves. A SqlParameter
                ' can belong to only one parameter collection at a time, so a parameter still
                ' attached to another command is rejected with an exception.
                sqlc.Parameters.AddRange(aspParams)
                sqlc.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSCompany.Update: Error updating record in table ""Company"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts a non-empty string made up only of word characters, dots and square brackets, such
    ''' as "CompanyCustomText1" or "Company.[CompanyCode]". Spaces, quotes, parentheses and
    ''' operators make the match fail. The two methods that insert a caller-supplied column name
    ''' into SQL text call this check before building that text.
    ''' </summary>
    Private Shared Function IsSafeColumnName(strColumnName As String) As Boolean
        If String.IsNullOrEmpty(strColumnName) Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(strColumnName, "^[\w\.\[\]]+$")
    End Function

    ''' <summary>
    ''' Returns the CompanyTypeDesc of a company found by matching a caller-chosen Company column
    ''' against a LIKE pattern: strCustomText names the column, and strCompanyName is the pattern.
    ''' If the column name fails IsSafeColumnName, the method returns an empty string without
    ''' querying, which callers cannot tell apart from no match.
    ''' </summary>
    Friend Shared Function GetCompanyTypeByCustom(SqlConnection As SqlConnection, strCustomText As String, strCompanyName As String) As String

        Dim strCompanyTypeDesc As String = ""
        If Not IsSafeColumnName(strCustomText) Then Return strCompanyTypeDesc
        ' The column name is inserted with String.Format because parameters can carry only values,
        ' not identifiers. For example, strCustomText "CompanyCustomText2" with the pattern
        ' "%North%" gives "WHERE (CompanyCustomText2 Like @CompanyName)". The preceding literal
        ' ends with a space, so the WHERE keyword is separated correctly.
        Dim strSQL$ = "SELECT CompanyType.CompanyTypeDesc FROM Company" & _
                        " INNER JOIN CompanyType ON Company.CompanyTypeID = CompanyType.CompanyTypeID " & _
                        String.Format("WHERE ({0} Like @CompanyName)", strCustomText)

        ' Both Company and CompanyType are in the FROM clause, so an unqualified column name
        ' present in both tables would be ambiguous and fail on the server; writing it as
        ' "Company.X" avoids that.
        Using sqlc As SqlCommand = SqlCommandFactory.Create(strSQL, SqlConnection, Nothing)
            sqlc.Parameters.AddWithValue("@CompanyName", strCompanyName)
            Using sdr As SqlDataReader = sqlc.ExecuteReader
                Do While sdr.Read()
                    If Not sdr(0) Is DBNull.Value Then strCompanyTypeDesc = sdr(0)
                Loop
                sdr.Close()
            End Using
        End Using

        Return strCompanyTypeDesc
    End Function

    ''' <summary>
    ''' Returns the type description of a company whose name, with spaces removed, matches the
    ''' pattern; this is the same comparison GetIDByNameCoupa uses for IDs. An empty string means no
    ''' match or a NULL description, and with several matches the last row read wins.
    ''' </summary>
    Friend Shared Function GetCompanyType(SqlConnection As SqlConnection, strCompanyName As String) As String

        Dim strCompanyTypeDesc As String = ""
        Using sqlc As SqlCommand = SqlCommandFactory.Create("SELECT CompanyType.CompanyTypeDesc FROM Company" & _
                        " INNER JOIN CompanyType ON Company.CompanyTypeID = CompanyType.CompanyTypeID " & _
                        "WHERE (REPLACE(Company.CompanyName, ' ', '') Like @CompanyName)", SqlConnection, Nothing)
            ' Because spaces are stripped only from the stored side, a pattern that contains
            ' spaces can never match: "Main Street%" finds nothing, while "MainStreet%" can match
            ' a stored "Main Street Depot".
            sqlc.Parameters.AddWithValue("@CompanyName", strCompanyName)
            Using sdr As SqlDataReader = sqlc.ExecuteReader
                Do While sdr.Read()
                    If Not sdr(0) Is DBNull.Value Then strCompanyTypeDesc = sdr(0)
                Loop
                sdr.Close()
            End Using
        End Using

        Return strCompanyTypeDesc
    End Function

    ''' <summary>
    ''' Two-pattern version that matches the same way as GetIDByName(cnn, name, site) and wraps any
    ''' failure in an ApplicationException naming the method. Unlike the two-argument overload,
    ''' spaces in stored names are kept, so both patterns must allow for them.
    ''' </summary>
    Friend Shared Function GetCompanyType(SqlConnection As SqlConnection, strCompanyName As String, strSite As String) As String

        Dim strCompanyTypeDesc As String = ""
        Try
            Using sqlc As SqlCommand = SqlCommandFactory.Create("SELECT CompanyType.CompanyTypeDesc FROM Company" & _
                        " INNER JOIN CompanyType ON Company.CompanyTypeID = CompanyType.CompanyTypeID " & _
                        "WHERE (Company.CompanyName Like @CompanyName)" & _
                        " AND (Company.CompanyName LIKE @CompanySite)", SqlConnection, Nothing)
                With sqlc
                    .Parameters.AddWithValue("@CompanyName", strCompanyName)
                    .Parameters.AddWithValue("@CompanySite", strSite)
                End With

                Using sdr As SqlDataReader = sqlc.ExecuteReader
                    Do While sdr.Read()
                        If Not sdr(0) Is DBNull.Value Then strCompanyTypeDesc = sdr(0)
                    Loop
                    sdr.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSCompany.GetCompanyType: Error selecting record from table ""Company"": " & ex.Message, ex)
        End Try


        Return strCompanyTypeDesc
    End Function

    ''' <summary>
    ''' Returns the CompanyID of a company whose caller-named column matches the LIKE pattern. It
    ''' returns -1 both when nothing matches and when IsSafeColumnName rejects the column name, so
    ''' the two cases look alike to callers. With several matches, the last row read is returned.
    ''' </summary>
    Friend Shared Function GetIDByCustom(cnn As SqlConnection, strCustomText As String, strCompanyName As String) As Integer
        Dim intID As Integer = -1
        If Not IsSafeColumnName(strCustomText) Then Return intID
        ' For strCustomText "CompanyReferenceCode" the text becomes "SELECT CompanyID FROM Company
        ' WHERE (CompanyReferenceCode LIKE @CompanyName)". Only Company is in the FROM clause, so
        ' the column name needs no table prefix here.
        Dim strSQL$ = "SELECT CompanyID FROM Company " & String.Format("WHERE ({0} LIKE @CompanyName)", strCustomText)
        Using sqlc As SqlCommand = SqlCommandFactory.Create(strSQL, cnn, Nothing)
            sqlc.Parameters.AddWithValue("@CompanyName", strCompanyName)
            Using sdr As SqlDataReader = sqlc.ExecuteReader()
                Do While sdr.Read()
                    intID = CInt(sdr(0))
                Loop
                sdr.Close()
            End Using
        End Using
        Return intID
    End Function


End Class

End Namespace
