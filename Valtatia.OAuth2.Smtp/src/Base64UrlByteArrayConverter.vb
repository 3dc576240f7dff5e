' Converts byte arrays to and from unpadded Base64Url JSON strings for Newtonsoft.Json, swapping
' '+' and '/' for '-' and '_' on write and reversing it on read.
Imports Newtonsoft.Json

''' <summary>
''' Base64 エンコードの文字列を Base64Url エンコードに変換する。
''' </summary>
Public Class Base64UrlByteArrayConverter
    Inherits JsonConverter(Of Byte())
    Public Overrides Sub WriteJson(writer As JsonWriter, value As Byte(), serializer As JsonSerializer)
        writer.WriteValue(Convert.ToBase64String(value).Replace("+", "-").Replace("/", "_").Replace("=", ""))
    End Sub

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Byte(), hasExistingValue As Boolean, serializer As JsonSerializer) As Byte()
        ' A JSON null reads as Nothing instead of failing.
        If reader.Value Is Nothing Then
            Return Nothing
        Else
            If reader.ValueType IsNot GetType(String) Then
                Throw New JsonSerializationException(String.Format("Unexpected token parsing byte array. Expected String, got {0}.", reader.TokenType))
            Else
                ' Padding is rebuilt from the length, e.g. 22 characters gives (4 - 2) Mod 4 = 2
                ' '=' and 24 gives none.
                Return Convert.FromBase64String(reader.Value.ToString.Replace("-", "+").Replace("_", "/") & New String("="c, ((4 - (reader.Value.ToString.Length Mod 4)) Mod 4)))
            End If
        End If
    End Function
End Class
