' Copies product price exceptions from the local SMS database to a remote one, as a scheduled task
' with the remote connection string as its parameter. RunTaskAsync opens both connections and
' hands them to PerformSyncAsync. Lookups loads products, companies and exceptions from both sides
' into memory and matches product IDs by PLU code and company IDs by company code. The sync then
' marks remote rows as new, changed or orphaned. ProductExceptionCommands writes those changes to
' the remote database with three reusable parameterised statements.
Imports System.Data.SqlClient
Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts


''' <summary>
''' Copies price exceptions from the local SMS database to a remote SMS database.
''' </summary>
<ScheduledTask2("SyncProductExceptions", "Copies price exceptions from the local SMS database to a remote SMS database.", False)>
<ScheduledTask2Param("Task Parameters", "RemoteConnectionString", GetType(String), True, "The connection string of the remote SMS database.")>
Public Class SyncProductExceptions
    Implements IScheduledTask2


    ''' <summary>
    ''' Called when the task is scheduled to run.
    ''' </summary>
    ''' <param name="dTriggerTimestamp">The time for which the task was scheduled to run.</param>
    ''' <param name="dicParameters">Arbitrary key/value parameters set by the configuration.</param>
    ''' <param name="pspServiceProvider">Access to core services and also, when running inside PCS, the plugin context.</param>
    ''' <remarks>This method is only called when no other instance of this task is running.</remarks>
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        ' PluginServices supplies the local SMS connection string; the remote one comes only from
        ' the task parameters.
        Dim psServices As New PluginServices(pspServiceProvider)

        ' Connect to the local SMS database.
        Using scLocalConnection As New SqlConnection(psServices.DatabaseService.SmsConnectionString)
            ' The local connection is opened first. If the remote open or the sync throws, the
            ' outer Using still disposes it.
            scLocalConnection.Open()

            ' The remote SMS database connection string is a task parameter. So it can be configured in the UI rather than hardcoded here.
            ' So if running manually in VS for debug purposes, be sure to set the parameters of the scheduled task to include "RemoteConnectionString".
            ' Connect to the remote SMS database.
            Using scRemoteConnection As New SqlConnection(dicParameters("RemoteConnectionString"))
                ' Indexing dicParameters with a key that is not configured throws
                ' KeyNotFoundException before any data is read. The connection string is passed to
                ' SqlConnection unchanged.
                scRemoteConnection.Open()

                ' Perform the sync.
                Await PerformSyncAsync(scLocalConnection, scRemoteConnection)

                ' The explicit Close calls only end the connections a little earlier. The Using
                ' blocks still dispose both connections if an exception escapes.
                scRemoteConnection.Close()
            End Using

            ' Both connections stay open for the whole sync because PerformSyncAsync and the
            ' command objects borrow them without owning them.
            scLocalConnection.Close()
        End Using
    End Function


    ''' <summary>
    ''' Performs the price exception sync from local to remote.
    ''' </summary>
    ''' <param name="scLocalConnection">The connection to the source database (SMS).</param>
    ''' <param name="scRemoteConnection">The connection to the target database (SMS).</param>
    Private Async Function PerformSyncAsync(scLocalConnection As SqlConnection, scRemoteConnection As SqlConnection) As Task
        ' Compile a list local ProductIDs which there is no mapping for on the remote DB.
        Dim lstLocalProductsWithoutRemote As New List(Of Long)

        ' Compile a list of local CompanyIDs which there is no mapping for on the remote DB.
        Dim lstLocalCompaniesWithoutRemote As New List(Of Long)

        ' Compile a list of remote ProductIDs which there is no mapping for on the local DB.
        Dim lstRemoteProductsWithoutLocal As New List(Of Long)

        ' Compile a list of remote CompanyIDs which there is no mapping for on the local DB.
        Dim lstRemoteCompaniesWithoutLocal As New List(Of Long)

        ' Compile a list of remote price exceptions where there is no local price exception to match it. These are to be deleted.
        Dim lstRemoteExceptionsWithoutLocal As New List(Of ProductException)

        ' Load the lookups.
        Dim lkLookups As Lookups = Await Lookups.LoadAsync(scLocalConnection, scRemoteConnection)

        ' Cycle through the local price exceptions. Translate to the remote align for the matching price excepiton on the remote DB,
        ' if it exists and if the local mapped company and product both exist on the remote DB.
        For Each peLocalException As ProductException In lkLookups.LocalExceptions
            ' Debug traces are written only for one fixed ProductID/CompanyID pair. Every other
            ' exception runs through the same logic without this logging.
            If peLocalException.ProductID = 11574 AndAlso peLocalException.CompanyID = 3623 Then
                Log.LogDebug($"Local product exception {peLocalException.ProductID},{peLocalException.CompanyID} found")
            End If

            ' Translate local ProductID to remote ProductID.
            Dim lngRemoteProductID As Long? = lkLookups.ConvertLocalProductIDToRemote(peLocalException.ProductID)
            ' A product with no remote match by PLU code is skipped, and so are all of its
            ' exceptions. No remote row is created for it.
            If Not lngRemoteProductID.HasValue Then
                ' No remote mapping: add to ignore list.
                If Not lstLocalProductsWithoutRemote.Contains(peLocalException.ProductID) Then
                    ' The Contains check keeps each ID once in the list. That makes each missing
                    ' product warn only once, and the final log count is the number of distinct
                    ' missing IDs.
                    lstLocalProductsWithoutRemote.Add(peLocalException.ProductID)

                    Log.LogWarning($"Local ProductID {peLocalException.ProductID} was not found on the remote system. This product will be ignored for price exception sync.")
                End If
            Else
                ' Translate local CompanyID to remote CompanyID.
                Dim lngRemoteCompanyID As Long? = lkLookups.ConvertLocalCompanyIDToRemote(peLocalException.CompanyID)
                ' The company is translated only after the product has mapped. An exception whose
                ' product and company are both missing counts toward the product list only.
                If Not lngRemoteCompanyID.HasValue Then
                    ' No remote mapping: add to ignore list.
                    If Not lstLocalCompaniesWithoutRemote.Contains(peLocalException.CompanyID) Then
                        lstLocalCompaniesWithoutRemote.Add(peLocalException.CompanyID)

                        Log.LogWarning($"Local CompanyID {peLocalException.CompanyID} was not found on the remote system. This company will be ignored for price exception sync.")
                    End If
                Else
                    ' Find the remote price exception which matches the local one.
                    Dim peRemoteException As ProductException = lkLookups.GetRemoteException(lngRemoteProductID.Value, lngRemoteCompanyID.Value)
                    ' The lookup key is the translated remote pair. For example, local (10, 5)
                    ' translated to remote (70, 9) is found only if the remote database already
                    ' holds a row for (70, 9).
                    If peRemoteException IsNot Nothing Then
                        ' The remote price exception does exist; update it;
                        If peLocalException.ProductID = 11574 AndAlso peLocalException.CompanyID = 3623 Then
                            Log.LogDebug($"Remote product exception {peRemoteException.ProductID},{peRemoteException.CompanyID} found")
                        End If
                        ' CopyTo goes through the property setters, so the remote object is
                        ' flagged dirty only if at least one value differs. Identical rows are
                        ' later counted as unchanged and are not written.
                        peLocalException.CopyTo(peRemoteException)
                    Else
                        ' The remote price exception does not exist; the local one needs to be added there.
                        If peLocalException.ProductID = 11574 AndAlso peLocalException.CompanyID = 3623 Then
                            Log.LogDebug("Remote product exception NOT found")
                        End If

                        ' The clone gets the remote IDs and the flag IsNew = True, which later
                        ' routes it to INSERT. The local object stays unchanged.
                        peRemoteException = peLocalException.CloneWithNewIDs(lngRemoteProductID.Value, lngRemoteCompanyID.Value)
                        ' Adding to both the list and the dictionary keeps them in step. The
                        ' remote-to-local pass below then sees this new row, maps it back to the
                        ' local exception it came from, and so does not schedule it for deletion.
                        lkLookups.AddRemoteException(peRemoteException)
                    End If
                End If
            End If
        Next
        ' Next up, to map the remote price exceptions back to the local DB so that we can tell if there are any remote price exceptions which have no match on the local DB,
        ' and if there are, we can delete them from the remote DB.
        For Each peRemoteException As ProductException In lkLookups.RemoteExceptions
            ' Translate remote ProductID to local ProductID.
            Dim lngLocalProductID As Long? = lkLookups.ConvertRemoteProductIDToLocal(peRemoteException.ProductID)
            ' A remote exception whose product has no local match is left alone. It is neither
            ' updated nor deleted, only reported.
            If Not lngLocalProductID.HasValue Then
                ' No local mapping: add to ignore list.
                If Not lstRemoteProductsWithoutLocal.Contains(peRemoteException.ProductID) Then
                    lstRemoteProductsWithoutLocal.Add(peRemoteException.ProductID)

                    Log.LogWarning($"Remote ProductID {peRemoteException.ProductID} was not found on the local system. This product will be ignored for price exception sync.")
                End If
            Else
                ' Translate remote CompanyID to local CompanyID.
                Dim lngLocalCompanyID As Long? = lkLookups.ConvertRemoteCompanyIDToLocal(peRemoteException.CompanyID)
                ' As with products, a remote company with no local match keeps its exceptions
                ' untouched on the remote database.
                If Not lngLocalCompanyID.HasValue Then
                    ' No local mapping: add to ignore list.
                    If Not lstRemoteCompaniesWithoutLocal.Contains(peRemoteException.CompanyID) Then
                        lstRemoteCompaniesWithoutLocal.Add(peRemoteException.CompanyID)

                        Log.LogWarning($"Remote CompanyID {peRemoteException.CompanyID} was not found on the local system. This company will be ignored for price exception sync.")
                    End If
                Else
                    ' Find the local price exception which matches the remote one.
                    Dim peLocalException As ProductException = lkLookups.GetLocalException(lngLocalProductID.Value, lngLocalCompanyID.Value)
                    ' A remote row is marked for deletion only when both of its IDs translate back
                    ' to local IDs and no local exception exists for that pair. Rows that cannot
                    ' be translated are never deleted.
                    If peLocalException Is Nothing Then
                        ' The local price exception does not exist; the remote one needs to be removed there.
                        lstRemoteExceptionsWithoutLocal.Add(peRemoteException)
                    End If
                End If
            End If
        Next

        ' Remote from the remote price exceptions list the ones which need to be deleted from the remote database.
        Dim peRemoteException_ As ProductException
        ' Removing is done in a separate loop because changing RemoteExceptions inside the For
        ' Each above would invalidate that enumeration.
        For Each peRemoteException_ In lstRemoteExceptionsWithoutLocal

            ' List.Remove matches by reference, since ProductException does not override Equals.
            ' This takes out exactly the objects collected above, so the write loop does not count
            ' them as unchanged.
            lkLookups.RemoteExceptions.Remove(peRemoteException_)
        Next

        ' Execute our three commands.
        Using scCommands As New ProductExceptionCommands(scRemoteConnection)
            ' These counters feed only the summary log line. Every row in RemoteExceptions lands
            ' in exactly one of insert, update or no change.
            Dim intInsert As Integer = 0
            Dim intUpdate As Integer = 0
            Dim intDelete As Integer = 0
            Dim intNoChange As Integer = 0

            ' Cycle through each remote price exception.
            For Each peRemoteException_ In lkLookups.RemoteExceptions
                ' IsNew is checked before IsDirty. Cloned rows are new and never dirty, while
                ' loaded rows are never new, so each row takes exactly one branch.
                If peRemoteException_.IsNew Then
                    ' The remote price exception is new; perform the INSERT.
                    Await scCommands.InsertAsync(peRemoteException_)
                    intInsert += 1
                ElseIf peRemoteException_.IsDirty Then
                    ' The remote price was updated; perform the UPDATE.
                    Await scCommands.UpdateAsync(peRemoteException_)
                    intUpdate += 1
                Else
                    ' Loaded remote rows that CopyTo never touched, or where every copied value
                    ' already matched, end up here.
                    intNoChange += 1
                End If
            Next

            ' Cycle through each remote price exception which needs to be deleted.
            For Each peRemoteException_ In lstRemoteExceptionsWithoutLocal
                ' The remote price exception has no local match; perform the DELETE.
                Await scCommands.DeleteAsync(peRemoteException_)
                ' Deletes run after all inserts and updates, all through the same command object
                ' on the remote connection, with no wrapping transaction. A failure part-way
                ' leaves the earlier statements applied.
                intDelete += 1
            Next

            ' Done!
            Log.LogInfo($"Product price exceptions synced. {intInsert} created, {intUpdate} updated, {intDelete} deleted, {intNoChange} unchanged, {lstLocalProductsWithoutRemote.Count} remote products not found, {lstLocalCompaniesWithoutRemote.Count} remote companies not found, {lstRemoteProductsWithoutLocal.Count} local products not found, {lstRemoteCompaniesWithoutLocal.Count} local companies not found.")
        End Using
    End Function


#Region "Lookups class"


    ''' <summary>
    ''' Helper class to hold lookup data for the SMS databases.
    ''' </summary>
    Private Class Lookups
        ''' <summary>
        ''' The constructor is private, so only LoadAsync builds instances and every field is filled
        ''' from one complete load of both databases.
        ''' </summary>
        Private Sub New(lstLocalProducts As List(Of Product), lstRemoteProducts As List(Of Product), lstLocalCompanies As List(Of Company), lstRemoteCompanies As List(Of Company), lstLocalExceptions As List(Of ProductException), lstRemoteExceptions As List(Of ProductException), dicMapProductIDLocalToRemote As Dictionary(Of Long, Long), dicMapProductIDRemoteToLocal As Dictionary(Of Long, Long), dicMapCompanyIDLocalToRemote As Dictionary(Of Long, Long), dicMapCompanyIDRemoteToLocal As Dictionary(Of Long, Long), dicLocalExceptionsLookup As Dictionary(Of Tuple(Of Long, Long), ProductException), dicRemoteExceptionsLookup As Dictionary(Of Tuple(Of Long, Long), ProductException))
            _LocalProducts = lstLocalProducts
            _RemoteProducts = lstRemoteProducts
            _LocalCompanies = lstLocalCompanies
            _RemoteCompanies = lstRemoteCompanies
            _LocalExceptions = lstLocalExceptions
            _RemoteExceptions = lstRemoteExceptions
            _MapProductIDLocalToRemote = dicMapProductIDLocalToRemote
            _MapProductIDRemoteToLocal = dicMapProductIDRemoteToLocal
            _MapCompanyIDLocalToRemote = dicMapCompanyIDLocalToRemote
            _MapCompanyIDRemoteToLocal = dicMapCompanyIDRemoteToLocal
            _LocalExceptionsLookup = dicLocalExceptionsLookup
            _RemoteExceptionsLookup = dicRemoteExceptionsLookup
        End Sub
        ''' <summary>
        ''' Builds an ID-to-ID map between two lists by matching a business key. The target list is
        ''' sorted by fFromSort and grouped by key, and each source item takes the first target in
        ''' its group. For example, with the sort Active → 0 and inactive → 1, a local product 10
        ''' with PLU "ABC" and remote products 50 (inactive) and 70 (active) with the same PLU maps
        ''' to 70. The sort is stable, so ties keep load order. A key with no target adds no entry.
        ''' </summary>
        Private Shared Function CreateTranslation(Of TModel As Class, TKey)(lstFrom As List(Of TModel), lstTo As List(Of TModel), fFromSort As Func(Of TModel, Integer), fGetKey As Func(Of TModel, TKey), fGetID As Func(Of TModel, Long)) As Dictionary(Of Long, Long)
            Dim dicTranslation As New Dictionary(Of Long, Long)
            Dim lkTo As ILookup(Of TKey, TModel) = lstTo.OrderBy(fFromSort).ToLookup(fGetKey)
            Dim tLookup As TModel

            For Each tFrom As TModel In lstFrom
                ' An ILookup returns an empty sequence for a missing key rather than throwing, so
                ' FirstOrDefault yields Nothing. The TModel As Class constraint makes the Nothing
                ' test valid.
                tLookup = lkTo(fGetKey.Invoke(tFrom)).FirstOrDefault
                If tLookup IsNot Nothing Then
                    ' The indexer assignment means that if two source items share an ID, the later
                    ' one replaces the earlier mapping instead of throwing.
                    dicTranslation(fGetID.Invoke(tFrom)) = fGetID.Invoke(tLookup)
                End If
            Next

            Return dicTranslation
        End Function
        ''' <summary>
        ''' Returns Nothing, meaning no value, when the ID has no match. Callers test HasValue to
        ''' decide whether to skip the product.
        ''' </summary>
        Public Function ConvertLocalProductIDToRemote(lngLocalProductID As Long) As Long?
            If MapProductIDLocalToRemote.ContainsKey(lngLocalProductID) Then
                Return MapProductIDLocalToRemote(lngLocalProductID)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' The reverse maps are built independently from the opposite direction. When codes are
        ''' duplicated, translating local → remote → local need not return the starting ID.
        ''' </summary>
        Public Function ConvertRemoteProductIDToLocal(lngRemoteProductID As Long) As Long?
            If MapProductIDRemoteToLocal.ContainsKey(lngRemoteProductID) Then
                Return MapProductIDRemoteToLocal(lngRemoteProductID)
            Else
                Return Nothing
            End If
        End Function
        Public Function ConvertLocalCompanyIDToRemote(lngLocalCompanyID As Long) As Long?
            If MapCompanyIDLocalToRemote.ContainsKey(lngLocalCompanyID) Then
                Return MapCompanyIDLocalToRemote(lngLocalCompanyID)
            Else
                Return Nothing
            End If
        End Function
        Public Function ConvertRemoteCompanyIDToLocal(lngRemoteCompanyID As Long) As Long?
            If MapCompanyIDRemoteToLocal.ContainsKey(lngRemoteCompanyID) Then
                Return MapCompanyIDRemoteToLocal(lngRemoteCompanyID)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Tuple(Of Long, Long) compares by value, so a freshly created tuple finds the entry built
        ''' in LoadAsync.
        ''' </summary>
        Public Function GetRemoteException(lngRemoteProductID As Long, lngRemoteCompanyID As Long) As ProductException
            Dim tIdentifyingKey As Tuple(Of Long, Long) = Tuple.Create(Of Long, Long)(lngRemoteProductID, lngRemoteCompanyID)

            If RemoteExceptionsLookup.ContainsKey(tIdentifyingKey) Then
                Return RemoteExceptionsLookup(tIdentifyingKey)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Used only in the second pass to decide whether a remote row has a local source and
        ''' should be kept.
        ''' </summary>
        Public Function GetLocalException(lngLocalProductID As Long, lngLocalCompanyID As Long) As ProductException
            Dim tIdentifyingKey As Tuple(Of Long, Long) = Tuple.Create(Of Long, Long)(lngLocalProductID, lngLocalCompanyID)

            If LocalExceptionsLookup.ContainsKey(tIdentifyingKey) Then
                Return LocalExceptionsLookup(tIdentifyingKey)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' This is called only after GetRemoteException returned Nothing for the same key, so the
        ''' list and the dictionary gain one matching entry each.
        ''' </summary>
        Public Sub AddRemoteException(peRemoteException As ProductException)
            RemoteExceptions.Add(peRemoteException)
            ' IdentifyingKey is set by the private constructor that CloneWithNewIDs uses, so it
            ' holds the remote IDs passed to the clone.
            RemoteExceptionsLookup(peRemoteException.IdentifyingKey) = peRemoteException
        End Sub
        ''' <summary>
        ''' All six queries run one after another, each finishing before the next starts. The sync
        ''' then works purely in memory, and nothing is written until every read is done.
        ''' </summary>
        Public Shared Async Function LoadAsync(scLocalConnection As SqlConnection, scRemoteConnection As SqlConnection) As Task(Of Lookups)
            Dim lstLocalProducts As List(Of Product) = Await Product.LoadAsync(scLocalConnection)
            Dim lstRemoteProducts As List(Of Product) = Await Product.LoadAsync(scRemoteConnection)
            Dim lstLocalCompanies As List(Of Company) = Await Company.LoadAsync(scLocalConnection)
            Dim lstRemoteCompanies As List(Of Company) = Await Company.LoadAsync(scRemoteConnection)
            Dim lstLocalExceptions As List(Of ProductException) = Await ProductException.LoadAsync(scLocalConnection)
            Dim lstRemoteExceptions As List(Of ProductException) = Await ProductException.LoadAsync(scRemoteConnection)

            ' The four translation maps all prefer active records when codes repeat. The two
            ' exception dictionaries are keyed by (ProductID, CompanyID). ToDictionary throws
            ' ArgumentException if either database holds two exception rows with the same pair.
            Return New Lookups(lstLocalProducts, lstRemoteProducts, lstLocalCompanies, lstRemoteCompanies, lstLocalExceptions, lstRemoteExceptions, CreateTranslation(lstLocalProducts, lstRemoteProducts, Function(p) If(p.Active, 0, 1), Function(p) p.ProductPLU, Function(p) p.ProductID), CreateTranslation(lstRemoteProducts, lstLocalProducts, Function(p) If(p.Active, 0, 1), Function(p) p.ProductPLU, Function(p) p.ProductID), CreateTranslation(lstLocalCompanies, lstRemoteCompanies, Function(c) If(c.Active, 0, 1), Function(c) c.CompanyCode, Function(c) c.CompanyID), CreateTranslation(lstRemoteCompanies, lstLocalCompanies, Function(c) If(c.Active, 0, 1), Function(c) c.CompanyCode, Function(c) c.CompanyID), lstLocalExceptions.ToDictionary(Function(pe) Tuple.Create(Of Long, Long)(pe.ProductID, pe.CompanyID)), lstRemoteExceptions.ToDictionary(Function(pe) Tuple.Create(Of Long, Long)(pe.ProductID, pe.CompanyID)))
        End Function
        Public ReadOnly Property LocalProducts As List(Of Product)
        Public ReadOnly Property RemoteProducts As List(Of Product)
        Public ReadOnly Property LocalCompanies As List(Of Company)
        Public ReadOnly Property RemoteCompanies As List(Of Company)
        Public ReadOnly Property LocalExceptions As List(Of ProductException)
        ''' <summary>
        ''' RemoteExceptions is the working set for the write phase. It grows with new clones and
        ''' shrinks by the rows scheduled for deletion.
        ''' </summary>
        Public ReadOnly Property RemoteExceptions As List(Of ProductException)
        Public ReadOnly Property MapProductIDLocalToRemote As Dictionary(Of Long, Long)
        Public ReadOnly Property MapProductIDRemoteToLocal As Dictionary(Of Long, Long)
        Public ReadOnly Property MapCompanyIDLocalToRemote As Dictionary(Of Long, Long)
        Public ReadOnly Property MapCompanyIDRemoteToLocal As Dictionary(Of Long, Long)
        Public ReadOnly Property LocalExceptionsLookup As Dictionary(Of Tuple(Of Long, Long), ProductException)
        Public ReadOnly Property RemoteExceptionsLookup As Dictionary(Of Tuple(Of Long, Long), ProductException)
    End Class


#End Region


#Region "Product class"


    ''' <summary>
    ''' Helper class to hold product data.
    ''' </summary>
    Private Class Product
        ''' <summary>
        ''' Active is stored as the inverse of the database's inactive flag, so active products sort
        ''' first in CreateTranslation.
        ''' </summary>
        Private Sub New(lngProductID As Long, strProductPLU As String, blnActive As Boolean)
            _ProductID = lngProductID
            _ProductPLU = strProductPLU
            _Active = blnActive
        End Sub
        Public Shared Async Function LoadAsync(scConnection As SqlConnection) As Task(Of List(Of Product))
            Dim lstProducts As New List(Of Product)
            ' The query has no filter, so inactive products are loaded too and can still match by
            ' PLU when no active product shares the code.
            Dim strSQL As String = "SELECT [ProductID], [ProductPLUCode], [ProductInactive] FROM [Product]"

            Using scCommand As New SqlCommand(strSQL, scConnection)
                Using rRecordSet As SqlDataReader = Await scCommand.ExecuteReaderAsync
                    Try
                        Do While Await rRecordSet.ReadAsync
                            ' Columns are read by position in the SELECT order. CStr on a NULL PLU
                            ' code throws InvalidCastException and aborts the whole task.
                            lstProducts.Add(New Product(CLng(rRecordSet(0)), CStr(rRecordSet(1)), Not CBool(rRecordSet(2))))
                        Loop
                    Finally
                        rRecordSet.Close()
                    End Try
                End Using
            End Using

            Return lstProducts
        End Function
        Public ReadOnly Property ProductID As Long
        ''' <summary>
        ''' ProductPLU is the key CreateTranslation matches on between the two databases.
        ''' </summary>
        Public ReadOnly Property ProductPLU As String
        Public ReadOnly Property Active As Boolean
    End Class


#End Region


#Region "Company class"


    ''' <summary>
    ''' Helper class to hold company data.
    ''' </summary>
    Private Class Company
        ''' <summary>
        ''' As with Product, Active is the negation of the CompanyInactive column.
        ''' </summary>
        Private Sub New(lngCompanyID As Long, strCompanyCode As String, blnActive As Boolean)
            _CompanyID = lngCompanyID
            _CompanyCode = strCompanyCode
            _Active = blnActive
        End Sub
        Public Shared Async Function LoadAsync(scConnection As SqlConnection) As Task(Of List(Of Company))
            Dim lstCompanies As New List(Of Company)
            ' All companies are loaded, inactive ones included, and matching between databases is
            ' done on CompanyCode.
            Dim strSQL As String = "SELECT [CompanyID], [CompanyCode], [CompanyInactive] FROM [Company]"

            Using scCommand As New SqlCommand(strSQL, scConnection)
                Using rRecordSet As SqlDataReader = Await scCommand.ExecuteReaderAsync
                    Try
                        Do While Await rRecordSet.ReadAsync
                            lstCompanies.Add(New Company(CLng(rRecordSet(0)), CStr(rRecordSet(1)), Not CBool(rRecordSet(2))))
                        Loop
                    Finally
                        rRecordSet.Close()
                    End Try
                End Using
            End Using

            Return lstCompanies
        End Function
        Public ReadOnly Property CompanyID As Long
        ''' <summary>
        ''' CompanyCode is the key used to translate company IDs in both directions.
        ''' </summary>
        Public ReadOnly Property CompanyCode As String
        Public ReadOnly Property Active As Boolean
    End Class


#End Region


#Region "ProductException class"


    ''' <summary>
    ''' Helper class to hold product price exception data.
    ''' </summary>
    Private Class ProductException
        Public Sub New()
            m_blnIsNew = True
        End Sub
        ''' <summary>
        ''' Used both for rows read from the database and for clones. Writing the fields directly
        ''' leaves IsNew and IsDirty False, so a freshly loaded row starts out clean.
        ''' </summary>
        Private Sub New(lngProductID As Long, lngCompanyID As Long, decExceptionPrice As Decimal, dExceptionStartDate As Date, dExceptionEndDate As Date, blnExceptionDateRequired As Boolean, blnExceptionActive As Boolean)
            _ProductID = lngProductID
            _CompanyID = lngCompanyID
            m_decExceptionPrice = decExceptionPrice
            m_dExceptionStartDate = dExceptionStartDate
            m_dExceptionEndDate = dExceptionEndDate
            m_blnExceptionDateRequired = blnExceptionDateRequired
            m_blnExceptionActive = blnExceptionActive
            _IdentifyingKey = Tuple.Create(Of Long, Long)(lngProductID, lngCompanyID)
        End Sub
        ''' <summary>
        ''' Stores the value and sets the dirty flag only when it differs. Assigning 5.00 over 5.00
        ''' leaves IsDirty unchanged, while assigning 4.50 over 5.00 sets it. The flag is never
        ''' cleared again.
        ''' </summary>
        Private Sub SetValue(Of T)(ByRef tStore As T, tValue As T)
            If Not Equals(tStore, tValue) Then
                tStore = tValue
                m_blnIsDirty = True
            End If
        End Sub
        ''' <summary>
        ''' Copies all five data values and replaces only the two IDs, so the new row describes the
        ''' same exception under the other database's IDs.
        ''' </summary>
        Public Function CloneWithNewIDs(lngProductID As Long, lngCompanyID As Long) As ProductException
            Dim peClone As New ProductException(lngProductID, lngCompanyID, m_decExceptionPrice, m_dExceptionStartDate, m_dExceptionEndDate, m_blnExceptionDateRequired, m_blnExceptionActive)

            With peClone
                ' Setting IsNew is what sends the clone to INSERT instead of UPDATE. IsDirty stays
                ' False, and the IsNew check comes first anyway.
                .m_blnIsNew = True
            End With

            Return peClone
        End Function
        ''' <summary>
        ''' The target keeps its own IDs. Only the five data values are assigned, through setters
        ''' that mark the target dirty on a real change.
        ''' </summary>
        Public Sub CopyTo(peProductException As ProductException)
            With peProductException
                .ExceptionPrice = m_decExceptionPrice
                .ExceptionStartDate = m_dExceptionStartDate
                .ExceptionEndDate = m_dExceptionEndDate
                .ExceptionDateRequired = m_blnExceptionDateRequired
                .ExceptionActive = m_blnExceptionActive
            End With
        End Sub
        Public Function CompareTo(peRemoteException As ProductException) As Boolean
            Return m_decExceptionPrice.Equals(peRemoteException.m_decExceptionPrice) _
            AndAlso m_dExceptionStartDate.Equals(peRemoteException.m_dExceptionStartDate) _
            AndAlso m_dExceptionEndDate.Equals(peRemoteException.m_dExceptionEndDate) _
            AndAlso m_blnExceptionDateRequired.Equals(peRemoteException.m_blnExceptionDateRequired) _
            AndAlso m_blnExceptionActive.Equals(peRemoteException.m_blnExceptionActive)
        End Function
        ''' <summary>
        ''' Fills only the parameters present on the given command, matching each name after its
        ''' leading "@". That lets one method serve the seven-parameter INSERT and UPDATE as well as
        ''' the two-parameter DELETE.
        ''' </summary>
        Public Sub SetParameters(scCommand As SqlCommand)
            For Each sqlParameter As SqlParameter In scCommand.Parameters
                Select Case sqlParameter.ParameterName.Substring(1)
                    Case "ProductID"
                        sqlParameter.Value = ProductID
                    Case "CompanyID"
                        sqlParameter.Value = CompanyID
                    Case "ExceptionPrice"
                        sqlParameter.Value = ExceptionPrice
                    Case "ExceptionStartDate"
                        sqlParameter.Value = ExceptionStartDate
                    Case "ExceptionEndDate"
                        sqlParameter.Value = ExceptionEndDate
                    Case "ExceptionDateRequired"
                        sqlParameter.Value = ExceptionDateRequired
                    Case "ExceptionActive"
                        sqlParameter.Value = ExceptionActive
                End Select
            Next
        End Sub
        Public Shared Async Function LoadAsync(scConnection As SqlConnection) As Task(Of List(Of ProductException))
            Dim lstProductExceptions As New List(Of ProductException)
            ' The query reads every exception row, active or not, so inactive exceptions are
            ' synced as well.
            Dim strSQL As String = "SELECT [ProductID], [CompanyID], [ExceptionPrice], [ExceptionStartDate], " _
                & "[ExceptionEndDate], [ExceptionDateRequired], [ExceptionActive] " _
                & "FROM [ProductException]"

            Using scCommand As New SqlCommand(strSQL, scConnection)
                Using rRecordSet As SqlDataReader = Await scCommand.ExecuteReaderAsync
                    Try
                        Do While Await rRecordSet.ReadAsync
                            ' Columns are read by position in SELECT order. A NULL in any column
                            ' makes the CLng, CDec, CDate or CBool conversion throw, which aborts
                            ' the load.
                            lstProductExceptions.Add(New ProductException(CLng(rRecordSet(0)), CLng(rRecordSet(1)), CDec(rRecordSet(2)), CDate(rRecordSet(3)), CDate(rRecordSet(4)), CBool(rRecordSet(5)), CBool(rRecordSet(6))))
                        Loop
                    Finally
                        rRecordSet.Close()
                    End Try
                End Using
            End Using

            Return lstProductExceptions
        End Function
        ''' <summary>
        ''' The data properties all write through SetValue, which is what makes the change tracking
        ''' used by CopyTo and the write loop work.
        ''' </summary>
        Public Property ExceptionPrice As Decimal
            Get
                Return m_decExceptionPrice
            End Get
            Set(value As Decimal)
                SetValue(m_decExceptionPrice, value)
            End Set
        End Property
        Public Property ExceptionStartDate As Date
            Get
                Return m_dExceptionStartDate
            End Get
            Set(value As Date)
                SetValue(m_dExceptionStartDate, value)
            End Set
        End Property
        Public Property ExceptionEndDate As Date
            Get
                Return m_dExceptionEndDate
            End Get
            Set(value As Date)
                SetValue(m_dExceptionEndDate, value)
            End Set
        End Property
        Public Property ExceptionDateRequired As Boolean
            Get
                Return m_blnExceptionDateRequired
            End Get
            Set(value As Boolean)
                SetValue(m_blnExceptionDateRequired, value)
            End Set
        End Property
        Public Property ExceptionActive As Boolean
            Get
                Return m_blnExceptionActive
            End Get
            Set(value As Boolean)
                SetValue(m_blnExceptionActive, value)
            End Set
        End Property
        Public ReadOnly Property ProductID As Long
        Public ReadOnly Property CompanyID As Long
        ''' <summary>
        ''' Holds the same (ProductID, CompanyID) pair that LoadAsync uses as the dictionary key, so
        ''' AddRemoteException can index with it.
        ''' </summary>
        Public ReadOnly Property IdentifyingKey As Tuple(Of Long, Long)
        Public ReadOnly Property IsNew As Boolean
            Get
                Return m_blnIsNew
            End Get
        End Property
        ''' <summary>
        ''' IsDirty is true only after a setter changed a value, which in this file happens only
        ''' through CopyTo.
        ''' </summary>
        Public ReadOnly Property IsDirty As Boolean
            Get
                Return m_blnIsDirty
            End Get
        End Property

        Private m_decExceptionPrice As Decimal
        Private m_dExceptionStartDate As Date
        Private m_dExceptionEndDate As Date
        Private m_blnExceptionDateRequired As Boolean
        Private m_blnExceptionActive As Boolean
        Private m_blnIsNew As Boolean
        Private m_blnIsDirty As Boolean
    End Class


#End Region


#Region "ProductExceptionCommands class"


    ''' <summary>
    ''' Helper class to run price exceptions statements.
    ''' </summary>
    Private Class ProductExceptionCommands
        Implements IDisposable

        ''' <summary>
        ''' Each statement is prepared once per sync and reused for every row. Only parameter values
        ''' change between executions.
        ''' </summary>
        Public Sub New(scConnection As SqlConnection)
            m_scConnection = scConnection

            ' The INSERT supplies both IDs explicitly, so remote rows keep the remote product and
            ' company IDs found by the translation.
            Dim strSQL As String = "INSERT INTO [ProductException] ([ProductID], [CompanyID], [ExceptionPrice], " _
                & "[ExceptionStartDate], [ExceptionEndDate], [ExceptionDateRequired], [ExceptionActive]) " _
                & "VALUES (@ProductID, @CompanyID, @ExceptionPrice, @ExceptionStartDate, @ExceptionEndDate, @ExceptionDateRequired, @ExceptionActive)"

            m_scInsert = New SqlCommand(strSQL, m_scConnection)
            m_scInsert.Parameters.Add("@ProductID", SqlDbType.Int)
            m_scInsert.Parameters.Add("@CompanyID", SqlDbType.Int)
            m_scInsert.Parameters.Add("@ExceptionPrice", SqlDbType.SmallMoney)
            m_scInsert.Parameters.Add("@ExceptionStartDate", SqlDbType.DateTime)
            m_scInsert.Parameters.Add("@ExceptionEndDate", SqlDbType.DateTime)
            m_scInsert.Parameters.Add("@ExceptionDateRequired", SqlDbType.Bit)
            m_scInsert.Parameters.Add("@ExceptionActive", SqlDbType.Bit)

            ' The UPDATE locates the row by the ID pair and overwrites the five data columns. It
            ' needs every value set by SetParameters.
            strSQL = "UPDATE [ProductException] SET [ExceptionPrice] = @ExceptionPrice, [ExceptionStartDate] = @ExceptionStartDate, " _
                & "[ExceptionEndDate] = @ExceptionEndDate, [ExceptionDateRequired] = @ExceptionDateRequired, " _
                & "[ExceptionActive] = @ExceptionActive WHERE [ProductID] = @ProductID AND " _
                & "[CompanyID] = @CompanyID"

            m_scUpdate = New SqlCommand(strSQL, m_scConnection)
            m_scUpdate.Parameters.Add("@ProductID", SqlDbType.Int)
            m_scUpdate.Parameters.Add("@CompanyID", SqlDbType.Int)
            m_scUpdate.Parameters.Add("@ExceptionPrice", SqlDbType.SmallMoney)
            m_scUpdate.Parameters.Add("@ExceptionStartDate", SqlDbType.DateTime)
            m_scUpdate.Parameters.Add("@ExceptionEndDate", SqlDbType.DateTime)
            m_scUpdate.Parameters.Add("@ExceptionDateRequired", SqlDbType.Bit)
            m_scUpdate.Parameters.Add("@ExceptionActive", SqlDbType.Bit)

            ' The DELETE needs only the two IDs, so SetParameters sets just those when given this
            ' command.
            strSQL = "DELETE FROM [ProductException] WHERE [ProductID] = @ProductID AND [CompanyID] = @CompanyID"

            m_scDelete = New SqlCommand(strSQL, m_scConnection)
            m_scDelete.Parameters.Add("@ProductID", SqlDbType.Int)
            m_scDelete.Parameters.Add("@CompanyID", SqlDbType.Int)
        End Sub
        ''' <summary>
        ''' Disposes only the three commands. The connection belongs to RunTaskAsync and stays open
        ''' for it to close.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not m_blnDisposed Then
                If disposing Then
                    Me.m_scDelete.Dispose()
                    Me.m_scUpdate.Dispose()
                    Me.m_scInsert.Dispose()
                End If
            End If
            ' The flag is set even when disposing is False, so later calls skip disposal.
            Me.m_blnDisposed = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub

        ''' <summary>
        ''' The shared command's parameter values are overwritten on every call. Each call must be
        ''' awaited before the next starts, as the sync loops do.
        ''' </summary>
        Public Async Function InsertAsync(peProductException As ProductException) As Task
            peProductException.SetParameters(m_scInsert)
            Await m_scInsert.ExecuteNonQueryAsync
        End Function

        Public Async Function UpdateAsync(peProductException As ProductException) As Task
            peProductException.SetParameters(m_scUpdate)
            Await m_scUpdate.ExecuteNonQueryAsync
        End Function

        ''' <summary>
        ''' Only the two IDs of the object are read. The object comes from the remote list, so the
        ''' IDs are already remote.
        ''' </summary>
        Public Async Function DeleteAsync(peProductException As ProductException) As Task
            peProductException.SetParameters(m_scDelete)
            Await m_scDelete.ExecuteNonQueryAsync
        End Function

        ''' <summary>
        ''' Kept only to build the commands. This class never opens, closes or disposes the
        ''' connection.
        ''' </summary>
        Private ReadOnly m_scConnection As SqlConnection
        Private ReadOnly m_scInsert As SqlCommand
        Private ReadOnly m_scUpdate As SqlCommand
        Private ReadOnly m_scDelete As SqlCommand
        Private m_blnDisposed As Boolean
    End Class


#End Region


End Class
