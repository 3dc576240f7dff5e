' Stand-in for the PCS service's task runner: brings the plug-in's database schema up to date, creates
' the task with the services its constructor asks for, and runs it once.
Imports Valtatia.Logging

Public Module TaskRunner

    ''' <summary>Every loaded plug-in's schema is applied, as the service does at start-up, since one plug-in's
    ''' task may use another's tables (the e-mail queue).</summary>
    Public Async Function RunAsync(pcCatalog As PluginCatalog, ptTask As PluginTask, dicParameters As Dictionary(Of String, String), hsSettings As HostSettings) As Task
        For Each dssSource In pcCatalog.Assemblies.SelectMany(AddressOf PluginCatalog.SchemaSources)
            Try
                For Each strCreated In SchemaUpdater.Apply(hsSettings.PcsConnectionString, dssSource.GetPcsDatabaseSchemaXml()).Concat(
                                       SchemaUpdater.Apply(hsSettings.SmsConnectionString, dssSource.GetSmsDatabaseSchemaXml()))
                    Log.LogInfo("PcsServiceHost", "Created " & strCreated)
                Next
            Catch ex As Exception
                ' As in the service, a schema that can't be brought up to date is logged and the task still runs.
                Log.LogError("PcsServiceHost", "Schema of " & dssSource.GetType().Assembly.GetName().Name & " not updated: " & ex.Message)
            End Try
        Next
        Dim pspProvider As New PluginServiceProvider(hsSettings, ptTask.Name)
        Dim oTask As Object = CreateTask(ptTask.TaskType, pspProvider)
        If TypeOf oTask Is IScheduledTask2 Then
            Await DirectCast(oTask, IScheduledTask2).RunTaskAsync(Date.Now, dicParameters, pspProvider)
        Else
            Await Task.Run(Sub() DirectCast(oTask, IScheduledTask).RunTask(hsSettings.PcsConnectionString, hsSettings.SmsConnectionString, Date.Now, dicParameters))
        End If
    End Function

    ''' <summary>Uses the constructor with the most parameters that the services can all fill.</summary>
    Private Function CreateTask(tTask As Type, pspProvider As PluginServiceProvider) As Object
        For Each ciConstructor In tTask.GetConstructors().OrderByDescending(Function(c) c.GetParameters().Length)
            Dim arrArgs = ciConstructor.GetParameters().Select(Function(p) pspProvider.GetService(p.ParameterType)).ToArray()
            If arrArgs.All(Function(a) a IsNot Nothing) Then Return ciConstructor.Invoke(arrArgs)
        Next
        Throw New MissingMethodException(tTask.FullName & " has no constructor the service can call.")
    End Function
End Module
