' Stand-in for the plant control system's Windows service: "list" shows every plug-in task, "run" runs
' one task by name once, with Key=Value parameters, on the services configured in PcsServiceHost.exe.config.
Imports System.Globalization
Imports Valtatia.Logging

Public Module Program

    ''' <summary>
    ''' It runs as a console program that handles one command and exits with 0, 1 or 2. A Windows
    ''' service, by contrast, is started by the Service Control Manager and keeps running until it
    ''' is stopped.
    ''' </summary>
    Public Function Main(arrArgs As String()) As Integer
        Dim hsSettings = HostSettings.Load()
        ' The site's culture, before the plug-ins load, for every thread of the service.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo(hsSettings.Culture)
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        Log.LogFile = hsSettings.LogFile
        Dim pcCatalog As New PluginCatalog(hsSettings.PluginFolders)
        If arrArgs.Length = 1 AndAlso arrArgs(0) = "list" Then
            PrintList(pcCatalog)
            Return 0
        End If
        If arrArgs.Length < 2 OrElse arrArgs(0) <> "run" Then
            Console.Error.WriteLine("Usage: PcsServiceHost list | run ""<task name>"" [Key=Value ...]")
            Return 2
        End If
        Dim ptTask = pcCatalog.FindTask(arrArgs(1))
        If ptTask Is Nothing Then
            Console.Error.WriteLine("No task named ""{0}"". Run ""list"" to see the tasks.", arrArgs(1))
            Return 2
        End If
        Dim dicParameters = arrArgs.Skip(2).Select(Function(a) a.Split({"="c}, 2)).ToDictionary(Function(kv) kv(0), Function(kv) If(kv.Length > 1, kv(1), ""))
        Try
            Log.LogInfo("PcsServiceHost", "Running """ & ptTask.Name & """")
            TaskRunner.RunAsync(pcCatalog, ptTask, dicParameters, hsSettings).GetAwaiter().GetResult()
            Log.LogInfo("PcsServiceHost", "Finished """ & ptTask.Name & """")
            Return 0
        Catch ex As Exception
            Log.LogError("PcsServiceHost", "Task """ & ptTask.Name & """ failed", ex)
            Return 1
        End Try
    End Function

    Private Sub PrintList(pcCatalog As PluginCatalog)
        For Each asmPlugin In pcCatalog.Assemblies
            Console.WriteLine("== " & asmPlugin.GetName().Name)
            For Each dssSource In PluginCatalog.SchemaSources(asmPlugin)
                For Each strDatabase In {"PCS", "SMS"}
                    Dim strXml = If(strDatabase = "PCS", dssSource.GetPcsDatabaseSchemaXml(), dssSource.GetSmsDatabaseSchemaXml())
                    If String.IsNullOrWhiteSpace(strXml) Then Continue For
                    Dim lstTables = XElement.Parse(strXml).Elements("Table").Select(Function(t) t.@Name).ToList()
                    If lstTables.Count > 0 Then Console.WriteLine("   {0} schema: {1}", strDatabase, String.Join(", ", lstTables))
                Next
            Next
            For Each ptTask In pcCatalog.Tasks.Where(Function(t) t.TaskType.Assembly Is asmPlugin).OrderBy(Function(t) t.Name)
                Console.WriteLine("Task: " & ptTask.Name)
                If Not String.IsNullOrWhiteSpace(ptTask.Description) Then Console.WriteLine("   " & ptTask.Description.Trim().Replace(vbLf, vbLf & "   "))
                For Each stpParam In ptTask.Params
                    Console.WriteLine("   - {0} [{1}] {2}{3}: {4}", stpParam.Name, stpParam.Group, stpParam.ParamType?.Name, If(stpParam.Mandatory, ", mandatory", ""), stpParam.Description)
                Next
            Next
        Next
    End Sub
End Module
