''' <summary>
''' Supplies the PCS and SMS database schema XML as text by reading resources embedded in this
''' plugin's assembly; each call opens and fully reads a fresh stream, keeping no state.
''' </summary>
Public Class DatabaseSchemaSource
    Implements PlantControlSystem.Service.DataContracts.IDatabaseSchemaSource

    Public Function GetPcsDatabaseSchemaXml() As String Implements PlantControlSystem.Service.DataContracts.IDatabaseSchemaSource.GetPcsDatabaseSchemaXml
        ' If the resource name matches no embedded resource, the stream is Nothing and the
        ' StreamReader constructor throws ArgumentNullException.
        Using xsdStream As IO.Stream = GetType(DatabaseSchemaSource).Assembly.GetManifestResourceStream("Valtatia.PcsServicePlugins.SyleTia.PCSDatabase.xml")
            Using reader As New IO.StreamReader(xsdStream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Public Function GetSmsDatabaseSchemaXml() As String Implements PlantControlSystem.Service.DataContracts.IDatabaseSchemaSource.GetSmsDatabaseSchemaXml
        Using xsdStream As IO.Stream = GetType(DatabaseSchemaSource).Assembly.GetManifestResourceStream("Valtatia.PcsServicePlugins.SyleTia.SMSDatabase.xml")
            Using reader As New IO.StreamReader(xsdStream)
                ' The reader's default encoding detection applies; the whole resource is returned
                ' as one string.
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
End Class
