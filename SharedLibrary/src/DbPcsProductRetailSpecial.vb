Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductRetailSpecial] table: a product's retail special price for one company.
''' </summary>
Public Class DbPcsProductRetailSpecial : Implements ComponentModel.INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' CreateSelect copies this into CommandTimeout, which is measured in seconds, giving each
    ''' query here a limit of 30000 seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Bracketed column names in the order used by the reader constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[fldProductCode]", "[fldProductRetailSpecialCompanyID]", "[fldProductRetailSpecialPrice]"}

#End Region

#Region " Class Member Declarations "

    ''' <summary>
    ''' This field and the two below are set directly by the reader constructors, bypassing the
    ''' setters, so building from a row notifies no one.
    ''' </summary>
    Private m_strfldProductCode As String
    Private m_lngfldProductRetailSpecialCompanyID As Long
    Private m_decfldProductRetailSpecialPrice As Decimal

#End Region

#Region " Class Properties "

    Public Property fldProductCode As String
        Get
            Return m_strfldProductCode
        End Get
        Set(value As String)
            ' A PropertyChanged event fires only when the content really differs, judged by
            ' Object.Equals; Nothing and an empty code count as different.
            If (Not Object.Equals(m_strfldProductCode, value)) Then
                m_strfldProductCode = value
                RaisePropertyChanged("fldProductCode")
            End If
        End Set
    End Property

    Public Property fldProductRetailSpecialCompanyID As Long
        Get
            Return m_lngfldProductRetailSpecialCompanyID
        End Get
        Set(value As Long)
            If (Not Object.Equals(m_lngfldProductRetailSpecialCompanyID, value)) Then
                m_lngfldProductRetailSpecialCompanyID = value
                RaisePropertyChanged("fldProductRetailSpecialCompanyID")
            End If
        End Set
    End Property

    Public Property fldProductRetailSpecialPrice As Decimal
        Get
            Return m_decfldProductRetailSpecialPrice
        End Get
        Set(value As Decimal)
            ' Decimals are compared by value after boxing, so 1.5 and 1.50 are equal and the
            ' second assignment raises nothing.
            If (Not Object.Equals(m_decfldProductRetailSpecialPrice, value)) Then
                m_decfldProductRetailSpecialPrice = value
                RaisePropertyChanged("fldProductRetailSpecialPrice")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Leaves the code as Nothing, and the company ID and the price as 0.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads columns by position in the order of EscapedSelectFields; a NULL column gives the
    ''' property type's default.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' A NULL column gives CStr an Object Nothing, which stays Nothing. For the ID and the
        ' price below, CLng and CDec turn Nothing into 0, so a NULL price reads as 0 and looks
        ' like a real zero price.
        m_strfldProductCode = CStr(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_lngfldProductRetailSpecialCompanyID = CLng(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        m_decfldProductRetailSpecialPrice = CDec(If(drReader.IsDBNull(2), Nothing, drReader(2)))
    End Sub

    ''' <summary>
    ''' Only columns found by Ordinals are read; a field whose ordinal is -1 keeps its default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader,
         ByVal oOrdinals As Ordinals)
        ' Each field is read only when its ordinal is 0 or greater. A -1 from Ordinals leaves the
        ' field at its default of Nothing or 0.
        If (oOrdinals.FieldfldProductCode > -1) Then
            m_strfldProductCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCode), Nothing, drReader(oOrdinals.FieldfldProductCode)))
        End If
        If (oOrdinals.FieldfldProductRetailSpecialCompanyID > -1) Then
            m_lngfldProductRetailSpecialCompanyID = CLng(If(drReader.IsDBNull(oOrdinals.FieldfldProductRetailSpecialCompanyID), Nothing, drReader(oOrdinals.FieldfldProductRetailSpecialCompanyID)))
        End If
        If (oOrdinals.FieldfldProductRetailSpecialPrice > -1) Then
            m_decfldProductRetailSpecialPrice = CDec(If(drReader.IsDBNull(oOrdinals.FieldfldProductRetailSpecialPrice), Nothing, drReader(oOrdinals.FieldfldProductRetailSpecialPrice)))
        End If

    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        ' Handlers run synchronously before the setter that raised the event returns.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' The active specials in force at dDate: an undated special always, a dated one from its
    ''' start date to its end date, both inclusive. A product code or company ID of Nothing
    ''' leaves that filter out.
    ''' </summary>
    Public Shared Async Function LoadAllRelevantAsync(ByVal strfldProductCode As String,
         ByVal lngfldProductRetailSpecialCompanyID As Long?,
         ByVal dDate As Date,
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductRetailSpecial))
        ' The second fragment contains OR. CreateSelect wraps every fragment in parentheses, which
        ' keeps the active test applied to undated specials too. A dated row whose start or end
        ' date is NULL makes BETWEEN unknown, so that row is dropped.
        Dim lstWhere As New List(Of String) From {"[fldProductRetailSpecialActive] = 1",
                 "[fldProductRetailSpecialDateDependent] = 0 OR @Date BETWEEN [fldProductRetailSpecialStartDate] AND [fldProductRetailSpecialEndDate]"}
        ' @Date is always sent, because the date clause is always present. It goes as DateTime
        ' with its time of day, so it is compared as a full date and time.
        Dim lstParams As New List(Of SqlParameter) From {CreateParam("@Date", SqlDbType.DateTime, dDate)}
        ' An empty string is not Nothing, so it still adds the filter and matches only rows whose
        ' code is empty.
        If strfldProductCode IsNot Nothing Then
            lstWhere.Add("[fldProductCode] = @fldProductCode")
            lstParams.Add(CreateParam("@fldProductCode", SqlDbType.NVarChar, strfldProductCode))
        End If
        ' Example: with both a code and a company given, there are four fragments and three
        ' parameters. With neither, there are two fragments and only @Date.
        If lngfldProductRetailSpecialCompanyID.HasValue Then
            lstWhere.Add("[fldProductRetailSpecialCompanyID] = @fldProductRetailSpecialCompanyID")
            lstParams.Add(CreateParam("@fldProductRetailSpecialCompanyID", SqlDbType.BigInt, lngfldProductRetailSpecialCompanyID.Value))
        End If
        ' No sort is passed, so the order of the returned specials is whatever the server gives.
        Using scCommand As SqlCommand = CreateSelect(lstWhere.ToArray,
                 lstParams.ToArray,
                 Nothing,
                 scConnection,
                 stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Command Builders "

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsProductRetailSpecial))
        Dim lstRecords As New List(Of DbPcsProductRetailSpecial)
        ' The connection must be open. When it has a pending transaction, that transaction must be
        ' the one passed in, otherwise ADO.NET refuses to run the command.
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                While Await drReader.ReadAsync
                    ' This is the positional constructor, so the command text must list
                    ' EscapedSelectFields in order, as CreateSelect builds it.
                    lstRecords.Add(New DbPcsProductRetailSpecial(drReader))
                End While

            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    Protected Shared Function CreateParam(ByVal strName As String,
         ByVal sdtType As SqlDbType,
         ByVal objValue As Object) As SqlParameter
        ' objValue is an Object, so Nothing becomes DBNull.Value and the parameter sends SQL NULL.
        ' Boxed value types are never Nothing and pass through as they are.
        Return New SqlParameter(strName, sdtType) With {.Value = If(objValue, DBNull.Value)}
    End Function

    ''' <summary>
    ''' Each where fragment is wrapped in parentheses and joined with AND; values belong in
    ''' aspParams.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String,
         ByVal aspParams() As SqlParameter,
         ByVal astrSort() As String,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "SELECT " & String.Join(", ", EscapedSelectFields) &
                               vbCrLf & "FROM [ProductRetailSpecial]"

        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            ' Example: fragments {"X = 1", "Y = 0 OR Z = 1"} become WHERE (X = 1) followed by a
            ' new line with AND (Y = 0 OR Z = 1). This is the grouping LoadAllRelevantAsync relies
            ' on.
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            ' Sort text goes in unescaped and unwrapped, joined by commas.
            strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            ' AddRange attaches the given parameter objects themselves. An SqlParameter already in
            ' another command's collection makes this throw.
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

#End Region

    ''' <summary>
    ''' Finds this table's three columns by name in any reader, for the public constructor when the
    ''' result's layout differs from EscapedSelectFields.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldfldProductCode As Integer
        Public FieldfldProductRetailSpecialCompanyID As Integer
        Public FieldfldProductRetailSpecialPrice As Integer
        Public Sub New(ByVal drReader As SqlDataReader,
             Optional ByVal strFieldPrefix As String = Nothing)
            Dim strFieldNames As List(Of String) = New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                ' Lowering the reader's names makes the match ignore their case.
                strFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' The prefix is not lowered, so it must be supplied in lower case. Example: with
            ' prefix "rs_", a column named RS_fldProductCode is found, while prefix "RS_" gives
            ' -1. If a name appears twice, the first one wins.
            Me.FieldfldProductCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcode"))
            Me.FieldfldProductRetailSpecialCompanyID = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductretailspecialcompanyid"))
            Me.FieldfldProductRetailSpecialPrice = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductretailspecialprice"))
        End Sub

    End Class

End Class
