' Supplies two database schema XML documents as text read from resources embedded in this class's
' assembly; each public method passes a fixed resource name to one shared loader.
Imports PlantControlSystem.Service.DataContracts

Public Class DatabaseSchemaSource
    Implements IDatabaseSchemaSource

    Public Function GetPcsDatabaseSchemaXml() As String Implements IDatabaseSchemaSource.GetPcsDatabaseSchemaXml
        Return LoadSchema("Valtatia.Plugins.GeneralTasks.PCSDatabase.xml")
    End Function

    Public Function GetSmsDatabaseSchemaXml() As String Implements IDatabaseSchemaSource.GetSmsDatabaseSchemaXml
        Return LoadSchema("Valtatia.Plugins.GeneralTasks.SMSDatabase.xml")
    End Function

    Private Shared Function LoadSchema(ByVal strResource As String) As String
        ' The name must match the embedded resource exactly, namespace prefix included; an
        ' unmatched name yields Nothing, and the StreamReader constructor then throws
        ' ArgumentNullException.
        Using stream = GetType(DatabaseSchemaSource).Assembly.GetManifestResourceStream(strResource)
            Using reader As New IO.StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
End Class
