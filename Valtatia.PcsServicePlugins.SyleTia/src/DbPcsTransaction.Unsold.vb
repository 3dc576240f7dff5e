' Looks up Transaction rows for one product code whose sold flag is null or zero, optionally
' narrowed by an inclusive date range and a processor ID. One method returns the single earliest
' match for an exact net weight, and the other returns a list, optionally capped. Each builds a
' list of WHERE fragments alongside its matching SqlParameters, joins the fragments with AND and
' orders rows oldest first. The commands run on the caller's connection and optional transaction.
Imports System.Collections.Generic
Imports System.ComponentModel

Imports Newtonsoft.Json

Imports PlantControlSystem.Service.DataContracts


Partial Public Class DbPcsTransaction : Implements INotifyPropertyChanged

    Public Shared Async Function GetUnsoldTransactionForWeightAsync(strProductCode As String, dStartDate As Date?, dEndDate As Date?, decNetWeight As Decimal?, lngProcessorID As Long?, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsTransaction)
        Dim strSQL As String

        Dim lpWhere As New List(Of String)
        Dim lstParams As New List(Of SqlClient.SqlParameter)

        ' The join wraps each fragment in parentheses, so this OR stays self-contained; without
        ' them AND would bind tighter and any null-flag row would match regardless of product.
        lpWhere.Add("[fldTransactionSold] IS NULL OR [fldTransactionSold] = 0")
        lpWhere.Add("[fldProductCode] = @fldProductCode")
        lstParams.Add(CreateParam("@fldProductCode", SqlDbType.NVarChar, strProductCode))

        ' Weight is matched exactly, not within a tolerance; with no weight given, any unsold row
        ' for the product qualifies.
        If decNetWeight.HasValue = True Then
            lpWhere.Add("[fldTransactionNetWeight] = @fldTransactionNetWeight")
            lstParams.Add(CreateParam("@fldTransactionNetWeight", SqlDbType.Decimal, decNetWeight.Value))
        End If

        ' Start and end bounds are both inclusive, and either may be omitted to leave that side
        ' open.
        If dStartDate.HasValue = True Then
            lpWhere.Add("[fldTransactionDateTime] >= @StartDate")
            lstParams.Add(CreateParam("@StartDate", SqlDbType.DateTime, dStartDate.Value))
        End If

        If dEndDate.HasValue = True Then
            lpWhere.Add("[fldTransactionDateTime] <= @EndDate")
            lstParams.Add(CreateParam("@EndDate", SqlDbType.DateTime, dEndDate.Value))
        End If

        If lngProcessorID.HasValue = True Then
            lpWhere.Add("[ProcessorID] = @ProcessorID")
            lstParams.Add(CreateParam("@ProcessorID", SqlDbType.BigInt, lngProcessorID.Value))
        End If

        ' TOP (1) with ascending date order yields the oldest matching unsold transaction, e.g.
        ' the earliest row at the requested weight.
        strSQL = String.Format("SELECT TOP (1) {0}{1}", String.Join(", ", EscapedSelectFields), vbNewLine) _
               & String.Format("FROM [Transaction]{0}", vbNewLine) _
               & String.Format("WHERE ({0}){1}", String.Join(") AND (", lpWhere), vbNewLine) _
               & "ORDER BY [fldTransactionDateTime] ASC"

        ' Only the command is disposed here; the connection and any transaction stay owned by the
        ' caller.
        Using scmCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
            scmCommand.Parameters.AddRange(lstParams.ToArray())
            Return Await LoadFromCommandAsync(scmCommand)
        End Using

    End Function

    Public Shared Async Function GetUnsoldAsync(strProductCode As String, dStartDate As Date?, dEndDate As Date?, lngProcessorID As Long?, intLimit As Integer?, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbPcsTransaction))

        Dim strSQL As String

        Dim lpWhere As New List(Of String)
        Dim lstParams As New List(Of SqlClient.SqlParameter)

        lpWhere.Add("[fldTransactionSold] IS NULL OR [fldTransactionSold] = 0")
        lpWhere.Add("[fldProductCode] = @fldProductCode")
        lstParams.Add(CreateParam("@fldProductCode", SqlDbType.NVarChar, strProductCode))

        If dStartDate.HasValue = True Then
            lpWhere.Add("[fldTransactionDateTime] >= @StartDate")
            lstParams.Add(CreateParam("@StartDate", SqlDbType.DateTime, dStartDate.Value))
        End If

        If dEndDate.HasValue = True Then
            lpWhere.Add("[fldTransactionDateTime] <= @EndDate")
            lstParams.Add(CreateParam("@EndDate", SqlDbType.DateTime, dEndDate.Value))
        End If

        If lngProcessorID.HasValue = True Then
            lpWhere.Add("[ProcessorID] = @ProcessorID")
            lstParams.Add(CreateParam("@ProcessorID", SqlDbType.BigInt, lngProcessorID.Value))
        End If

        ' When intLimit is set, e.g. 5, the query starts "SELECT TOP (5) ..."; without it every
        ' matching row is returned.
        strSQL = String.Format("SELECT {0} {1}{2}", If(intLimit.HasValue = True, String.Format("TOP ({0}) ", intLimit), String.Empty), String.Join(", ", EscapedSelectFields), vbNewLine) _
               & String.Format("FROM [Transaction]{0}", vbNewLine) _
               & String.Format("WHERE ({0}){1}", String.Join(") AND (", lpWhere), vbNewLine) _
               & "ORDER BY [fldTransactionDateTime] ASC"

        ' Rows come back in ascending date order, so callers can consume the oldest unsold
        ' transactions first.
        Using scmCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
            scmCommand.Parameters.AddRange(lstParams.ToArray())
            Return Await LoadFromCommandListAsync(scmCommand)
        End Using

    End Function

End Class
