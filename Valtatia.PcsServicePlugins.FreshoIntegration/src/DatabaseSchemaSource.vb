' Reads two XML schema documents embedded in this assembly as resources and returns each whole as
' a string.
Imports PlantControlSystem.Service.DataContracts

Public Class DatabaseSchemaSource
    Implements IDatabaseSchemaSource

    Public Function GetPcsDatabaseSchemaXml() As String Implements IDatabaseSchemaSource.GetPcsDatabaseSchemaXml
        ' The name must match the embedded resource exactly; otherwise the stream is Nothing and
        ' the StreamReader constructor throws ArgumentNullException.
        Using stream = GetType(DatabaseSchemaSource).Assembly.GetManifestResourceStream("Valtatia.PcsServicePlugins.FreshoIntegration.PCSDatabase.xml")
            Using reader = New IO.StreamReader(stream)
                Return reader.ReadToEnd
            End Using
        End Using
    End Function

    Public Function GetSmsDatabaseSchemaXml() As String Implements IDatabaseSchemaSource.GetSmsDatabaseSchemaXml
        ' The reader decodes as UTF-8 unless a byte order mark says otherwise.
        Using stream = GetType(DatabaseSchemaSource).Assembly.GetManifestResourceStream("Valtatia.PcsServicePlugins.FreshoIntegration.SMSDatabase.xml")
            Using reader = New IO.StreamReader(stream)
                Return reader.ReadToEnd
            End Using
        End Using
    End Function
End Class
