' Property-only classes: JsonData holds one MSDataData, whose Action dictionary starts empty and
' maps string keys to ActionType records of three strings.
Imports System.Collections.Generic

Namespace PlantControlSystem
    Public Class JsonData
        Public Property data As MSDataData
    End Class

    Public Class MSDataData
        Public Property Action As New Dictionary(Of String, ActionType)
    End Class

    Public Class ActionType
        Public Property Transfers As String
        Public Property SubOperations As String
        Public Property Orders As String
    End Class
End Namespace
