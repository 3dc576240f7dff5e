' Defines a typed DataRow for bag records and an EventArgs that carries one such row together with
' its DataRowAction. Each property reads or writes one column of the row, and it finds the
' DataColumn through m_dtBag, so that field must point at the owning table before any accessor is
' used. Nullable columns come with an Is...Null test and a Set...Null writer. Their getters turn
' the cast failure on DBNull into a StrongTypingException, so callers should test Is...Null before
' reading. BagID, ProductCode and BagWeight have no such pair, and LocationID returns Nothing
' instead of throwing.
Imports Valtatia.Utilities
Imports Valtatia.Logging
Imports System.Data.SqlClient

Partial Public Class clsBag

#Region "Datatable Embedded class"

    Partial Friend Class clsDrBag
        Inherits DataRow

        ''' <summary>
        ''' Treated as a required column: it has no null helpers and no Try block, so reading a
        ''' DBNull here raises the InvalidCastException from CType unwrapped.
        ''' </summary>
        Public Property BagID() As String
            Get
                Return CType(Me(Me.m_dtBag.BagIDColumn), String)
            End Get
            Set(value As String)
                Me(Me.m_dtBag.BagIDColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Reading this while IsSampleGuidNull is True throws a StrongTypingException, with the
        ''' original InvalidCastException as its inner exception.
        ''' </summary>
        Public Property SampleGuid() As Guid
            Get
                Try
                    Return CType(Me(Me.m_dtBag.SampleGuidColumn), Guid)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'SampleGuid' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Guid)
                Me(Me.m_dtBag.SampleGuidColumn) = value
            End Set
        End Property

        Public Function IsSampleGuidNull() As Boolean
            Return Me.IsNull(Me.m_dtBag.SampleGuidColumn)
        End Function

        ''' <summary>
        ''' Stores DBNull.Value because DataRow marks an absent value that way. After this call,
        ''' IsSampleGuidNull returns True and the getter throws.
        ''' </summary>
        Public Sub SetSampleGuidNull()
            Me(Me.m_dtBag.SampleGuidColumn) = DBNull.Value
        End Sub

        ''' <summary>
        ''' Like BagID, this has no null helpers, so a DBNull value surfaces as the raw cast error.
        ''' </summary>
        Public Property ProductCode() As String
            Get
                Return CType(Me(Me.m_dtBag.ProductCodeColumn), String)
            End Get
            Set(value As String)
                Me(Me.m_dtBag.ProductCodeColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' A Decimal column with no Is/Set null pair. A DBNull value makes the getter throw
        ''' InvalidCastException directly.
        ''' </summary>
        Public Property BagWeight() As Decimal
            Get
                Return CType(Me(Me.m_dtBag.BagWeightColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.m_dtBag.BagWeightColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' The only Guid accessor that tolerates DBNull. The getter returns Nothing, which for a
        ''' Guid is its default value, so a NULL column and a stored default Guid read back the
        ''' same. There is no IsLocationIDNull, and the setter always writes a real Guid.
        ''' </summary>
        Public Property LocationID() As Guid
            Get
                Dim val = Me(Me.m_dtBag.LocationIDColumn)
                ' Checks both Nothing and DBNull before the CType, so the cast below only ever
                ' sees a stored value.
                If val Is Nothing OrElse IsDBNull(val) Then Return Nothing
                Return CType(val, Guid)
            End Get
            Set(value As Guid)
                Me(Me.m_dtBag.LocationIDColumn) = value
            End Set
        End Property

        ''' <summary>
        ''' Follows the SampleGuid pattern: call IsLoadingDetailIDNull first, or a NULL column
        ''' throws StrongTypingException.
        ''' </summary>
        Public Property LoadingDetailID() As Guid
            Get
                Try
                    Return CType(Me(Me.m_dtBag.LoadingDetailIDColumn), Guid)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'LoadingDetailID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Guid)
                Me(Me.m_dtBag.LoadingDetailIDColumn) = value
            End Set
        End Property

        Public Function IsLoadingDetailIDNull() As Boolean
            Return Me.IsNull(Me.m_dtBag.LoadingDetailIDColumn)
        End Function

        ''' <summary>
        ''' Writing DBNull here, as with the other Set...Null methods, is the only way these
        ''' accessors clear the column, because the Guid setter cannot take a null.
        ''' </summary>
        Public Sub SetLoadingDetailIDNull()
            Me(Me.m_dtBag.LoadingDetailIDColumn) = DBNull.Value
        End Sub

        Public Property TruckID() As Guid
            Get
                Try
                    Return CType(Me(Me.m_dtBag.TruckIDColumn), Guid)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'TruckID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Guid)
                Me(Me.m_dtBag.TruckIDColumn) = value
            End Set
        End Property

        Public Function IsTruckIDNull() As Boolean
            Return Me.IsNull(Me.m_dtBag.TruckIDColumn)
        End Function

        Public Sub SetTruckIDNull()
            Me(Me.m_dtBag.TruckIDColumn) = DBNull.Value
        End Sub

        Public Property OrderDetailID() As Guid
            Get
                Try
                    Return CType(Me(Me.m_dtBag.OrderDetailIDColumn), Guid)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderDetailID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Guid)
                Me(Me.m_dtBag.OrderDetailIDColumn) = value
            End Set
        End Property

        Public Function IsOrderDetailIDNull() As Boolean
            Return Me.IsNull(Me.m_dtBag.OrderDetailIDColumn)
        End Function

        Public Sub SetOrderDetailIDNull()
            Me(Me.m_dtBag.OrderDetailIDColumn) = DBNull.Value
        End Sub

        ''' <summary>
        ''' A NULL status throws on read, so code that loads rows without a status must check
        ''' IsStatusIDNull first.
        ''' </summary>
        Public Property StatusID() As Guid
            Get
                Try
                    Return CType(Me(Me.m_dtBag.StatusIDColumn), Guid)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'StatusID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Guid)
                Me(Me.m_dtBag.StatusIDColumn) = value
            End Set
        End Property

        Public Function IsStatusIDNull() As Boolean
            Return Me.IsNull(Me.m_dtBag.StatusIDColumn)
        End Function

        Public Sub SetStatusIDNull()
            Me(Me.m_dtBag.StatusIDColumn) = DBNull.Value
        End Sub

        ''' <summary>
        ''' A String column that is still guarded. Unlike BagID, reading a DBNull here throws
        ''' StrongTypingException, and callers wanting an empty note must test IsBagNoteNull.
        ''' </summary>
        Public Property BagNote() As String
            Get
                Try
                    Return CType(Me(Me.m_dtBag.BagNoteColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'BagNote' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As String)
                Me(Me.m_dtBag.BagNoteColumn) = value
            End Set
        End Property

        Public Function IsBagNoteNull() As Boolean
            Return Me.IsNull(Me.m_dtBag.BagNoteColumn)
        End Function

        Public Sub SetBagNoteNull()
            Me(Me.m_dtBag.BagNoteColumn) = DBNull.Value
        End Sub

        Public Property TrailerID() As Guid
            Get
                Try
                    Return CType(Me(Me.m_dtBag.TrailerIDColumn), Guid)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'TrailerID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Guid)
                Me(Me.m_dtBag.TrailerIDColumn) = value
            End Set
        End Property

        Public Function IsTrailerIDNull() As Boolean
            Return Me.IsNull(Me.m_dtBag.TrailerIDColumn)
        End Function

        Public Sub SetTrailerIDNull()
            Me(Me.m_dtBag.TrailerIDColumn) = DBNull.Value
        End Sub

        ''' <summary>
        ''' NULL is kept separate from False. The getter throws on NULL instead of reading it as
        ''' False, so check IsIsManuallyCreatedNull when the flag may be unset.
        ''' </summary>
        Public Property IsManuallyCreated() As Boolean
            Get
                Try
                    Return CType(Me(Me.m_dtBag.IsManuallyCreatedColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'IsManuallyCreated' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Boolean)
                Me(Me.m_dtBag.IsManuallyCreatedColumn) = value
            End Set
        End Property

        Public Function IsIsManuallyCreatedNull() As Boolean
            Return Me.IsNull(Me.m_dtBag.IsManuallyCreatedColumn)
        End Function

        Public Sub SetIsManuallyCreatedNull()
            Me(Me.m_dtBag.IsManuallyCreatedColumn) = DBNull.Value
        End Sub

        ''' <summary>
        ''' A nullable Decimal, unlike BagWeight. Reading it when IsBagFCNull is True throws
        ''' StrongTypingException.
        ''' </summary>
        Public Property BagFC() As Decimal
            Get
                Try
                    Return CType(Me(Me.m_dtBag.BagFCColumn), Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'BagFC' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(value As Decimal)
                Me(Me.m_dtBag.BagFCColumn) = value
            End Set
        End Property

        Public Function IsBagFCNull() As Boolean
            Return Me.IsNull(Me.m_dtBag.BagFCColumn)
        End Function

        ''' <summary>
        ''' After this call, BagFC throws on read until a Decimal is assigned again.
        ''' </summary>
        Public Sub SetBagFCNull()
            Me(Me.m_dtBag.BagFCColumn) = DBNull.Value
        End Sub
    End Class

#End Region

#Region "DtBag Change Event Arg Class"

    ''' <summary>
    ''' Carries row-change notifications. The row and action are fixed in the constructor and
    ''' exposed read-only, so a handler cannot swap them for later handlers.
    ''' </summary>
    Friend Class clsDtBagRowChangeEventArgs
        Inherits EventArgs

        Private eventRow As clsDrBag
        Private eventAction As DataRowAction

        ''' <summary>
        ''' Neither argument is checked, so a Nothing row is stored as given and returned by Row.
        ''' </summary>
        Public Sub New(row As clsDrBag, action As DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        Public ReadOnly Property Row() As clsDrBag
            Get
                Return Me.eventRow
            End Get
        End Property

        ''' <summary>
        ''' Tells the handler what happened to the row, such as Add, Change or Delete, so one
        ''' handler can branch on the kind of change.
        ''' </summary>
        Public ReadOnly Property Action() As DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

#End Region

End Class
