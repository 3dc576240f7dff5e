' Builds a PDF report from a report definition stored in the PCS database. LoadByReportName is the
' only way to create an instance, because the constructor is private. It reads the definition and
' its parameter list. The caller then sets parameter values through the default indexer, which
' writes to m_dicParams. RunReport calls LoadData, which runs the definition's SQL against the PCS
' or SMS database with those values bound as SQL parameters. The resulting table and the same
' dictionary then go to the ActiveReports service. Values must therefore be set before RunReport
' or LoadData is called.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts

Public Class ReportRunner
    Private ReadOnly m_rdReport As DbPcsReportDefinition
    Private ReadOnly m_lstParams As List(Of DbPcsReportDefinitionParam)

    Private ReadOnly m_dicParams As Dictionary(Of String, Object)

    Private ReadOnly m_strPcsConnectionString As String
    Private ReadOnly m_strSmsConnectionString As String
    Private ReadOnly m_parsRunner As IPluginActiveReportsService

    ''' <summary>
    ''' Reading a name that was never set throws KeyNotFoundException. Setting a name that is
    ''' already present replaces its value.
    ''' </summary>
    Default Public Property Param(strName As String) As Object
        Get
            Return m_dicParams(strName)
        End Get
        Set(value As Object)
            m_dicParams(strName) = value
        End Set
    End Property

    ''' <summary>
    ''' Opens a PCS connection only to load the definition and its parameters, then closes it. A
    ''' missing definition throws before any parameters are loaded.
    ''' </summary>
    Public Shared Function LoadByReportName(
        strCategory As String,
        strName As String,
        strPcsConnectionString As String,
        strSmsConnectionString As String,
        parsRunner As IPluginActiveReportsService) As ReportRunner

        Dim rdReport As DbPcsReportDefinition
        Dim lstParams As List(Of DbPcsReportDefinitionParam)
        Using cnMain = New SqlConnection(strPcsConnectionString)
            cnMain.Open()

            rdReport = DbPcsReportDefinition.LoadByName(strCategory, strName, cnMain, Nothing)
            If rdReport Is Nothing Then
                Throw New Exception($"Report named ""{strName}"" was not found.")
            End If
            lstParams = DbPcsReportDefinitionParam.LoadByReportDefinitionID(
                    rdReport.ReportDefinitionID, cnMain, Nothing)

            cnMain.Close()
        End Using

        Return New ReportRunner(
                rdReport, lstParams,
                strPcsConnectionString, strSmsConnectionString,
                parsRunner)
    End Function

    Private Sub New(
        rdReport As DbPcsReportDefinition,
        lstParams As List(Of DbPcsReportDefinitionParam),
        strPcsConnectionString As String,
        strSmsConnectionString As String,
        parsRunner As IPluginActiveReportsService)

        m_dicParams = New Dictionary(Of String, Object)

        m_rdReport = rdReport
        m_lstParams = lstParams

        m_strPcsConnectionString = strPcsConnectionString
        m_strSmsConnectionString = strSmsConnectionString
        m_parsRunner = parsRunner
    End Sub

    Public Function RunReport(blnSkipIfNoRecords As Boolean) As Byte()
        Using dtReportData = LoadData()
            ' Returns Nothing only when the table is empty and the flag is set, so callers must
            ' handle a Nothing result. An empty table with the flag cleared still renders a PDF.
            If (dtReportData.Rows.Count = 0) AndAlso blnSkipIfNoRecords Then
                Return Nothing
            End If
            Return m_parsRunner.ExecuteSectionReportPdf(
                    m_rdReport.ReportDefinitionReport,
                    dtReportData,
                    m_dicParams)
        End Using
    End Function

    Public Function LoadData() As DataTable
        ' Figure out what DB to use
        Dim strConnectionString As String = Nothing
        ' ReportDefinitionDatabase chooses which stored connection string runs the report SQL.
        Select Case m_rdReport.ReportDefinitionDatabase
            Case "PCS"
                strConnectionString = m_strPcsConnectionString
            Case "SMS"
                strConnectionString = m_strSmsConnectionString
        End Select

        Using cnMain = New SqlConnection(strConnectionString)
            cnMain.Open()

            Using cmdSql = New SqlCommand(m_rdReport.ReportDefinitionSql, cnMain)
                ' prepare parameters
                For Each rdParam In m_lstParams
                    ' The type name is lowercased, so "String" and "STRING" both match "string". A
                    ' type not listed here adds no SQL parameter for that definition row.
                    Select Case rdParam.ReportDefinitionParamDataType.ToLower()
                        ' If the key exists but its value is Nothing, the If operator sends
                        ' DBNull.Value, so the SQL sees NULL. A key that was never set throws from
                        ' GetParamValue instead.
                        Case "string" : cmdSql.Parameters.Add(
                            rdParam.ReportDefinitionParamName, SqlDbType.NVarChar
                            ).Value = If(GetParamValue(rdParam.ReportDefinitionParamName.Substring(1)),
                                         DBNull.Value)
                        Case "integer" : cmdSql.Parameters.Add(
                            rdParam.ReportDefinitionParamName, SqlDbType.BigInt
                            ).Value = If(GetParamValue(rdParam.ReportDefinitionParamName.Substring(1)),
                                         DBNull.Value)
                        Case "decimal" : cmdSql.Parameters.Add(
                            rdParam.ReportDefinitionParamName, SqlDbType.Decimal
                            ).Value = If(GetParamValue(rdParam.ReportDefinitionParamName.Substring(1)),
                                         DBNull.Value)
                        Case "boolean" : cmdSql.Parameters.Add(
                            rdParam.ReportDefinitionParamName, SqlDbType.Bit
                            ).Value = If(GetParamValue(rdParam.ReportDefinitionParamName.Substring(1)),
                                         DBNull.Value)
                        Case "datetime" : cmdSql.Parameters.Add(
                            rdParam.ReportDefinitionParamName, SqlDbType.DateTime2
                            ).Value = If(GetParamValue(rdParam.ReportDefinitionParamName.Substring(1)),
                                         DBNull.Value)
                        ' "date" binds as DateTime, while "datetime" binds as DateTime2.
                        Case "date" : cmdSql.Parameters.Add(
                            rdParam.ReportDefinitionParamName, SqlDbType.DateTime
                            ).Value = If(GetParamValue(rdParam.ReportDefinitionParamName.Substring(1)),
                                         DBNull.Value)
                        Case "time" : cmdSql.Parameters.Add(
                            rdParam.ReportDefinitionParamName, SqlDbType.Time
                            ).Value = If(GetParamValue(rdParam.ReportDefinitionParamName.Substring(1)),
                                         DBNull.Value)
                    End Select
                Next

                Using adapSql = New SqlDataAdapter(cmdSql)
                    Dim dtableMain As New DataTable

                    ' Fill runs on the connection that is already open. Returning inside the Using
                    ' blocks disposes the adapter, command and connection, so the Close call below
                    ' is not reached on this path.
                    adapSql.Fill(dtableMain)

                    Return dtableMain
                End Using
            End Using

            cnMain.Close()
        End Using
    End Function

    ''' <summary>
    ''' Checks for the key first, so a missing value produces a message that names the parameter
    ''' rather than a bare KeyNotFoundException.
    ''' </summary>
    Private Function GetParamValue(strName As String) As Object
        If Not m_dicParams.ContainsKey(strName) Then
            Throw New Exception($"Report parameter ""{strName}"" not specified in task parameters.")
        End If
        Return m_dicParams(strName)
    End Function

End Class
