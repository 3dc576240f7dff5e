' Stand-in for PCSRemoteSync.exe, the site's outside sync program that pulls remote site order data and settings
' from HQ's database into this site's, which can't be had: it only logs, to the console and to PCSRemoteSync.log
' beside itself, that it was started, from where and with what arguments.
Public Module Program

    Public Sub Main(arrArgs As String())
        Dim strLine = $"{Date.Now:yyyy-MM-dd HH:mm:ss} PCSRemoteSync stand-in started in {Environment.CurrentDirectory} with arguments: {String.Join(" ", arrArgs)}"
        Console.WriteLine(strLine)
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PCSRemoteSync.log"), strLine & Environment.NewLine)
    End Sub

End Module
