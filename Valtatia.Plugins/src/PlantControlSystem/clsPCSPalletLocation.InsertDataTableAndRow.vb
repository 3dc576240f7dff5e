' Reads and writes the PalletLocation table over a caller-supplied SqlConnection, and defines a
' strongly typed DataTable and DataRow pair for holding its rows. One Insert overload lets the
' database assign the key and then reads it back with SELECT @@Identity on the same connection.
' The other writes an explicit key by switching IDENTITY_INSERT on and off inside one batch.
' GetPalletLocationDataTable fills a plain, untyped table with three columns, while
' clsDtPalletLocation builds four, adding a nullable label column. The typed table re-raises row
' notifications as typed events carrying clsDtPalletLocationRowChangeEventArgs, and each
' data-access method wraps failures in ApplicationException with the original as inner exception.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.Serialization

Namespace PlantControlSystem
Partial Friend NotInheritable Class clsPCSPalletLocation

	''' <summary>
	''' Runs two commands in sequence, the INSERT and then the identity query, and returns the key
	''' the database generated. A failure in either command surfaces as ApplicationException rather
	''' than as the -1 starting value.
	''' </summary>
	Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal strPalletLocationDescription As String, ByVal blnPalletLocationActive As Boolean) As Integer

		Dim insertedId As Integer = -1

		Try
    		Using cmdToExecute As SqlCommand = SqlCommandFactory.Create("INSERT INTO [PalletLocation] ([fldPalletLocationDescription], [fldPalletLocationActive]) VALUES (@fldPalletLocationDescription, @fldPalletLocationActive)", scConnection, Nothing)
				cmdToExecute.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strPalletLocationDescription
				cmdToExecute.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnPalletLocationActive

    			cmdToExecute.ExecuteNonQuery()
    		End Using

            ' @@Identity reports the last identity value generated in the connection's session, so
            ' it must run on the same connection and after the INSERT has completed.
            Using cmdToExecute As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ' ExecuteScalar returns Object, and Option Strict Off lets it convert implicitly
                ' to Integer, so an identity of 42 becomes 42. A value outside Integer range
                ' throws on conversion and is wrapped by the Catch below.
                insertedId = cmdToExecute.ExecuteScalar()
            End Using

    	Catch ex As Exception
        	' Prefixing the method and table name keeps the source identifiable, and passing ex
        	' keeps the original error and stack as InnerException.
        	Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
    	End Try

        Return insertedId
    End Function

	''' <summary>
	''' Inserts a row with a caller-chosen key, for example when reproducing rows whose IDs must
	''' stay the same. Nothing is returned because the key is already known.
	''' </summary>
	Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal intPalletLocationID As Integer, ByVal strPalletLocationDescription As String, ByVal blnPalletLocationActive As Boolean)

		Try
			' IDENTITY_INSERT must be ON for an explicit fldPalletLocationID to be accepted.
			' Switching it OFF in the same batch restores normal key generation for later inserts
			' on this session.
			Dim sqlQuery As String = "SET IDENTITY_INSERT [PalletLocation] ON;" & _
									  " INSERT INTO [PalletLocation] ([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive]) VALUES (@fldPalletLocationID, @fldPalletLocationDescription, @fldPalletLocationActive)" & _
									  " SET IDENTITY_INSERT [PalletLocation] OFF;"
			Using cmdToExecute As SqlCommand = SqlCommandFactory.Create(sqlQuery, scConnection, Nothing)
				' The Integer argument is sent as BigInt, matching the Long type of the typed
				' table's ID column.
				cmdToExecute.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt).Value = intPalletLocationID
				cmdToExecute.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strPalletLocationDescription
				cmdToExecute.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnPalletLocationActive

				cmdToExecute.ExecuteNonQuery()
			End Using

		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.Insert: Error inserting record to table ""PalletLocation"": " & ex.Message, ex)
		End Try

	End Sub

	''' <summary>
	''' Loads every PalletLocation row into a new untyped DataTable, with no filter. An empty table
	''' yields a DataTable with the three columns and zero rows; fldPalletLocationLabel is not
	''' selected.
	''' </summary>
	Friend Shared Function GetPalletLocationDataTable(ByVal scConnection As SqlConnection) As DataTable

		Dim dtReturn As DataTable

		Try

			Using cmdToExecute As SqlCommand = SqlCommandFactory.Create("SELECT [fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive] FROM [PalletLocation]", scConnection, Nothing)

				Using daAdapter As SqlDataAdapter = New SqlDataAdapter(cmdToExecute)
					' The table name matches the TableName the typed table sets, which helps when
					' merging or comparing the two.
					dtReturn = New DataTable("PalletLocation")
					daAdapter.Fill(dtReturn)
				End Using

			End Using

		Catch ex As Exception
			Throw New ApplicationException("clsPCSPalletLocation.GetPalletLocationDatatable: Error retrieving data from table ""PalletLocation"": " & ex.Message, ex)
		End Try

		Return dtReturn

	End Function

#Region " Datatable "

	''' <summary>
	''' Typed DataTable whose rows are clsDrPalletLocation, so callers get typed columns, rows and
	''' events instead of indexing by column name.
	''' </summary>
	Friend Class clsDtPalletLocation
		Inherits TypedTableBase(Of clsDrPalletLocation)


		''' <summary>
		''' Cached column references used by the typed row accessors. InitClass creates them for a
		''' fresh table, and InitVars re-binds them by name after cloning or deserialization.
		''' </summary>
		Private m_dcfldPalletLocationID As DataColumn
		Private m_dcfldPalletLocationDescription As DataColumn
		Private m_dcfldPalletLocationActive As DataColumn
        Private m_dcfldPalletLocationLabel As DataColumn

		''' <summary>
		''' BeginInit and EndInit bracket InitClass so the column set is built as one initialization
		''' step.
		''' </summary>
		Public Sub New()
			MyBase.New()
			Me.TableName = "PalletLocation"
			Me.BeginInit()
			Me.InitClass()
			Me.EndInit()
		End Sub

		''' <summary>
		''' Copies only table-level settings and creates no columns, so the column fields stay
		''' Nothing until InitVars runs against added columns. table.DataSet must not be Nothing,
		''' because each comparison reads it.
		''' </summary>
		Friend Sub New(ByVal table As DataTable)
			MyBase.New()
			Me.TableName = table.TableName
			If table.CaseSensitive <> table.DataSet.CaseSensitive Then
				Me.CaseSensitive = table.CaseSensitive
			End If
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
		''' Deserialization constructor: the base restores the columns from info, and InitVars then
		''' points the cached fields at them.
		''' </summary>
		Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			MyBase.New(info, context)
			Me.InitVars()
		End Sub

		Public ReadOnly Property fldPalletLocationIDColumn() As DataColumn
			Get
				Return m_dcfldPalletLocationID
			End Get
		End Property

		Public ReadOnly Property fldPalletLocationDescriptionColumn() As DataColumn
			Get
				Return m_dcfldPalletLocationDescription
			End Get
		End Property

		Public ReadOnly Property fldPalletLocationActiveColumn() As DataColumn
			Get
				Return m_dcfldPalletLocationActive
			End Get
		End Property

        Public ReadOnly Property fldPalletLocationLabelColumn() As DataColumn
            Get
                Return m_dcfldPalletLocationLabel
            End Get
        End Property

		Public ReadOnly Property Count() As Integer
			Get
				Return Me.Rows.Count
			End Get
		End Property

		''' <summary>
		''' The cast succeeds because NewRowFromBuilder makes every row in this table a
		''' clsDrPalletLocation.
		''' </summary>
		Public Default ReadOnly Property Item(ByVal index As Integer) As clsDrPalletLocation
			Get
				Return CType(Me.Rows(index), clsDrPalletLocation)
			End Get
		End Property

		Public Event PalletLocationRowChanging As PalletLocationRowChangeEventHandler

		Public Event PalletLocationRowChanged As PalletLocationRowChangeEventHandler

		Public Event PalletLocationRowDeleting As PalletLocationRowChangeEventHandler

		Public Event PalletLocationRowDeleted As PalletLocationRowChangeEventHandler

		Public Overloads Sub AddPalletLocationRow(ByVal row As clsDrPalletLocation)
			Me.Rows.Add(row)
		End Sub

        ''' <summary>
        ''' ItemArray assigns values by position, so the array order must match the column order
        ''' from InitClass: ID, Description, Active, then Label.
        ''' </summary>
        Public Overloads Function AddPalletLocationRow(ByVal fldPalletLocationID As Long, ByVal fldPalletLocationDescription As String, ByVal fldPalletLocationActive As Boolean, ByVal fldPalletLocationLabel As String) As clsDrPalletLocation
            Dim rowclsDrPalletLocation As clsDrPalletLocation = CType(Me.NewRow, clsDrPalletLocation)
            Dim columnValuesArray() As Object = New Object() {fldPalletLocationID, fldPalletLocationDescription, fldPalletLocationActive, fldPalletLocationLabel}
            rowclsDrPalletLocation.ItemArray = columnValuesArray
            Me.Rows.Add(rowclsDrPalletLocation)

            Return rowclsDrPalletLocation
        End Function

		''' <summary>
		''' After the base clone, InitVars re-binds the cached fields by name to the clone's own
		''' columns.
		''' </summary>
		Public Overrides Function Clone() As DataTable
			Dim cln As clsDtPalletLocation = CType(MyBase.Clone, clsDtPalletLocation)
			cln.InitVars()
			Return cln
		End Function

		''' <summary>
		''' The base class calls CreateInstance when it needs a new table of the same type, for
		''' example during Clone.
		''' </summary>
		Protected Overrides Function CreateInstance() As DataTable
			Return New clsDtPalletLocation
		End Function

		''' <summary>
		''' Looks each column up by name. A column that is absent leaves its field Nothing, and the
		''' row accessors that use that field then fail.
		''' </summary>
		Friend Sub InitVars()
			m_dcfldPalletLocationID = MyBase.Columns("fldPalletLocationID")
			m_dcfldPalletLocationDescription = MyBase.Columns("fldPalletLocationDescription")
			m_dcfldPalletLocationActive = MyBase.Columns("fldPalletLocationActive")
            m_dcfldPalletLocationLabel = MyBase.Columns("fldPalletLocationLabel")
        End Sub

		''' <summary>
		''' Creates the ID, Description and Active columns as required and the Label column as
		''' nullable. This is the only place all four columns are defined.
		''' </summary>
		Private Sub InitClass()
            m_dcfldPalletLocationID = New DataColumn("fldPalletLocationID", GetType(Long), Nothing, System.Data.MappingType.Element)
            m_dcfldPalletLocationID.AllowDBNull = False
            MyBase.Columns.Add(m_dcfldPalletLocationID)

			m_dcfldPalletLocationDescription = New DataColumn("fldPalletLocationDescription", GetType(String), Nothing, System.Data.MappingType.Element)
			m_dcfldPalletLocationDescription.AllowDBNull = False
			MyBase.Columns.Add(m_dcfldPalletLocationDescription)

			m_dcfldPalletLocationActive = New DataColumn("fldPalletLocationActive", GetType(Boolean), Nothing, System.Data.MappingType.Element)
			m_dcfldPalletLocationActive.AllowDBNull = False
			MyBase.Columns.Add(m_dcfldPalletLocationActive)

            m_dcfldPalletLocationLabel = New DataColumn("fldPalletLocationLabel", GetType(String), Nothing, System.Data.MappingType.Element)
            m_dcfldPalletLocationLabel.AllowDBNull = True
            MyBase.Columns.Add(m_dcfldPalletLocationLabel)
        End Sub

		Public Function NewPalletLocationRow() As clsDrPalletLocation
			Return CType(Me.NewRow, clsDrPalletLocation)
		End Function

		''' <summary>
		''' Overriding this makes NewRow, and therefore NewPalletLocationRow and
		''' AddPalletLocationRow, produce clsDrPalletLocation instances.
		''' </summary>
		Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
			Return New clsDrPalletLocation(builder)
		End Function

		Protected Overrides Function GetRowType() As System.Type
			Return GetType(clsDrPalletLocation)
		End Function

		''' <summary>
		''' The base handler runs first, then the typed event fires with the same row and action.
		''' RaiseEvent does nothing when no handler is attached.
		''' </summary>
		Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanged(e)
			RaiseEvent PalletLocationRowChanged(Me, New clsDtPalletLocationRowChangeEventArgs(CType(e.Row, clsDrPalletLocation), e.Action))
		End Sub

		Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowChanging(e)
			RaiseEvent PalletLocationRowChanging(Me, New clsDtPalletLocationRowChangeEventArgs(CType(e.Row, clsDrPalletLocation), e.Action))
		End Sub

		Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleted(e)
			RaiseEvent PalletLocationRowDeleted(Me, New clsDtPalletLocationRowChangeEventArgs(CType(e.Row, clsDrPalletLocation), e.Action))
		End Sub

		Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
			MyBase.OnRowDeleting(e)
			RaiseEvent PalletLocationRowDeleting(Me, New clsDtPalletLocationRowChangeEventArgs(CType(e.Row, clsDrPalletLocation), e.Action))
		End Sub

		Public Sub RemovePalletLocationRow(ByVal row As clsDrPalletLocation)
			Me.Rows.Remove(row)
		End Sub

		Public Delegate Sub PalletLocationRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtPalletLocationRowChangeEventArgs)

	End Class

	''' <summary>
	''' Typed row exposing each column as a property. It reaches the column objects through the
	''' owning table's cached fields.
	''' </summary>
	Friend Class clsDrPalletLocation
		Inherits DataRow

		Private m_dtPalletLocation As clsDtPalletLocation

		Friend Sub New(ByVal rb As DataRowBuilder)
			MyBase.New(rb)
			' The row keeps its owning table so every accessor can use that table's column fields.
			Me.m_dtPalletLocation = CType(Me.Table, clsDtPalletLocation)
		End Sub

        Public Property fldPalletLocationID() As Long
			Get
				' The ID column disallows nulls, so CLng expects a stored value. A DBNull here
				' would throw InvalidCastException, which this getter does not translate.
				Return CLng(Me(Me.m_dtPalletLocation.fldPalletLocationIDColumn))
			End Get
            Set(value As Long)
                Me(Me.m_dtPalletLocation.fldPalletLocationIDColumn) = value
            End Set
		End Property

		Public Property fldPalletLocationDescription() As String
			Get
				Return CStr(Me(Me.m_dtPalletLocation.fldPalletLocationDescriptionColumn))
			End Get
            Set(value As String)
                Me(Me.m_dtPalletLocation.fldPalletLocationDescriptionColumn) = value
            End Set
		End Property

		Public Property fldPalletLocationActive() As Boolean
			Get
				Return CBool(Me(Me.m_dtPalletLocation.fldPalletLocationActiveColumn))
			End Get
            Set(value As Boolean)
                Me(Me.m_dtPalletLocation.fldPalletLocationActiveColumn) = value
            End Set
		End Property

        ''' <summary>
        ''' Label is the only nullable column. Reading DBNull makes CStr throw InvalidCastException,
        ''' which the getter rethrows as StrongTypingException, so callers should check
        ''' IsfldPalletLocationLabelNull before reading.
        ''' </summary>
        Public Property fldPalletLocationLabel() As String
            Get
                Try
                    Return CStr(Me(Me.m_dtPalletLocation.fldPalletLocationLabelColumn))
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'fldPalletLocationLabel' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.m_dtPalletLocation.fldPalletLocationLabelColumn) = value
            End Set
        End Property

        Public Function IsfldPalletLocationLabelNull() As Boolean
            Return Me.IsNull(Me.m_dtPalletLocation.fldPalletLocationLabelColumn)
        End Function

        Public Sub SetfldPalletLocationLabelNull()
            ' Writing System.Convert.DBNull stores a database null, which is what
            ' IsfldPalletLocationLabelNull tests for.
            Me(Me.m_dtPalletLocation.fldPalletLocationLabelColumn) = System.Convert.DBNull
        End Sub
    End Class

	''' <summary>
	''' Carries the typed row and its DataRowAction to handlers of the four typed row events of
	''' clsDtPalletLocation.
	''' </summary>
	Friend Class clsDtPalletLocationRowChangeEventArgs
		Inherits EventArgs

		Private eventRow As clsDrPalletLocation
		Private eventAction As DataRowAction

		Public Sub New(ByVal row As clsDrPalletLocation, ByVal action As DataRowAction)
			MyBase.New()
			Me.eventRow = row
			Me.eventAction = action
		End Sub

		Public ReadOnly Property Row() As clsDrPalletLocation
			Get
				Return Me.eventRow
			End Get
		End Property

		Public ReadOnly Property Action() As DataRowAction
			Get
				Return Me.eventAction
			End Get
		End Property
	End Class

#End Region

End Class
End Namespace
