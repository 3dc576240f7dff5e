' Each class here registers one job with the plant control scheduler through its attribute. When
' the job runs, it builds a helper from the PCS and SMS connection strings and the task's
' parameter dictionary, then calls one or more of the helper's methods. IScheduledTask classes
' receive the connection strings directly. IScheduledTask2 classes get them from an
' IPluginDatabaseService resolved through the service provider, and first parse their parameters
' into a private TaskParams class. Work inside each Try is caught and logged as ex.Message only,
' so it does not reach the scheduler. No task uses dTriggerTimestamp.
Imports Valtatia.Logging
Imports Valtatia.Plugins.SMSWinForm

''' <summary>
'''This file contains tasks which implement the IScheduledTask interface.
''' </summary>
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask("SMS Broadcast")> _
Public Class clsSMSBroadcastTask
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask

    ''' <summary>
    ''' The trigger time is ignored; the helper gets the parameter dictionary unchanged and reads
    ''' whatever settings it needs from it.
    ''' </summary>
    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask.RunTask
        Log.LogDebug("clsSMSBroadcast - RunTask")
        Try
            Dim oBroadcast = New clsSMSBroadcastHelpers(strPcsConnectionString, strSmsConnectionString, dicParameters)
            oBroadcast.SendSMSReminder()
        Catch ex As Exception
            Log.LogError("clsSMSBroadcast Error: " + ex.Message)
        End Try
        Log.LogDebug("clsSMSBroadcast - EndTask")
    End Sub
End Class
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask("SMS Create Standing Order")> _
Public Class clsSMSCreateStandingOrderTask
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask.RunTask
        Log.LogDebug("clsSMSCreateStandingOrder - RunTask")
        Try
            Dim oGeneralTasks = New clsSMSGeneralTasks(strPcsConnectionString, strSmsConnectionString, dicParameters)
            ' Date.MinValue is passed rather than dTriggerTimestamp, so the scheduler's trigger
            ' time plays no part in this call.
            oGeneralTasks.CreateStandingOrders(Date.MinValue)
        Catch ex As Exception
            Log.LogError("clsSMSCreateStandingOrder Error: " + ex.Message)
        End Try
        Log.LogDebug("clsSMSCreateStandingOrder - EndTask")
    End Sub
End Class

<Global.PlantControlSystem.Service.DataContracts.ScheduledTask("SMS Email Invoice")> _
Public Class clsSMSEmailInvoiceTask
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask.RunTask
        Log.LogDebug("clsSMSEmailInvoiceTask - RunTask")
        Try
            Dim oGeneralTasks = New clsSMSGeneralTasks(strPcsConnectionString, strSmsConnectionString, dicParameters)
            oGeneralTasks.EmailInvoices()
        Catch ex As Exception
            Log.LogError("clsSMSEmailInvoiceTask Error: " + ex.Message)
        End Try
        Log.LogDebug("clsSMSEmailInvoiceTask - EndTask")
    End Sub
End Class
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2("SMS Auto Company Template Creation", Nothing, False)> _
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2Param("Task Parameters", "TemplateName", GetType(String), True, "The name of this template. Default value is 'Auto Template Last Recent Orders'")> _
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2Param("Task Parameters", "FromLastXOrders", GetType(Integer), True, "The number of recent completed (inactive) orders. Default value is '10'")>
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2Param("Task Parameters", "DefaultOrderedQty", GetType(Integer), True, "The default line's ordered quantity. Default value is '0'." & vbCrLf & "Set it to '-1' to use value from the last order.")>
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2Param("Task Parameters", "ExcludePLUCodes", GetType(String), True, "A comma-separated list of PLU codes to exclude from the template. Default value is empty." & vbCrLf & "i.e. 'FUEL,DELIVERY' to exclude Fuel Levy and Delivery items")>
Public Class clsSMSAutoCompanyTemplateCreationTask
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask2
    ''' <summary>
    ''' Fills the settings from the raw dictionary. A key that is absent leaves its default: Nothing
    ''' for the strings and 0 for the integers. RunTaskAsync repairs those defaults afterwards, so a
    ''' missing FromLastXOrders (0) ends up as 10.
    ''' </summary>
    Private Class TaskParams
        Public Property TemplateName As String
        Public Property FromLastXOrders As Integer
        Public Property DefaultOrderedQty As Integer
        Public Property ExcludePLUCodes As String
        Public Sub New(dicParameters As Dictionary(Of String, String))
            ' Keys are matched ignoring case and unknown keys are skipped. If the dictionary holds
            ' both "templatename" and "TemplateName", whichever is enumerated later wins.
            For Each kvpParam As KeyValuePair(Of String, String) In dicParameters
                If kvpParam.Key.Equals("TemplateName", StringComparison.OrdinalIgnoreCase) Then
                    Me.TemplateName = kvpParam.Value
                ElseIf kvpParam.Key.Equals("FromLastXOrders", StringComparison.OrdinalIgnoreCase) Then
                    ' ParseInteger is given 10 here and 0 for DefaultOrderedQty as its second
                    ' argument, matching the defaults named in the class attributes.
                    Me.FromLastXOrders = clsGeneralMethods.ParseInteger(kvpParam.Value, 10)
                ElseIf kvpParam.Key.Equals("DefaultOrderedQty", StringComparison.OrdinalIgnoreCase) Then
                    Me.DefaultOrderedQty = clsGeneralMethods.ParseInteger(kvpParam.Value, 0)
                ElseIf kvpParam.Key.Equals("ExcludePLUCodes", StringComparison.OrdinalIgnoreCase) Then
                    Me.ExcludePLUCodes = kvpParam.Value
                End If
            Next
        End Sub
    End Class
    ''' <summary>
    ''' This is not an Async function. The work runs synchronously and a completed Task is returned
    ''' afterwards. GetService and the TaskParams constructor sit outside the Try, so their
    ''' exceptions (for example a Nothing dictionary in For Each) are thrown straight to the caller
    ''' instead of being logged.
    ''' </summary>
    Public Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As Global.PlantControlSystem.Service.DataContracts.IPluginServiceProvider) As Task Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask2.RunTaskAsync
        Log.LogDebug("clsSMSAutoCompanyTemplateCreationTask - RunTask")

        Dim oDBService = pspServiceProvider.GetService(Of Global.PlantControlSystem.Service.DataContracts.IPluginDatabaseService)()
        Dim oTaskParams = New TaskParams(dicParameters)
        Try
            ' The helper also receives the whole raw dictionary, not only the values validated
            ' below.
            Dim oGeneralTasks = New clsSMSGeneralTasks(oDBService.PcsConnectionString, oDBService.SmsConnectionString, dicParameters)

            ' Validate parameters
            If oTaskParams.TemplateName Is Nothing OrElse oTaskParams.TemplateName.Trim().Length = 0 Then
                ' An empty or whitespace-only name, or a missing one, falls back to the default
                ' name given in the attribute.
                oTaskParams.TemplateName = "Auto Template Last Recent Orders"
            End If
            ' Zero or negative counts become 10; for example -5 or a missing key both end as 10.
            If clsGeneralMethods.ParseInteger(oTaskParams.FromLastXOrders, 0) <= 0 Then
                oTaskParams.FromLastXOrders = 10
            End If
            ' -1 is kept, because the attribute documents it as "use the last order's quantity".
            ' Anything below it is reset, so -3 becomes 0 while -1 stays -1.
            If clsGeneralMethods.ParseInteger(oTaskParams.DefaultOrderedQty, 0) < -1 Then
                oTaskParams.DefaultOrderedQty = 0
            End If
            ' Left as Nothing when no codes are configured, so the template creation receives
            ' Nothing rather than an empty list in that case.
            Dim lstExcludePLUCodes As List(Of String) = Nothing
            If Not String.IsNullOrEmpty(oTaskParams.ExcludePLUCodes) Then
                ' Splits on commas, trims each part and drops empty parts, keeping case and
                ' duplicates. For example " FUEL, ,DELIVERY," gives ["FUEL","DELIVERY"], and ",,"
                ' gives an empty list rather than Nothing.
                lstExcludePLUCodes = oTaskParams.ExcludePLUCodes.Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0).ToList()
            End If

            oGeneralTasks.AutoCompanyTemplateCreation(oTaskParams.TemplateName, oTaskParams.FromLastXOrders, oTaskParams.DefaultOrderedQty, lstExcludePLUCodes)
        Catch ex As Exception
            Log.LogError("clsSMSAutoCompanyTemplateCreationTask Error: " + ex.Message)
        End Try
        Log.LogDebug("clsSMSAutoCompanyTemplateCreationTask - EndTask")

        ' Returned after the work finishes, including when an error was caught and logged.
        Return Task.CompletedTask
    End Function

End Class
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2("SMS EDI File Importing", Nothing, False)> _
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2Param("Task Parameters", "EDIName", GetType(String), True, "The name of the EDI to import. i.e. CROWNJSON, IHG, NAV, TENCIA, PARDOO, BUYFORCEGROUP, FRESHLINEEMAILSMS or REGENCY etc")>
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2Param("Task Parameters", "SubRootFolder", GetType(String), False, "The sub-root monitoring folder (optional). Use this to separate import orders' folder path for each interface.")>
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2Param("Task Parameters", "DefaultCompanyCode", GetType(String), False, "The default company code for the EDI import (optional). It will be used when no specific company code is provided in the importing file.")>
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2Param("Task Parameters", "DefaultOrderTypeID", GetType(String), False, "The default order type id for the EDI import (optional)." & vbCrLf & "1.Tax Invoice - 2.Order Confirmation - 3.Proforma Invoice - 4.Quote")>
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask2Param("Task Parameters", "DefaultUseCompanyID", GetType(Boolean), False, "If True, it will use Company Code as Company ID to detect SMS Company.")>
Public Class clsSMSEDIFileImportingTask
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask2
    ''' <summary>
    ''' The properties are ReadOnly and set only in the constructor through their generated backing
    ''' fields. DefaultCompanyCode and DefaultOrderTypeID start as "" while EDIName and
    ''' SubRootFolder stay Nothing when absent. A key present with a Nothing value overrides the ""
    ''' default.
    ''' </summary>
    Private Class TaskParams

        Public ReadOnly Property EDIName As String
        Public ReadOnly Property SubRootFolder As String
        Public ReadOnly Property DefaultCompanyCode As String = ""
        Public ReadOnly Property DefaultOrderTypeID As String = ""
        Public ReadOnly Property DefaultUseCompanyID As Boolean

        ' Constructor
        Public Sub New(dicParameters As Dictionary(Of String, String))

            For Each kvpParam As KeyValuePair(Of String, String) In dicParameters
                If kvpParam.Key.Equals("EDIName", StringComparison.OrdinalIgnoreCase) Then
                    Me._EDIName = kvpParam.Value
                ElseIf kvpParam.Key.Equals("SubRootFolder", StringComparison.OrdinalIgnoreCase) Then
                    Me._SubRootFolder = kvpParam.Value
                ElseIf kvpParam.Key.Equals("DefaultCompanyCode", StringComparison.OrdinalIgnoreCase) Then
                    Me._DefaultCompanyCode = kvpParam.Value
                ElseIf kvpParam.Key.Equals("DefaultOrderTypeID", StringComparison.OrdinalIgnoreCase) Then
                    Me._DefaultOrderTypeID = kvpParam.Value
                ElseIf kvpParam.Key.Equals("DefaultUseCompanyID", StringComparison.OrdinalIgnoreCase) Then
                    ' ParseBoolean is given False, so DefaultUseCompanyID is False unless the
                    ' parameter parses as true.
                    Me._DefaultUseCompanyID = clsGeneralMethods.ParseBoolean(kvpParam.Value, False)
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Declared Async but contains no Await, so the import runs synchronously before the Task is
    ''' returned. Exceptions from GetService or TaskParams, which are outside the Try, are captured
    ''' in the returned Task rather than thrown directly.
    ''' </summary>
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As Global.PlantControlSystem.Service.DataContracts.IPluginServiceProvider) As Task Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask2.RunTaskAsync
        Log.LogDebug("clsSMSEDIFileImportingTask - RunTask")
        Dim oDBService = pspServiceProvider.GetService(Of Global.PlantControlSystem.Service.DataContracts.IPluginDatabaseService)()
        Dim oTaskParams = New TaskParams(dicParameters)
        Try
            ' The arguments are positional: DefaultUseCompanyID comes before DefaultOrderTypeID
            ' here, unlike in TaskParams. Any reordering must match the helper's constructor
            ' signature.
            Dim oFileImportingHelper = New clsEDIFileImportingHelper(oDBService.PcsConnectionString, oDBService.SmsConnectionString,
                                                                  oTaskParams.EDIName, oTaskParams.SubRootFolder, oTaskParams.DefaultCompanyCode, oTaskParams.DefaultUseCompanyID, oTaskParams.DefaultOrderTypeID)
            oFileImportingHelper.ImportOrders()

        Catch ex As Exception
            Log.LogError("clsSMSEDIFileImportingTask Error: " + ex.Message)
        End Try
        Log.LogDebug("clsSMSEDIFileImportingTask - EndTask")
    End Function
End Class
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask("SMS EDI File Exporting")> _
Public Class clsSMSEDIFileExportingTask
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask.RunTask
        Log.LogDebug("clsSMSEDIFileExportingTask - RunTask")
        Try

            ' The exporting helper takes the parameter dictionary as is and reads its own
            ' settings.
            Dim oFileExportingHelper = New clsEDIFileExportingHelper(strPcsConnectionString, strSmsConnectionString, dicParameters)
            oFileExportingHelper.ExportInvoices()

        Catch ex As Exception
            Log.LogError("clsSMSEDIFileExportingTask Error: " + ex.Message)
        End Try
        Log.LogDebug("clsSMSEDIFileExportingTask - EndTask")
    End Sub
End Class
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask("SMS EDI B2B")> _
Public Class clsEDIB2BTask
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask

    ''' <summary>
    ''' Runs six stages in a fixed order on one helper instance: download, import PO, create ASN,
    ''' create POA, create invoice, upload. They share a single Try, so an exception in any stage
    ''' skips every later stage, including the upload. This task logs its start and end at Info
    ''' level; the other tasks log at Debug.
    ''' </summary>
    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask.RunTask
        Log.LogInfo("clsEDIB2BTask - RunTask")
        Try

            Dim oEDITasks = New clsEDIB2BHelper(strPcsConnectionString, strSmsConnectionString, dicParameters)
            ' strMethodName only labels the debug lines. The catch logs ex.Message alone, so the
            ' failing stage shows up as the last "Start." line without a matching "End.".
            Dim strMethodName As String = Nothing

            ' Download Files
            strMethodName = "Download Files"
            Log.LogDebug(strMethodName & " Start.")
            oEDITasks.DownloadFiles()
            Log.LogDebug(strMethodName & " End.")

            ' Import PO
            strMethodName = "Import PO"
            Log.LogDebug(strMethodName & " Start.")
            oEDITasks.ImportPO()
            Log.LogDebug(strMethodName & " End.")

            ' Create ASN
            strMethodName = "Create ASN"
            Log.LogDebug(strMethodName & " Start.")
            oEDITasks.CreateASN()
            Log.LogDebug(strMethodName & " End.")

            ' Create POA
            strMethodName = "Create POA"
            Log.LogDebug(strMethodName & " Start.")
            oEDITasks.CreatePOA()
            Log.LogDebug(strMethodName & " End.")

            ' Create Invoice
            strMethodName = "Create Invoice"
            Log.LogDebug(strMethodName & " Start.")
            oEDITasks.CreateInvoice()
            Log.LogDebug(strMethodName & " End.")

            ' Upload Files
            strMethodName = "Upload Files"
            Log.LogDebug(strMethodName & " Start.")
            oEDITasks.UploadFiles()
            Log.LogDebug(strMethodName & " End.")

        Catch ex As Exception
            Log.LogError("clsEDIB2BTask Error: " + ex.Message)
        End Try
        Log.LogInfo("clsEDIB2BTask - EndTask")
    End Sub
End Class
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask("SMS ArrowTencia Import Data")> _
Public Class clsSMSArrowTenciaTasks
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask.RunTask
        Log.LogDebug("clsSMSArrowTenciaTasks_ImportData - RunTask")
        Try
            Dim oArrowTenciaHelper = New clsArrowTenciaHelpers(strPcsConnectionString, strSmsConnectionString, dicParameters)
            oArrowTenciaHelper.ImportData()
        Catch ex As Exception
            Log.LogError("clsSMSArrowTenciaTasks_ImportData Error: " + ex.Message)
        End Try
        Log.LogDebug("clsSMSArrowTenciaTasks_ImportData - EndTask")
    End Sub
End Class
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask("SMS ArrowTencia Export Data")> _
Public Class clsSMSArrowTenciaExportingTasks
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String)) Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask.RunTask
        Log.LogDebug("clsSMSArrowTenciaExportingTasks_ExportData - RunTask")
        Try
            Dim oArrowTenciaHelper = New clsArrowTenciaHelpers(strPcsConnectionString, strSmsConnectionString, dicParameters)
            ' ExportShipments is called with Nothing as its argument; the dictionary only reaches
            ' the helper through its constructor.
            oArrowTenciaHelper.ExportShipments(Nothing)
        Catch ex As Exception
            Log.LogError("clsSMSArrowTenciaExportingTasks_ExportData Error: " + ex.Message)
        End Try
        Log.LogDebug("clsSMSArrowTenciaExportingTasks_ExportData - EndTask")
    End Sub
End Class
<Global.PlantControlSystem.Service.DataContracts.ScheduledTask("SMS ALH Coupa Import")>
Public Class clsSMSALHCoupa
    Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask

    Public Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String)) Implements Global.PlantControlSystem.Service.DataContracts.IScheduledTask.RunTask
        Log.LogDebug("clsSMSALHCoupa_Import - RunTask")
        Try
            ' Shared method that takes only the SMS connection string; the PCS string and the
            ' parameter dictionary are not used by this task.
            clsCoupa.CoupaRALVEVOImport(strSmsConnectionString)
        Catch ex As Exception
            Log.LogError("clsSMSALHCoupa_Import Error: " + ex.Message)
        End Try
        Log.LogDebug("clsSMSALHCoupa_Import - EndTask")
    End Sub
End Class
