' Reads, checks and adds rows of the Grade table over a SqlConnection that the caller supplies.
' GetDataSet loads every column of every grade into a DataSet table named "Grade". Check tests
' whether any row matches a grade code. Insert writes one new row from typed arguments and turns
' missing optional values into database nulls. Check and Insert run their commands directly, so
' the connection must already be open; SqlDataAdapter.Fill in GetDataSet opens and closes the
' connection itself when it is closed. GetDataSet and Insert wrap any failure in an
' ApplicationException that keeps the original as its inner exception, while Check lets exceptions
' pass unchanged.
Imports System.Data.SqlClient

Namespace PlantControlSystem
Public Class clsPcsGrade
 
    ''' <summary>
    ''' Returns a new DataSet whose one table, "Grade", holds the whole table with no filter. An
    ''' empty Grade table gives a zero-row table rather than an error.
    ''' </summary>
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet
        Try
            Dim strSQL As String
            Dim ds As DataSet

            strSQL = "SELECT [fldGradeCode], [fldGradeDescription], [fldGradeActive], [fldSexCode], [fldDentition], [fldMinWeight], [fldMaxWeight], [fldSpecieCode], [fldGradeTare] FROM [Grade]"
            Using scCommand As New SqlCommand(strSQL, scConnection)
                scCommand.CommandTimeout = 30
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    ds = New DataSet
                    sdaAdapter.Fill(ds, "Grade")
                End Using
            End Using
            Return ds
        Catch err As Exception
            Throw New ApplicationException( _
                "clsPCSGrade.GetDataSet: Error retrieving data from table " & _
                """Grade"": " & err.Message, err)
        End Try
    End Function
    ''' <summary>
    ''' Returns True once the reader yields at least one row; the loop still reads every row but
    ''' only sets the flag. Because the comparison uses LIKE, % and _ in strGradeCode act as
    ''' wildcards, so "A%" gives True when any code starts with A.
    ''' </summary>
    Friend Shared Function Check(ByVal cnn As SqlClient.SqlConnection, ByVal strGradeCode As String) As Boolean
        Dim blnBool As Boolean = False
        Dim strSQL As String
        strSQL = "SELECT fldGradeCode " & _
        "FROM GRADE " & _
        "WHERE (fldGradeCode LIKE @fldGradeCode)"

        Using scCommand = New SqlClient.SqlCommand(strSQL, cnn)
            With scCommand
                ' AddWithValue infers the parameter type from the .NET String, so the code is sent
                ' as nvarchar, unlike the explicit VarChar parameters in Insert.
                .Parameters.AddWithValue("@fldGradeCode", strGradeCode)

            End With
            Using sdrReader As SqlClient.SqlDataReader = scCommand.ExecuteReader
                Do While sdrReader.Read
                    blnBool = True
                Loop
                sdrReader.Close()
            End Using
        End Using
        Return blnBool
    End Function
    ''' <summary>
    ''' Adds one Grade row. Code, description and active flag are sent as given. Each of the other
    ''' six values is sent as DBNull when it is Nothing, so its column is stored as NULL rather than
    ''' as zero or an empty string.
    ''' </summary>
    Friend Shared Sub Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal strfldGradeCode As String, ByVal strfldGradeDescription As String, ByVal blnfldGradeActive As Boolean, ByVal strfldSexCode As String, ByVal shtfldDentition As Nullable(Of Short), ByVal decfldMinWeight As Nullable(Of Decimal), ByVal decfldMaxWeight As Nullable(Of Decimal), ByVal shtfldSpecieCode As Nullable(Of Short), ByVal decfldGradeTare As Nullable(Of Decimal))
        Try
            Dim strSQL As String

            strSQL = "INSERT INTO [Grade] ([fldGradeCode], [fldGradeDescription], [fldGradeActive], [fldSexCode], [fldDentition], [fldMinWeight], [fldMaxWeight], [fldSpecieCode], [fldGradeTare]) VALUES (@fldGradeCode, @fldGradeDescription, @fldGradeActive, @fldSexCode, @fldDentition, @fldMinWeight, @fldMaxWeight, @fldSpecieCode, @fldGradeTare)"
            Using scCommand As New SqlCommand(strSQL, scConnection)
                scCommand.CommandTimeout = 30
                'primary key fields
                scCommand.Parameters.Add("@fldGradeCode", SqlDbType.VarChar).Value = strfldGradeCode

                scCommand.Parameters.Add("@fldGradeDescription", SqlDbType.VarChar).Value = strfldGradeDescription
                scCommand.Parameters.Add("@fldGradeActive", SqlDbType.Bit).Value = blnfldGradeActive
                If strfldSexCode Is Nothing Then
                    scCommand.Parameters.Add("@fldSexCode", SqlDbType.VarChar).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@fldSexCode", SqlDbType.VarChar).Value = strfldSexCode
                End If
                If shtfldDentition Is Nothing Then
                    scCommand.Parameters.Add("@fldDentition", SqlDbType.SmallInt).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@fldDentition", SqlDbType.SmallInt).Value = shtfldDentition
                End If
                If decfldMinWeight Is Nothing Then
                    ' Weights and tare are sent as SQL money, which holds at most four decimal
                    ' places.
                    scCommand.Parameters.Add("@fldMinWeight", SqlDbType.Money).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@fldMinWeight", SqlDbType.Money).Value = decfldMinWeight
                End If
                If decfldMaxWeight Is Nothing Then
                    scCommand.Parameters.Add("@fldMaxWeight", SqlDbType.Money).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@fldMaxWeight", SqlDbType.Money).Value = decfldMaxWeight
                End If
                If shtfldSpecieCode Is Nothing Then
                    scCommand.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt).Value = shtfldSpecieCode
                End If
                If decfldGradeTare Is Nothing Then
                    scCommand.Parameters.Add("@fldGradeTare", SqlDbType.Money).Value = DBNull.Value
                Else
                    scCommand.Parameters.Add("@fldGradeTare", SqlDbType.Money).Value = decfldGradeTare
                End If
                scCommand.ExecuteNonQuery()
            End Using
        Catch err As Exception
            Throw New ApplicationException( _
                "clsPCSGrade.Insert: Error inserting record to table " & _
                """Grade"": " & err.Message, err)
        End Try
    End Sub
End Class
End Namespace
