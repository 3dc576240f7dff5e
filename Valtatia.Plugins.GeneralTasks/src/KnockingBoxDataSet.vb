''' <summary>
''' The kill buffer report's data set, which the Clear Kill Buffer task fills with the KnockingBox rows.
''' </summary>
Public Class KnockingBoxDataSet
    Inherits DataSet

    Public Sub New()
        MyBase.New("KnockingBoxDataSet")
    End Sub

End Class
