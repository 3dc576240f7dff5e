' Counting queries for daily figures build SQL in which warehouse names are bound as parameters,
' but the caller's shift filter is added as raw SQL text. All of them run through the private
' GetCount, which logs the query, runs it as a scalar, and returns 0 if anything fails.
Imports System.Data.SqlClient
Imports Valtatia.Logging

Public Class clsDailyFigures


    ''' <summary>
    ''' strShiftFilter must be a complete SQL predicate, because it follows AND. It can refer to the
    ''' aliases j, lTo, wTo, lFrom, wFrom and b. An empty filter leaves a trailing AND, the query
    ''' fails, and the result is 0. Bag is a LEFT JOIN, so journal rows with no matching bag are
    ''' still counted unless the filter refers to b.
    ''' </summary>
    Public Shared Function BagMovements(scConnection As SqlConnection, strFrom As String, strTo As String, strShiftFilter As String) As Integer
        Dim dicParameters As New Dictionary(Of String, String)
        dicParameters.Add("@FromWarehouse", strFrom)
        dicParameters.Add("@ToWarehouse", strTo)
        Return GetCount(scConnection, "SELECT COUNT(*) FROM [Journal] j 
                                        INNER JOIN [Location] lTo ON lTo.[LocationID] = j.[LocationToID]
                                        INNER JOIN [Warehouse] wTo ON wTo.[WarehouseID] = lTo.[WarehouseID]
                                        INNER JOIN [Location] lFrom ON lFrom.[LocationID] = j.[LocationFromID]
                                        INNER JOIN [Warehouse] wFrom ON wFrom.[WarehouseID] = lFrom.[WarehouseID]
                                        LEFT JOIN [Bag] b ON b.[BagID] = j.[RecordID]
                                        WHERE j.[JournalType] = 'BagMovement' AND wFrom.[WarehouseName] = @FromWarehouse AND wTo.[WarehouseName] = @ToWarehouse AND " & strShiftFilter, dicParameters)
    End Function

    ''' <summary>
    ''' This counts bags that have a LoadingDetail and whose current location is in the named
    ''' warehouse. The filter follows AND and can use b, ld, l and w.
    ''' </summary>
    Public Shared Function BagsLoaded(scConnection As SqlConnection, strFrom As String, strShiftFilter As String) As Integer
        Dim dicParameters As New Dictionary(Of String, String)
        dicParameters.Add("@FromWarehouse", strFrom)
        Return GetCount(scConnection, "SELECT COUNT(b.[BagID])
                                        FROM [Bag] b
                                        INNER JOIN [LoadingDetail] ld ON ld.[LoadingDetailID] = b.[LoadingDetailID]
                                        INNER JOIN [Location] l ON l.[LocationID] = b.[LocationID]
                                        INNER JOIN [Warehouse] w ON w.[WarehouseID] = l.[WarehouseID]
                                        WHERE w.[WarehouseName] = @FromWarehouse AND " & strShiftFilter, dicParameters)
    End Function

    ''' <summary>
    ''' DISTINCT means a truck carrying ten loaded bags counts once. The filter directly follows
    ''' WHERE, can use t, b and ld, and binds no parameters.
    ''' </summary>
    Public Shared Function TrucksLoaded(scConnection As SqlConnection, strShiftFilter As String) As Integer
        Return GetCount(scConnection, "SELECT COUNT(DISTINCT t.[TruckID])
                                        FROM [Truck] t
                                        INNER JOIN [Bag] b ON b.[TruckID] = t.[TruckID]
                                        INNER JOIN [LoadingDetail] ld ON ld.[LoadingDetailID] = b.[LoadingDetailID]
                                        WHERE " & strShiftFilter)
    End Function

    ''' <summary>
    ''' This overload is for queries with no bound parameters.
    ''' </summary>
    Friend Shared Function GetCount(scConnection As SqlConnection, strqry As String) As Integer
        Return GetCount(scConnection, strqry, Nothing)
    End Function

    Private Shared Function GetCount(scConnection As SqlConnection, strqry As String, dicParameters As Dictionary(Of String, String)) As Integer

        Dim nCount As Integer = 0
        Try
            ' The full SQL text, including the appended filter, is logged before it runs.
            ' Parameter values are not logged.
            Log.LogInfo(strqry)
            Using cmd As SqlCommand = SqlCommandFactory.Create(strqry, scConnection, Nothing)
                If dicParameters IsNot Nothing Then
                    For Each kvpParameter As KeyValuePair(Of String, String) In dicParameters
                        ' A Nothing value is sent as an empty string, so every parameter carries a
                        ' value and the query compares against '' instead of NULL.
                        cmd.Parameters.AddWithValue(kvpParameter.Key, If(kvpParameter.Value, String.Empty))
                    Next
                End If
                ' COUNT's scalar result is converted to Integer. If anything above throws, nCount
                ' stays 0, so a return of 0 can mean either no rows or an error that was logged.
                nCount = cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            Log.LogError(ex.ToString())
        End Try

        Return nCount

    End Function


End Class
