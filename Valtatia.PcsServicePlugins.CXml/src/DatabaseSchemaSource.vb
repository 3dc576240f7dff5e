' Returns two XML database schemas as strings, each read from a resource embedded in this assembly
' through its own stream, so the calls share no state.
Imports System.IO
Imports PlantControlSystem.Service.DataContracts


Public Class DatabaseSchemaSource
    Implements IDatabaseSchemaSource

    Public Function GetPcsDatabaseSchemaXml() As String Implements IDatabaseSchemaSource.GetPcsDatabaseSchemaXml
        ' If no embedded resource has exactly this name, the stream is Nothing and the
        ' StreamReader constructor throws ArgumentNullException.
        Using stream As Stream = GetType(DatabaseSchemaSource).Assembly.GetManifestResourceStream("Valtatia.PcsServicePlugins.FreshoIntegration.PcsDatabase.xml")
            Using reader As New StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function


    Public Function GetSmsDatabaseSchemaXml() As String Implements IDatabaseSchemaSource.GetSmsDatabaseSchemaXml
        Using stream As Stream = GetType(DatabaseSchemaSource).Assembly.GetManifestResourceStream("Valtatia.PcsServicePlugins.FreshoIntegration.SmsDatabase.xml")
            Using reader As New StreamReader(stream)
                ' The encoding comes from a byte order mark if there is one, and is otherwise
                ' UTF-8.
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
End Class
