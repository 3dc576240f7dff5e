Imports System.IO
Imports Valtatia.Logging
Imports Valtatia.PcsServicePlugins.Garrolor

Public Class GarrolorTaskTests

    <Fact>
    Public Sub HostFindsAndRunsTheTaskUpToItsFirstDatabaseCall()
        Dim pcCatalog As New PcsServiceHost.PluginCatalog({AppDomain.CurrentDomain.BaseDirectory})
        Dim ptTask = pcCatalog.FindTask("GARROLOR Order/Deliveries Upload")
        Assert.NotNull(ptTask)
        Log.LogFile = Path.GetTempFileName()
        ' No database listens on port 1, so the task stops at its first database call and logs why.
        Dim hsSettings As New PcsServiceHost.HostSettings With {
            .SmsConnectionString = "Data Source=127.0.0.1,1;Initial Catalog=SMS;User ID=sa;Password=x;Connect Timeout=2",
            .PcsConnectionString = "Data Source=127.0.0.1,1;Initial Catalog=PCS;User ID=sa;Password=x;Connect Timeout=2"}
        PcsServiceHost.TaskRunner.RunAsync(pcCatalog, ptTask, New Dictionary(Of String, String) From {{"BaseUri", "http://127.0.0.1:1/"}}, hsSettings).Wait()
        Dim strLog = File.ReadAllText(Log.LogFile)
        Log.LogFile = Nothing
        Assert.Contains("Task Initialised", strLog)
        Assert.Contains("SqlException", strLog)
        Assert.DoesNotContain("Connected to SMS DB", strLog)
    End Sub

    <Fact>
    Public Sub BooleanParametersAcceptOnlyTheListedTokens()
        Dim dicParams As New Dictionary(Of String, String) From {{"A", "Yes"}, {"B", "0"}, {"C", "maybe"}}
        Assert.True(GetParamBool(dicParams, "A"))
        Assert.False(GetParamBool(dicParams, "B"))
        Assert.True(GetParamBool(dicParams, "Missing", True))
        Assert.Throws(Of ApplicationException)(Function() GetParamBool(dicParams, "C", True))
        Assert.Throws(Of ApplicationException)(Function() GetParamString(dicParams, "Missing"))
    End Sub

End Class
