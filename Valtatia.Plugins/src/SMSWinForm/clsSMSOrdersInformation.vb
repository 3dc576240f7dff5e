Imports System.Data.SqlClient


Namespace SMSWinForm
  Public Class clsSMSOrdersInformation

#Region "General Methods: Parameterless"

    ''' <summary>
    ''' Returns OrdersInformation rows that match every parameter by equality. No parameters returns
    ''' all rows, and a DBNull value matches nothing.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection, ParamArray aspParams() As SqlParameter) As DataSet

      '-- retrieves data from the OrdersInformation table based on the supplied parameters
      '-- only "=" conditions combined using "AND"
      '-- can be called as follows: GetDataSet(.Parameters.Add("@columnName", ...)
      Try

        '-- build up the command-text
        Dim strSQLCmdText As String, asfTemp As SqlClient.SqlParameter
        Dim aliFilters As New List(Of String)

        '-- start with basic skeleton
        strSQLCmdText = "SELECT " & _
            "[OrdersInformationID], " & _
            "[OrderID], " & _
            "[Consignee], " & _
            "[NotifyParty], " & _
            "[VesselAircraft], " & _
            "[VoyageNo], " & _
            "[PortLoading], " & _
            "[DateDeparture], " & _
            "[PortDischarge], " & _
            "[FinalDestination], " & _
            "[Marks], " & _
            "[Country], " & _
            "[BookingNo], " & _
            "[MTCNo], " & _
            "[InterimHalalNo], " & _
            "[PalletNo] " & _
            "FROM [OrdersInformation]"

        '-- build up the WHERE-part of the command-text
        For Each asfTemp In aspParams
          If Not asfTemp.ParameterName.StartsWith("@") Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & asfTemp.ParameterName)
          ' Trim strips "@" from both ends, so "@BookingNo" filters on "[BookingNo] = @BookingNo".
          aliFilters.Add("[" & asfTemp.ParameterName.Trim(New Char() {"@"c}) & "] = " & asfTemp.ParameterName)
        Next

        '-- add WHERE-clause (if any) to command-text
        If aliFilters.Count > 0 Then strSQLCmdText = strSQLCmdText & " WHERE " & Join(aliFilters.ToArray, " AND ")

        '-- initialise command and fill its parameters
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQLCmdText, scConnection, Nothing)
          ' Parameters already in another command's collection make AddRange throw.
          sqlCmd.Parameters.AddRange(aspParams)

          '-- initialise and fill data-adapter and dataset
          Using sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)
            GetDataSet = New DataSet
            ' Fill opens a closed connection itself. The result table is named "OrdersInformation"
            ' in the DataSet.
            sqlDa.Fill(GetDataSet, "OrdersInformation")
          End Using
        End Using
        '-- end using
      Catch ex As Exception
        Throw New ApplicationException( _
         "clsSMSOrdersInformation.GetDataSet: Error retrieving data from table ""OrdersInformation"": " & ex.Message, ex)
      End Try

    End Function

#End Region

  End Class
End Namespace
