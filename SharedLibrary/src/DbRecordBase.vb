Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' Base of the record classes of this library. Each record maps one table row: a column is read
''' into, and saved from, the property of the same name that the record class itself declares.
''' </summary>
Public MustInherit Class DbRecordBase

    ' Standard SQL command timeout, as in the generated record classes.
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>True until the record is loaded or saved.</summary>
    Public ReadOnly Property IsNew As Boolean = True

    ''' <summary>Set by the properties written with SetValue when their value changes.</summary>
    Public ReadOnly Property IsDirty As Boolean

    Protected Sub SetValue(Of T)(ByRef tField As T, tValue As T)
        If Not Object.Equals(tField, tValue) Then
            tField = tValue
            _IsDirty = True
        End If
    End Sub

    Private Sub MarkSaved()
        _IsNew = False
        _IsDirty = False
    End Sub

    Private Shared Function ColumnProperties(tType As Type) As IEnumerable(Of PropertyInfo)
        Return tType.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).
            Where(Function(pi) pi.CanWrite AndAlso pi.GetIndexParameters().Length = 0)
    End Function

    Private Shared Function CreateCommand(strSql As String, scConnection As SqlConnection, stTransaction As SqlTransaction, aspParams As SqlParameter()) As SqlCommand
        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing Then scCommand.Parameters.AddRange(aspParams)
        Return scCommand
    End Function

    Private Shared Function ReadRecord(Of T As {DbRecordBase, New})(drReader As SqlDataReader) As T
        Dim tRecord As New T
        For intOrdinal As Integer = 0 To drReader.FieldCount - 1
            Dim piProperty = GetType(T).GetProperty(drReader.GetName(intOrdinal), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If piProperty Is Nothing OrElse Not piProperty.CanWrite OrElse drReader.IsDBNull(intOrdinal) Then Continue For
            Dim tTarget As Type = If(Nullable.GetUnderlyingType(piProperty.PropertyType), piProperty.PropertyType)
            Dim objValue As Object = drReader.GetValue(intOrdinal)
            piProperty.SetValue(tRecord, If(tTarget.IsInstanceOfType(objValue), objValue, Convert.ChangeType(objValue, tTarget, Globalization.CultureInfo.InvariantCulture)))
        Next
        tRecord.MarkSaved()
        Return tRecord
    End Function

    ''' <summary>Runs a SELECT and reads each row as a record.</summary>
    Protected Shared Async Function LoadListAsync(Of T As {DbRecordBase, New})(strSql As String, scConnection As SqlConnection, stTransaction As SqlTransaction, ParamArray aspParams As SqlParameter()) As Task(Of List(Of T))
        Dim lstResult As New List(Of T)
        Using scCommand = CreateCommand(strSql, scConnection, stTransaction, aspParams)
            Using drReader = Await scCommand.ExecuteReaderAsync()
                While Await drReader.ReadAsync()
                    lstResult.Add(ReadRecord(Of T)(drReader))
                End While
            End Using
        End Using
        Return lstResult
    End Function

    Protected Shared Function LoadList(Of T As {DbRecordBase, New})(strSql As String, scConnection As SqlConnection, stTransaction As SqlTransaction, ParamArray aspParams As SqlParameter()) As List(Of T)
        Dim lstResult As New List(Of T)
        Using scCommand = CreateCommand(strSql, scConnection, stTransaction, aspParams)
            Using drReader = scCommand.ExecuteReader()
                While drReader.Read()
                    lstResult.Add(ReadRecord(Of T)(drReader))
                End While
            End Using
        End Using
        Return lstResult
    End Function

    Protected Shared Async Function LoadOneAsync(Of T As {DbRecordBase, New})(strSql As String, scConnection As SqlConnection, stTransaction As SqlTransaction, ParamArray aspParams As SqlParameter()) As Task(Of T)
        Return (Await LoadListAsync(Of T)(strSql, scConnection, stTransaction, aspParams)).FirstOrDefault()
    End Function

    Protected Shared Function CreateParam(strName As String, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, If(objValue, DBNull.Value))
    End Function

    ''' <summary>
    ''' " AND (strCondition)" with its parameter added to lstParams when objValue is given, else an
    ''' empty text: a filter that a value of Nothing leaves out.
    ''' </summary>
    Protected Shared Function OptionalFilter(strCondition As String, strParam As String, objValue As Object, lstParams As List(Of SqlParameter)) As String
        If objValue Is Nothing Then Return String.Empty
        lstParams.Add(CreateParam(strParam, objValue))
        Return $" AND ({strCondition})"
    End Function

    ''' <summary>
    ''' Inserts a new record (reading back an identity key) or updates an existing one by its key.
    ''' </summary>
    Private Function CreateSave(strTable As String, strKey As String, blnIdentity As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim lstColumns = ColumnProperties(Me.GetType()).Where(Function(pi) Not (blnIdentity AndAlso pi.Name = strKey)).ToList()
        Dim strSql As String
        If IsNew Then
            strSql = $"INSERT INTO [{strTable}] ({String.Join(", ", lstColumns.Select(Function(pi) $"[{pi.Name}]"))}) VALUES ({String.Join(", ", lstColumns.Select(Function(pi) "@" & pi.Name))})" &
                If(blnIdentity, "; SELECT CAST(SCOPE_IDENTITY() AS int)", String.Empty)
        Else
            strSql = $"UPDATE [{strTable}] SET {String.Join(", ", lstColumns.Where(Function(pi) pi.Name <> strKey).Select(Function(pi) $"[{pi.Name}] = @{pi.Name}"))} WHERE [{strKey}] = @{strKey}"
            If blnIdentity Then lstColumns.Add(Me.GetType().GetProperty(strKey))
        End If
        Return CreateCommand(strSql, scConnection, stTransaction, lstColumns.Select(Function(pi) CreateParam("@" & pi.Name, pi.GetValue(Me))).ToArray())
    End Function

    Private Sub SetIdentity(strKey As String, objIdentity As Object)
        Dim piKey = Me.GetType().GetProperty(strKey)
        piKey.SetValue(Me, Convert.ChangeType(objIdentity, If(Nullable.GetUnderlyingType(piKey.PropertyType), piKey.PropertyType)))
    End Sub

    Protected Async Function SaveRecordAsync(strTable As String, strKey As String, blnIdentity As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim blnInsertIdentity As Boolean = IsNew AndAlso blnIdentity
        Using scCommand = CreateSave(strTable, strKey, blnIdentity, scConnection, stTransaction)
            If blnInsertIdentity Then
                SetIdentity(strKey, Await scCommand.ExecuteScalarAsync())
            Else
                Await scCommand.ExecuteNonQueryAsync()
            End If
        End Using
        MarkSaved()
    End Function

    Protected Sub SaveRecord(strTable As String, strKey As String, blnIdentity As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim blnInsertIdentity As Boolean = IsNew AndAlso blnIdentity
        Using scCommand = CreateSave(strTable, strKey, blnIdentity, scConnection, stTransaction)
            If blnInsertIdentity Then
                SetIdentity(strKey, scCommand.ExecuteScalar())
            Else
                scCommand.ExecuteNonQuery()
            End If
        End Using
        MarkSaved()
    End Sub

End Class
