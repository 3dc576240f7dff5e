''' <summary>
''' Holds a price level name and an integer value, defaulting to empty and zero.
''' </summary>
Public Class PriceLevelItem

    Property FreshoPriceLevelName As String = String.Empty
    Property Value As Integer = 0

End Class
