Imports System
Imports System.Data
Imports System.IO
Imports System.Net.Mail
Imports System.Data.SqlClient

''' <summary>
''' Looks up a customer-specific price override for one product.
''' </summary>
Public Class clsSMSProductException
    Inherits Object

    ''' <summary>
    ''' Returns the price of an active exception whose dates cover today. If there is none, it
    ''' returns the price of an active undated one, and otherwise 0.
    ''' </summary>
    Friend Shared Function GetPrice(ByVal cnn As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal lngCompanyID As Long, ByVal lngProductID As Long) As Decimal
        ' Initialise
        Dim decPrice As Decimal = 0
        Dim str As String
        Dim sdt As SqlDataAdapter
        Dim dbl As Double
        Dim dtAltStartDate As Date
        Dim dtAltEndDate As Date
        Dim dtToday As Date

        ' Create SQL for retrieving Product Exception Details
        str = "SELECT ExceptionPrice, ExceptionStartDate, ExceptionEndDate, ExceptionDateRequired FROM ProductException WHERE (CompanyID = @CompanyID) And (ProductID = @ProductID) AND (ExceptionActive = @ExceptionActive) AND (ExceptionDateRequired = @ExceptionDateRequired)"

        ' Define SQL command
        Dim cmd As SqlCommand = SqlCommandFactory.Create(str, cnn, stTransaction)
        With cmd
            .Parameters.AddWithValue("@CompanyID", lngCompanyID)
            .Parameters.AddWithValue("@ProductID", lngProductID)
            .Parameters.AddWithValue("@ExceptionActive", True)
            .Parameters.AddWithValue("@ExceptionDateRequired", True)
        End With

        ' Create data adapter
        sdt = New SqlDataAdapter(cmd)

        ' Fill dataset
        Dim ds As New DataSet
        sdt.Fill(ds, "tProductException")

        ' Intialise row iterator
        Dim dr As DataRow

        ' Use the price of an exception whose date range includes today
        For Each dr In ds.Tables(0).Rows
            ' Taking the date part drops the time of day, so the range is compared in whole days with both
            ' ends inclusive. A start on the 1st and an end on the 5th still matches all day on
            ' the 5th.
            dtAltStartDate = CDate(dr("ExceptionStartDate")).Date
            dtAltEndDate = CDate(dr("ExceptionEndDate")).Date
            dtToday = Now.Date
            dbl = (dtToday - dtAltStartDate).TotalDays
            ' Rows come back in no set order, so when several ranges cover today the last one read
            ' wins.
            If (dbl >= 0) And ((dtToday - dtAltEndDate).TotalDays <= 0) Then
                decPrice = dr("ExceptionPrice")
            End If
        Next

        ' No dated exception applies. Build SQL for retrieving undated Product Exception Details
        If decPrice = 0 Then
            Dim sqlCmd2 As SqlCommand
            ' This is the same query as above, except that ExceptionDateRequired is False.
            str = "SELECT ExceptionPrice, ExceptionStartDate, ExceptionEndDate, ExceptionDateRequired FROM ProductException WHERE (CompanyID = @CompanyID) And (ProductID = @ProductID) AND (ExceptionActive = @ExceptionActive) AND (ExceptionDateRequired = @ExceptionDateRequired)"

            ' Define SQL command
            sqlCmd2 = SqlCommandFactory.Create(str, cnn, stTransaction)
            With sqlCmd2
                .Parameters.AddWithValue("@CompanyID", lngCompanyID)
                .Parameters.AddWithValue("@ProductID", lngProductID)
                .Parameters.AddWithValue("@ExceptionActive", True)
                .Parameters.AddWithValue("@ExceptionDateRequired", False)
            End With

            ' Run query also
            Dim dataReader2 As SqlDataReader = sqlCmd2.ExecuteReader()

            ' Set values
            While dataReader2.Read()
                ' With several undated exceptions, the last row read wins.
                decPrice = dataReader2(0)
            End While

            ' Close data reader
            dataReader2.Close()
        End If

        Return decPrice

    End Function

End Class
