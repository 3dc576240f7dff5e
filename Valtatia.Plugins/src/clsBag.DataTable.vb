' Defines an in-memory typed table of bag records with a matching row class. It also provides
' shared helpers that filter such a table, and factories that build one SqlParameter per column.
' Callers create parameters with the Param helpers and pass them to LookupDataRowFromTable or
' LookupDataTableFromTable. Each parameter becomes a "column = value" clause, and the clauses are
' joined with AND into a DataTable.Select filter. The cached column fields behind the typed
' accessors are filled by InitClass for new tables and by InitVars for clones and deserialized
' tables, so those accessors work only after one of them has run.
Option Compare Text

Imports System.Data.SqlClient

Partial Public Class clsBag


  ''' <summary>
  ''' Typed table whose rows are clsDrBag; the column order fixed in InitClass is the order that
  ''' AddBagRow's value array and ItemArray depend on.
  ''' </summary>
  Friend Class clsDtBag
    Inherits TypedTableBase(Of clsDrBag)

    ''' <summary>
    ''' Cached DataColumn objects let the typed row properties index by column object instead of
    ''' looking the name up on each access.
    ''' </summary>
    Private m_dcBagGuid As DataColumn
    Private m_dcBagID As DataColumn
    Private m_dcSampleGuid As DataColumn
    Private m_dcProductCode As DataColumn
    Private m_dcBagWeight As DataColumn
    Private m_dcLocationID As DataColumn
    Private m_dcLoadingDetailID As DataColumn
    Private m_dcTruckID As DataColumn
    Private m_dcOrderDetailID As DataColumn
    Private m_dcStatusID As DataColumn
    Private m_dcBagNote As DataColumn
    Private m_dcTrailerID As DataColumn
    Private m_dcIsManuallyCreated As DataColumn
    Private m_dcBagFC As DataColumn


    ''' <summary>
    ''' Names the table "Bag" and builds all fourteen columns while the table is held in
    ''' initialization mode between BeginInit and EndInit.
    ''' </summary>
    Public Sub New()
      MyBase.New()
      Me.TableName = "Bag"
      Me.BeginInit()
      Me.InitClass()
      Me.EndInit()
    End Sub


    ''' <summary>
    ''' Copies table-level settings from an existing table but adds no columns, so the cached column
    ''' fields stay unset here; the source table must belong to a DataSet, because its settings are
    ''' compared with the DataSet's.
    ''' </summary>
    Friend Sub New(ByVal table As DataTable)
      MyBase.New()
      Me.TableName = table.TableName
      ' Case sensitivity, locale and namespace are copied only when the source table overrides its
      ' DataSet's value; otherwise this table keeps its own default.
      If table.CaseSensitive <> table.DataSet.CaseSensitive Then
        Me.CaseSensitive = table.CaseSensitive
      End If
      ' Locales are compared by their names, and under Option Compare Text this <> ignores letter
      ' case.
      If table.Locale.ToString <> table.DataSet.Locale.ToString Then
        Me.Locale = table.Locale
      End If
      If table.Namespace <> table.DataSet.Namespace Then
        Me.Namespace = table.Namespace
      End If
      Me.Prefix = table.Prefix
      Me.MinimumCapacity = table.MinimumCapacity
    End Sub

    ''' <summary>
    ''' The base constructor restores the columns from the serialized data, and InitVars then
    ''' rebinds the cached column fields to them by name.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
      Me.InitVars()
    End Sub

    Public ReadOnly Property BagGuidColumn() As DataColumn
      Get
        Return Me.m_dcBagGuid
      End Get
    End Property

    Public ReadOnly Property BagIDColumn() As DataColumn
      Get
        Return Me.m_dcBagID
      End Get
    End Property

    Public ReadOnly Property SampleGuidColumn() As DataColumn
      Get
        Return Me.m_dcSampleGuid
      End Get
    End Property

    Public ReadOnly Property ProductCodeColumn() As DataColumn
      Get
        Return Me.m_dcProductCode
      End Get
    End Property

    Public ReadOnly Property BagWeightColumn() As DataColumn
      Get
        Return Me.m_dcBagWeight
      End Get
    End Property

    Public ReadOnly Property LocationIDColumn() As DataColumn
      Get
        Return Me.m_dcLocationID
      End Get
    End Property

    Public ReadOnly Property LoadingDetailIDColumn() As DataColumn
      Get
        Return Me.m_dcLoadingDetailID
      End Get
    End Property

    Public ReadOnly Property TruckIDColumn() As DataColumn
      Get
        Return Me.m_dcTruckID
      End Get
    End Property

    Public ReadOnly Property OrderDetailIDColumn() As DataColumn
      Get
        Return Me.m_dcOrderDetailID
      End Get
    End Property

    Public ReadOnly Property StatusIDColumn() As DataColumn
      Get
        Return Me.m_dcStatusID
      End Get
    End Property

    Public ReadOnly Property BagNoteColumn() As DataColumn
      Get
        Return Me.m_dcBagNote
      End Get
    End Property

    Public ReadOnly Property TrailerIDColumn() As DataColumn
      Get
        Return Me.m_dcTrailerID
      End Get
    End Property

    Public ReadOnly Property IsManuallyCreatedColumn() As DataColumn
      Get
        Return Me.m_dcIsManuallyCreated
      End Get
    End Property

    Public ReadOnly Property BagFCColumn() As DataColumn
      Get
        Return Me.m_dcBagFC
      End Get
    End Property

    ''' <summary>
    ''' Counts every entry in Rows, which includes rows marked deleted until their changes are
    ''' accepted.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
      Get
        Return Me.Rows.Count
      End Get
    End Property

    ''' <summary>
    ''' An index outside the row range throws from the Rows collection; the cast holds because
    ''' NewRowFromBuilder makes every row a clsDrBag.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal index As Integer) As clsDrBag
      Get
        Return CType(Me.Rows(index), clsDrBag)
      End Get
    End Property

    ''' <summary>
    ''' The four typed events are raised from the OnRow overrides below, after the matching standard
    ''' DataTable event, with the row already cast to clsDrBag.
    ''' </summary>
    Public Event BagRowChanging As BagRowChangeEventHandler

    Public Event BagRowChanged As BagRowChangeEventHandler

    Public Event BagRowDeleting As BagRowChangeEventHandler

    Public Event BagRowDeleted As BagRowChangeEventHandler

    Public Overloads Sub AddBagRow(ByVal row As clsDrBag)
      Me.Rows.Add(row)
    End Sub

    ''' <summary>
    ''' Builds and adds a fully populated row in one call; since every Guid, Boolean and Decimal
    ''' argument is a non-nullable value, this overload cannot leave those nullable columns as
    ''' DBNull.
    ''' </summary>
    Public Overloads Function AddBagRow( _
            ByVal BagGuid As Guid, _
            ByVal BagID As String, _
            ByVal SampleGuid As Guid, _
            ByVal ProductCode As String, _
            ByVal BagWeight As Decimal, _
            ByVal LocationID As Guid, _
            ByVal LoadingDetailID As Guid, _
            ByVal TruckID As Guid, _
            ByVal OrderDetailID As Guid, _
            ByVal StatusID As Guid, _
            ByVal BagNote As String, _
            ByVal TrailerID As Guid, _
            ByVal IsManuallyCreated As Boolean, _
            ByVal BagFC As Decimal) As clsDrBag

      ' NewRow goes through NewRowFromBuilder, so the cast to clsDrBag cannot fail.
      Dim rowBag As clsDrBag = CType(Me.NewRow, clsDrBag)
      Dim columnValuesArray() As Object = New Object() { _
               BagGuid, _
               BagID, _
               SampleGuid, _
               ProductCode, _
               BagWeight, _
               LocationID, _
               LoadingDetailID, _
               TruckID, _
               OrderDetailID, _
               StatusID, _
               BagNote, _
               TrailerID, _
               IsManuallyCreated, _
               BagFC}

      ' ItemArray assigns values by column ordinal, so swapping two arguments of the same type
      ' silently stores them in the wrong columns.
      rowBag.ItemArray = columnValuesArray
      ' Adding enforces AllowDBNull on the five required columns and raises the Changing and
      ' Changed events with the Add action.
      Me.Rows.Add(rowBag)
      Return rowBag
    End Function

    ''' <summary>
    ''' The base clone copies only the schema, so InitVars must run to point the copy's cached
    ''' fields at its own columns.
    ''' </summary>
    Public Overrides Function Clone() As DataTable
      Dim cln As clsDtBag = CType(MyBase.Clone, clsDtBag)
      cln.InitVars()
      Return cln
    End Function

    ''' <summary>
    ''' Lets the base Clone and Copy create a clsDtBag rather than a plain DataTable.
    ''' </summary>
    Protected Overrides Function CreateInstance() As DataTable
      Return New clsDtBag()
    End Function

    ''' <summary>
    ''' Looks each column up by name; a name missing from the table yields Nothing, and the matching
    ''' typed accessor then fails only when used.
    ''' </summary>
    Friend Sub InitVars()
      Me.m_dcBagGuid = MyBase.Columns("BagGuid")
      Me.m_dcBagID = MyBase.Columns("BagID")
      Me.m_dcSampleGuid = MyBase.Columns("SampleGuid")
      Me.m_dcProductCode = MyBase.Columns("ProductCode")
      Me.m_dcBagWeight = MyBase.Columns("BagWeight")
      Me.m_dcLocationID = MyBase.Columns("LocationID")
      Me.m_dcLoadingDetailID = MyBase.Columns("LoadingDetailID")
      Me.m_dcTruckID = MyBase.Columns("TruckID")
      Me.m_dcOrderDetailID = MyBase.Columns("OrderDetailID")
      Me.m_dcStatusID = MyBase.Columns("StatusID")
      Me.m_dcBagNote = MyBase.Columns("BagNote")
      Me.m_dcTrailerID = MyBase.Columns("TrailerID")
      Me.m_dcIsManuallyCreated = MyBase.Columns("IsManuallyCreated")
      Me.m_dcBagFC = MyBase.Columns("BagFC")
    End Sub

    ''' <summary>
    ''' Columns get ordinals 0 to 13 in this order. BagGuid, BagID, ProductCode, BagWeight and
    ''' LocationID reject DBNull, and the other nine accept it, matching which Param helpers take
    ''' nullable arguments.
    ''' </summary>
    Private Sub InitClass()
      Me.m_dcBagGuid = New DataColumn("BagGuid", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
      Me.m_dcBagGuid.AllowDBNull = False
      MyBase.Columns.Add(Me.m_dcBagGuid)
      Me.m_dcBagID = New DataColumn("BagID", GetType(String), Nothing, System.Data.MappingType.Element)
      Me.m_dcBagID.AllowDBNull = False
      MyBase.Columns.Add(Me.m_dcBagID)
      Me.m_dcSampleGuid = New DataColumn("SampleGuid", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
      Me.m_dcSampleGuid.AllowDBNull = True
      MyBase.Columns.Add(Me.m_dcSampleGuid)
      Me.m_dcProductCode = New DataColumn("ProductCode", GetType(String), Nothing, System.Data.MappingType.Element)
      Me.m_dcProductCode.AllowDBNull = False
      MyBase.Columns.Add(Me.m_dcProductCode)
      Me.m_dcBagWeight = New DataColumn("BagWeight", GetType(Decimal), Nothing, System.Data.MappingType.Element)
      Me.m_dcBagWeight.AllowDBNull = False
      MyBase.Columns.Add(Me.m_dcBagWeight)
      Me.m_dcLocationID = New DataColumn("LocationID", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
      Me.m_dcLocationID.AllowDBNull = False
      MyBase.Columns.Add(Me.m_dcLocationID)
      Me.m_dcLoadingDetailID = New DataColumn("LoadingDetailID", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
      Me.m_dcLoadingDetailID.AllowDBNull = True
      MyBase.Columns.Add(Me.m_dcLoadingDetailID)
      Me.m_dcTruckID = New DataColumn("TruckID", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
      Me.m_dcTruckID.AllowDBNull = True
      MyBase.Columns.Add(Me.m_dcTruckID)
      Me.m_dcOrderDetailID = New DataColumn("OrderDetailID", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
      Me.m_dcOrderDetailID.AllowDBNull = True
      MyBase.Columns.Add(Me.m_dcOrderDetailID)
      Me.m_dcStatusID = New DataColumn("StatusID", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
      Me.m_dcStatusID.AllowDBNull = True
      MyBase.Columns.Add(Me.m_dcStatusID)
      Me.m_dcBagNote = New DataColumn("BagNote", GetType(String), Nothing, System.Data.MappingType.Element)
      Me.m_dcBagNote.AllowDBNull = True
      MyBase.Columns.Add(Me.m_dcBagNote)
      Me.m_dcTrailerID = New DataColumn("TrailerID", GetType(System.Guid), Nothing, System.Data.MappingType.Element)
      Me.m_dcTrailerID.AllowDBNull = True
      MyBase.Columns.Add(Me.m_dcTrailerID)
      Me.m_dcIsManuallyCreated = New DataColumn("IsManuallyCreated", GetType(System.Boolean), Nothing, System.Data.MappingType.Element)
      Me.m_dcIsManuallyCreated.AllowDBNull = True
      MyBase.Columns.Add(Me.m_dcIsManuallyCreated)
      Me.m_dcBagFC = New DataColumn("BagFC", GetType(System.Decimal), Nothing, System.Data.MappingType.Element)
      Me.m_dcBagFC.AllowDBNull = True
      MyBase.Columns.Add(Me.m_dcBagFC)
    End Sub

    ''' <summary>
    ''' The new row is detached: it carries the schema but appears in Rows only after AddBagRow(row)
    ''' or Rows.Add.
    ''' </summary>
    Public Function NewBagRow() As clsDrBag
      Return CType(Me.NewRow, clsDrBag)
    End Function

    ''' <summary>
    ''' DataTable calls this for every row it creates, which is why casts of rows to clsDrBag
    ''' throughout this file hold.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
      Return New clsDrBag(builder)
    End Function

    ''' <summary>
    ''' DataTable uses this type when it allocates row arrays, which lets the lookups DirectCast the
    ''' array returned by Select to clsDrBag().
    ''' </summary>
    Protected Overrides Function GetRowType() As System.Type
      Return GetType(clsDrBag)
    End Function

    ''' <summary>
    ''' BagRowChangedEvent is the backing delegate Visual Basic generates for the event; checking it
    ''' first avoids building the argument object when nothing is listening.
    ''' </summary>
    Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
      MyBase.OnRowChanged(e)
      If (Not (Me.BagRowChangedEvent) Is Nothing) Then
        RaiseEvent BagRowChanged(Me, New clsDtBagRowChangeEventArgs(CType(e.Row, clsDrBag), e.Action))
      End If
    End Sub

    Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
      MyBase.OnRowChanging(e)
      If (Not (Me.BagRowChangingEvent) Is Nothing) Then
        RaiseEvent BagRowChanging(Me, New clsDtBagRowChangeEventArgs(CType(e.Row, clsDrBag), e.Action))
      End If
    End Sub

    Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
      MyBase.OnRowDeleted(e)
      If (Not (Me.BagRowDeletedEvent) Is Nothing) Then
        RaiseEvent BagRowDeleted(Me, New clsDtBagRowChangeEventArgs(CType(e.Row, clsDrBag), e.Action))
      End If
    End Sub

    Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
      MyBase.OnRowDeleting(e)
      If (Not (Me.BagRowDeletingEvent) Is Nothing) Then
        RaiseEvent BagRowDeleting(Me, New clsDtBagRowChangeEventArgs(CType(e.Row, clsDrBag), e.Action))
      End If
    End Sub

    ''' <summary>
    ''' Rows.Remove deletes the row and accepts that change at once, so the deleting and deleted
    ''' events fire but no pending deletion is left in the table.
    ''' </summary>
    Public Sub RemoveBagRow(ByVal row As clsDrBag)
      Me.Rows.Remove(row)
    End Sub

    Public Delegate Sub BagRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtBagRowChangeEventArgs)
  End Class


  Partial Friend Class clsDrBag
    Inherits DataRow

    ''' <summary>
    ''' Typed reference to the owning table, captured once so each property can reach the cached
    ''' column objects.
    ''' </summary>
    Private m_dtBag As clsDtBag

    Friend Sub New(ByVal rb As DataRowBuilder)
      MyBase.New(rb)
      ' Table is already set by the builder, so the owning table is known at construction.
      Me.m_dtBag = CType(Me.Table, clsDtBag)
    End Sub

    Public Property BagGuid() As Guid
      Get
        ' A newly created row holds DBNull here until a Guid is assigned, and reading it before
        ' then throws an invalid cast.
        Return CType(Me(Me.m_dtBag.BagGuidColumn), Guid)
      End Get
      Set(ByVal Value As Guid)
        Me(Me.m_dtBag.BagGuidColumn) = Value
      End Set
    End Property

  End Class


  ''' <summary>
  ''' Returns the first row that Select yields for the combined filter, or Nothing when no row
  ''' matches. For ParamBagID("AB'1") plus ParamBagWeight(12.5), the filter is "BagID = 'AB''1' AND
  ''' BagWeight = 12.5". With no parameters the filter is empty, so Select returns every row and the
  ''' first row of the table comes back.
  ''' </summary>
  Friend Shared Function LookupDataRowFromTable(ByVal dtTable As clsDtBag, ByVal ParamArray aspParams() As SqlParameter) As clsDrBag
    Dim lstClauses As New List(Of String)
    Try
      ' Note that parameter names and table field names can contain spaces. Therefore double up any ' characters.
      ' Note that parameter names may contain a preceding @ but the field name will not. Therefore must
      ' strip off the preceding @ before comparing to the field name.
      For Each oParam As SqlParameter In aspParams
        ' Substring(1) removes exactly one leading character to get the column name, so a name
        ' without the @ would lose its first letter; it is rejected instead.
        If oParam.ParameterName.StartsWith("@") = False Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                         oParam.ParameterName)
        End If
        ' Strings are enclosed in single quotes, with embedded quotes doubled as the filter syntax
        ' requires; whether the match ignores case follows the table's CaseSensitive setting.
        If TypeOf (oParam.Value) Is String Then
          lstClauses.Add(oParam.ParameterName.Substring(1) & " = '" & _
                         CStr(oParam.Value).Replace("'", "''") & "'")
        ElseIf TypeOf (oParam.Value) Is Guid Then
          lstClauses.Add(oParam.ParameterName.Substring(1) & " = '" & _
                         DirectCast(oParam.Value, Guid).ToString & "'")
        ElseIf TypeOf (oParam.Value) Is Boolean Then
          ' Concatenating a Boolean produces "True" or "False", giving a clause such as
          ' "IsManuallyCreated = 'True'".
          lstClauses.Add(oParam.ParameterName.Substring(1) & " = '" & _
                         CBool(oParam.Value) & "'")
        ElseIf TypeOf (oParam.Value) Is Date Then
          ' The invariant culture fixes the date layout regardless of the current user's settings,
          ' and the value goes into the clause without quotes.
          lstClauses.Add(String.Format(Globalization.CultureInfo.InvariantCulture.DateTimeFormat, _
                         oParam.ParameterName.Substring(1) & " = {0}", oParam.Value))
        ElseIf IsNumeric(oParam.Value) Then
          ' Decimals and other numbers use the invariant period as the decimal separator, so
          ' ParamBagWeight(12.5) gives "BagWeight = 12.5" even under a comma-decimal culture.
          lstClauses.Add(String.Format(Globalization.CultureInfo.InvariantCulture.NumberFormat, _
                         oParam.ParameterName.Substring(1) & " = {0}", oParam.Value))
        Else
          ' Any other type ends up here, including DBNull.Value from a nullable Param helper given
          ' Nothing. This exception is itself caught below and wrapped a second time.
          Throw New ApplicationException("Cannot select by data type '" & oParam.Value.GetType.ToString & _
                                         "' on field [" & oParam.ParameterName.Substring(1) & "]")
        End If
      Next
      ' Each clause must be true for a row to match, because the clauses are joined with AND.
      Dim aryResults() As clsDrBag = DirectCast(dtTable.Select(String.Join(" AND ", lstClauses.ToArray)), clsDrBag())
      ' Select returns an empty array rather than Nothing when nothing matches; both cases give
      ' Nothing to the caller.
      If aryResults Is Nothing OrElse aryResults.Length = 0 Then Return Nothing
      Return aryResults(0)
    Catch ex As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDBBag.LookupDataRowFromTable: Error filtering data in table ""Bag"": " & _
                                     ex.Message, ex)
    End Try
  End Function


  ''' <summary>
  ''' Builds the same filter as LookupDataRowFromTable but copies every match into a new clsDtBag,
  ''' leaving the source table unchanged. An empty parameter list copies all rows.
  ''' </summary>
  Friend Shared Function LookupDataTableFromTable(ByVal dtTable As clsDtBag, ByVal ParamArray aspParams() As SqlParameter) As clsDtBag
    Dim lstClauses As New List(Of String)
    Try
      ' The result table is created before filtering and is discarded if any clause or the Select
      ' call throws.
      Dim dtNew As New clsDtBag
      ' Note that parameter names and table field names can contain spaces. Therefore double up any ' characters.
      ' Note that parameter names may contain a preceding @ but the field name will not. Therefore must
      ' strip off the preceding @ before comparing to the field name.
      For Each oParam As SqlParameter In aspParams
        If oParam.ParameterName.StartsWith("@") = False Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & _
                                         oParam.ParameterName)
        End If
        If TypeOf (oParam.Value) Is String Then
          lstClauses.Add(oParam.ParameterName.Substring(1) & " = '" & _
                         CStr(oParam.Value).Replace("'", "''") & "'")
        ElseIf TypeOf (oParam.Value) Is Guid Then
          lstClauses.Add(oParam.ParameterName.Substring(1) & " = '" & _
                         DirectCast(oParam.Value, Guid).ToString & "'")
        ElseIf TypeOf (oParam.Value) Is Boolean Then
          lstClauses.Add(oParam.ParameterName.Substring(1) & " = '" & _
                         CBool(oParam.Value) & "'")
        ElseIf TypeOf (oParam.Value) Is Date Then
          lstClauses.Add(String.Format(Globalization.CultureInfo.InvariantCulture.DateTimeFormat, _
                         oParam.ParameterName.Substring(1) & " = {0}", oParam.Value))
        ElseIf IsNumeric(oParam.Value) Then
          lstClauses.Add(String.Format(Globalization.CultureInfo.InvariantCulture.NumberFormat, _
                         oParam.ParameterName.Substring(1) & " = {0}", oParam.Value))
        Else
          Throw New ApplicationException("Cannot select by data type '" & oParam.Value.GetType.ToString & _
                                         "' on field [" & oParam.ParameterName.Substring(1) & "]")
        End If
      Next
      Dim aryResults() As clsDrBag = DirectCast(dtTable.Select(String.Join(" AND ", lstClauses.ToArray)), clsDrBag())
      If Not aryResults Is Nothing Then
        For Each drBagfound As clsDrBag In aryResults
          ' ImportRow copies current and original values and the row state, matching columns by
          ' name, which works because both tables get the same schema from InitClass.
          dtNew.ImportRow(drBagfound)
        Next
      End If
      Return dtNew
    Catch ex As Threading.ThreadAbortException
      Throw
    Catch ex As Exception
      Throw New ApplicationException("clsDBBag.LookupDataTableFromTable: Error filtering data in table ""Bag"": " & _
                                     ex.Message, ex)
    End Try
  End Function


  ''' <summary>
  ''' The @ prefix makes each parameter usable in SQL commands and also satisfies the lookups, which
  ''' strip one leading character to find the column.
  ''' </summary>
  Friend Shared Function ParamBagGuid(ByVal guidBagGuid As Guid) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@BagGuid"
      .SqlDbType = SqlDbType.UniqueIdentifier
      .Value = guidBagGuid
    End With
    Return oNewParam
  End Function

  ''' <summary>
  ''' A Nothing argument is stored as-is rather than converted to DBNull.
  ''' </summary>
  Friend Shared Function ParamBagID(ByVal strBagID As String) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@BagID"
      .SqlDbType = SqlDbType.NVarChar
      .Value = strBagID
    End With
    Return oNewParam
  End Function

  ''' <summary>
  ''' Wraps the text in % and brackets any % already in it, so SQL Server LIKE treats it literally:
  ''' "5%" becomes "%5[%]%". A Nothing argument throws on Replace. Passed to the table lookups, the
  ''' value is compared with =, so the wildcards there match only literally.
  ''' </summary>
  Friend Shared Function LikeParamBagID(ByVal strBagID As String) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@BagID"
      .SqlDbType = SqlDbType.NVarChar
      .Value = "%" & strBagID.Replace("%", "[%]") & "%"
    End With
    Return oNewParam
  End Function

  ''' <summary>
  ''' Nothing becomes DBNull.Value, while a value is stored boxed as a plain Guid; the other
  ''' nullable helpers below follow the same rule.
  ''' </summary>
  Friend Shared Function ParamSampleGuid(ByVal guidSampleGuid As Guid?) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@SampleGuid"
      .SqlDbType = SqlDbType.UniqueIdentifier
      If Not guidSampleGuid.HasValue Then
        .Value = DBNull.Value
      Else
        .Value = guidSampleGuid
      End If
    End With
    Return oNewParam
  End Function

  ''' <summary>
  ''' BagID and ProductCode are required columns, so these helpers take a plain string and do no
  ''' Nothing-to-DBNull conversion.
  ''' </summary>
  Friend Shared Function ParamProductCode(ByVal strProductCode As String) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@ProductCode"
      .SqlDbType = SqlDbType.NVarChar
      .Value = strProductCode
    End With
    Return oNewParam
  End Function

  Friend Shared Function LikeParamProductCode(ByVal strProductCode As String) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@ProductCode"
      .SqlDbType = SqlDbType.NVarChar
      .Value = "%" & strProductCode.Replace("%", "[%]") & "%"
    End With
    Return oNewParam
  End Function

  ''' <summary>
  ''' Takes a non-nullable Decimal because BagWeight rejects DBNull; in a lookup it goes through the
  ''' invariant numeric branch.
  ''' </summary>
  Friend Shared Function ParamBagWeight(ByVal decBagWeight As Decimal) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@BagWeight"
      .SqlDbType = SqlDbType.Decimal
      .Value = decBagWeight
    End With
    Return oNewParam
  End Function

  Friend Shared Function ParamLocationID(ByVal guidLocationID As Guid) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@LocationID"
      .SqlDbType = SqlDbType.UniqueIdentifier
      .Value = guidLocationID
    End With
    Return oNewParam
  End Function

  Friend Shared Function ParamLoadingDetailID(ByVal guidLoadingDetailID As Guid?) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@LoadingDetailID"
      .SqlDbType = SqlDbType.UniqueIdentifier
      If Not guidLoadingDetailID.HasValue Then
        .Value = DBNull.Value
      Else
        .Value = guidLoadingDetailID
      End If
    End With
    Return oNewParam
  End Function

  Friend Shared Function ParamTruckID(ByVal guidTruckID As Guid?) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@TruckID"
      .SqlDbType = SqlDbType.UniqueIdentifier
      If Not guidTruckID.HasValue Then
        .Value = DBNull.Value
      Else
        .Value = guidTruckID
      End If
    End With
    Return oNewParam
  End Function

  Friend Shared Function ParamOrderDetailID(ByVal guidOrderDetailID As Guid?) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@OrderDetailID"
      .SqlDbType = SqlDbType.UniqueIdentifier
      If Not guidOrderDetailID.HasValue Then
        .Value = DBNull.Value
      Else
        .Value = guidOrderDetailID
      End If
    End With
    Return oNewParam
  End Function

  Friend Shared Function ParamStatusID(ByVal guidStatusID As Guid?) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@StatusID"
      .SqlDbType = SqlDbType.UniqueIdentifier
      If Not guidStatusID.HasValue Then
        .Value = DBNull.Value
      Else
        .Value = guidStatusID
      End If
    End With
    Return oNewParam
  End Function

  ''' <summary>
  ''' Unlike the BagID and ProductCode helpers, a Nothing note is mapped to DBNull.Value, matching
  ''' the nullable BagNote column.
  ''' </summary>
  Friend Shared Function ParamBagNote(ByVal strBagNote As String) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@BagNote"
      .SqlDbType = SqlDbType.NVarChar
      If strBagNote Is Nothing Then
        .Value = DBNull.Value
      Else
        .Value = strBagNote
      End If
    End With
    Return oNewParam
  End Function

  ''' <summary>
  ''' Applies the same % wrapping as LikeParamBagID but, unlike ParamBagNote, does not map Nothing,
  ''' which throws on Replace.
  ''' </summary>
  Friend Shared Function LikeParamBagNote(ByVal strBagNote As String) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@BagNote"
      .SqlDbType = SqlDbType.NVarChar
      .Value = "%" & strBagNote.Replace("%", "[%]") & "%"
    End With
    Return oNewParam
  End Function

  Friend Shared Function ParamTrailerID(ByVal guidTrailerID As Guid?) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@TrailerID"
      .SqlDbType = SqlDbType.UniqueIdentifier
      If Not guidTrailerID.HasValue Then
        .Value = DBNull.Value
      Else
        .Value = guidTrailerID
      End If
    End With
    Return oNewParam
  End Function

  ''' <summary>
  ''' Maps to a SQL bit; in a lookup a value reaches the Boolean branch and becomes a quoted 'True'
  ''' or 'False'.
  ''' </summary>
  Friend Shared Function ParamIsManuallyCreated(ByVal blnIsManuallyCreated As Boolean?) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@IsManuallyCreated"
      .SqlDbType = SqlDbType.Bit
      If Not blnIsManuallyCreated.HasValue Then
        .Value = DBNull.Value
      Else
        .Value = blnIsManuallyCreated
      End If
    End With
    Return oNewParam
  End Function

  ''' <summary>
  ''' Only precision-free SqlDbType.Decimal is set, so SqlParameter infers precision and scale from
  ''' the value supplied.
  ''' </summary>
  Friend Shared Function ParamBagFC(ByVal decBagFC As Decimal?) As SqlParameter
    Dim oNewParam As New SqlParameter
    With oNewParam
      .ParameterName = "@BagFC"
      .SqlDbType = SqlDbType.Decimal
      If Not decBagFC.HasValue Then
        .Value = DBNull.Value
      Else
        .Value = decBagFC
      End If
    End With
    Return oNewParam
  End Function

End Class
