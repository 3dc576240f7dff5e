' Stands in for Microsoft SQL Server: the TDS data types of column metadata, rows, RPC parameters
' and bulk-load rows, read and written as SqlClient expects them.
Imports System.Numerics
Imports NpgsqlTypes

Public Class TdsType

    Public Tds As Byte
    Public Size As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Plp As Boolean
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly datBase1900 As New DateTime(1900, 1, 1)

    ''' <summary>Describes a column of a PostgreSQL result as the SQL Server type it stands for.</summary>
    Public Shared Function FromColumn(tType As Type, strPgType As String, lstValues As IEnumerable(Of Object)) As TdsType
        Dim strName As String = strPgType.ToLowerInvariant().Replace(", ", ",")
        Select Case tType
            Case GetType(Integer) : Return New TdsType With {.Tds = &H26, .Size = 4}
            Case GetType(Long) : Return New TdsType With {.Tds = &H26, .Size = 8}
            Case GetType(Short) : Return New TdsType With {.Tds = &H26, .Size = 2}
            Case GetType(Byte) : Return New TdsType With {.Tds = &H26, .Size = 1}
            Case GetType(Boolean) : Return New TdsType With {.Tds = &H68, .Size = 1}
            Case GetType(Double) : Return New TdsType With {.Tds = &H6D, .Size = 8}
            Case GetType(Single) : Return New TdsType With {.Tds = &H6D, .Size = 4}
            Case GetType(Guid) : Return New TdsType With {.Tds = &H24, .Size = 16}
            Case GetType(Byte()) : Return New TdsType With {.Tds = &HA5, .Size = &HFFFF, .Plp = True}
            Case GetType(TimeSpan) : Return New TdsType With {.Tds = &H29, .Scale = 7}
            Case GetType(DateTime)
                If strName = "date" Then Return New TdsType With {.Tds = &H28}
                ' Any timestamp is reported as datetime, with its fraction rounded to 1/300
                ' second. SQL Server reports a datetime2 column as datetime2.
                Return New TdsType With {.Tds = &H6F, .Size = 8}
            Case GetType(Decimal)
                ' Only numeric(19,4) is reported as money; smallmoney is never reported.
                If strName = "numeric(19,4)" Then Return New TdsType With {.Tds = &H6E, .Size = 8}
                Dim mtTypmod = RegularExpressions.Regex.Match(strName, "\((\d+),(\d+)\)")
                Dim intScale As Integer = 0
                If mtTypmod.Success Then
                    intScale = CInt(mtTypmod.Groups(2).Value)
                Else
                    For Each objValue In lstValues
                        If TypeOf objValue Is Decimal Then intScale = Math.Max(intScale, (Decimal.GetBits(CDec(objValue))(3) >> 16) And &HFF)
                    Next
                    If Not lstValues.Any() Then intScale = 10
                End If
                ' Precision is always 38. With no declared scale, the scale is the largest among
                ' the returned values, or 10 when there are none. SQL Server reports the column's
                ' declared precision and scale.
                Return New TdsType With {.Tds = &H6A, .Size = 17, .Precision = 38, .Scale = CByte(intScale)}
        End Select
        Dim mtLength = RegularExpressions.Regex.Match(strName, "^(character varying|character)\((\d+)\)$")
        ' Every other column is reported as nvarchar with the one fixed collation. A length over
        ' 4000, or no length, becomes nvarchar(max). SQL Server reports varchar, char and text
        ' columns as such.
        If mtLength.Success AndAlso CInt(mtLength.Groups(2).Value) <= 4000 Then Return New TdsType With {.Tds = &HE7, .Size = CInt(mtLength.Groups(2).Value) * 2}
        Return New TdsType With {.Tds = &HE7, .Size = &HFFFF, .Plp = True}
    End Function

    Public Sub WriteTypeInfo(bw As BinaryWriter)
        bw.Write(Tds)
        Select Case Tds
            Case &H26, &H68, &H6D, &H24, &H6E, &H6F : bw.Write(CByte(Size))
            Case &H6A : bw.Write(CByte(Size)) : bw.Write(Precision) : bw.Write(Scale)
            Case &H29 : bw.Write(Scale)
            Case &HE7 : bw.Write(CUShort(Size)) : bw.Write(Collation)
            Case &HA5 : bw.Write(CUShort(Size))
        End Select
    End Sub

    Public Sub WriteValue(bw As BinaryWriter, objValue As Object)
        Dim blnNull As Boolean = objValue Is Nothing OrElse TypeOf objValue Is DBNull
        If Plp Then
            If blnNull Then bw.Write(ULong.MaxValue) : Return
            Dim abData As Byte() = If(TypeOf objValue Is Byte(), DirectCast(objValue, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(objValue, Globalization.CultureInfo.InvariantCulture)))
            bw.Write(CULng(abData.Length))
            If abData.Length > 0 Then bw.Write(abData.Length) : bw.Write(abData)
            bw.Write(0)
            Return
        End If
        If Tds = &HE7 Then
            If blnNull Then bw.Write(UShort.MaxValue) : Return
            Dim abText As Byte() = Encoding.Unicode.GetBytes(CStr(objValue))
            bw.Write(CUShort(abText.Length)) : bw.Write(abText)
            Return
        End If
        If blnNull Then bw.Write(CByte(0)) : Return
        Select Case Tds
            Case &H26
                bw.Write(CByte(Size))
                Select Case Size
                    Case 1 : bw.Write(CByte(objValue))
                    Case 2 : bw.Write(CShort(objValue))
                    Case 4 : bw.Write(CInt(objValue))
                    Case Else : bw.Write(CLng(objValue))
                End Select
            Case &H68 : bw.Write(CByte(1)) : bw.Write(CByte(If(CBool(objValue), 1, 0)))
            Case &H6D
                bw.Write(CByte(Size))
                If Size = 4 Then bw.Write(CSng(objValue)) Else bw.Write(CDbl(objValue))
            Case &H24 : bw.Write(CByte(16)) : bw.Write(DirectCast(objValue, Guid).ToByteArray())
            Case &H6E
                Dim lngMoney As Long = CLng(Math.Round(CDec(objValue) * 10000D))
                bw.Write(CByte(8)) : bw.Write(CInt(lngMoney >> 32)) : bw.Write(CUInt(lngMoney And &HFFFFFFFFL))
            Case &H6F
                Dim datValue As DateTime = CDate(objValue)
                Dim intTicks As Long = CLng(Math.Round(datValue.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                Dim intDays As Integer = CInt((datValue.Date - datBase1900).TotalDays)
                If intTicks >= 25920000 Then intTicks = 0 : intDays += 1
                bw.Write(CByte(8)) : bw.Write(intDays) : bw.Write(CUInt(intTicks))
            Case &H28
                Dim intDays As Integer = CInt((CDate(objValue).Date - DateTime.MinValue).TotalDays)
                bw.Write(CByte(3)) : bw.Write(CByte(intDays And &HFF)) : bw.Write(CByte((intDays >> 8) And &HFF)) : bw.Write(CByte((intDays >> 16) And &HFF))
            Case &H29
                Dim lngTicks As Long = DirectCast(objValue, TimeSpan).Ticks
                bw.Write(CByte(5)) : bw.Write(BitConverter.GetBytes(lngTicks), 0, 5)
            Case &H6A
                Dim decValue As Decimal = Math.Round(CDec(objValue), Scale)
                Dim biMagnitude As BigInteger = BigInteger.Abs(New BigInteger(decValue * CDec(Math.Pow(10, Scale))))
                Dim abMagnitude(15) As Byte
                Dim abRaw As Byte() = biMagnitude.ToByteArray()
                Array.Copy(abRaw, abMagnitude, Math.Min(16, abRaw.Length))
                bw.Write(CByte(17)) : bw.Write(CByte(If(decValue < 0, 0, 1))) : bw.Write(abMagnitude)
        End Select
    End Sub

    ''' <summary>Reads a TYPE_INFO as SqlClient sends it in RPC parameters and bulk-load metadata.</summary>
    Public Shared Function ReadTypeInfo(br As BinaryReader) As TdsType
        Dim ttType As New TdsType With {.Tds = br.ReadByte()}
        Select Case ttType.Tds
            Case &H30, &H32 : ttType.Size = 1
            Case &H34 : ttType.Size = 2
            Case &H38, &H3B, &H7A, &H3A : ttType.Size = 4
            Case &H7F, &H3E, &H3C, &H3D : ttType.Size = 8
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 : ttType.Size = br.ReadByte()
            Case &H6A, &H6C : ttType.Size = br.ReadByte() : ttType.Precision = br.ReadByte() : ttType.Scale = br.ReadByte()
            Case &H29, &H2A, &H2B : ttType.Scale = br.ReadByte()
            Case &HE7, &HEF, &HA7, &HAF
                ' The five collation bytes are skipped, so they never affect how the value is
                ' decoded.
                ttType.Size = br.ReadUInt16() : br.ReadBytes(5) : ttType.Plp = ttType.Size = &HFFFF
            Case &HA5, &HAD
                ttType.Size = br.ReadUInt16() : ttType.Plp = ttType.Size = &HFFFF
            Case &H63, &H23 : ttType.Size = br.ReadInt32() : br.ReadBytes(5)
            Case &H22 : ttType.Size = br.ReadInt32()
            Case &HF1
                ttType.Plp = True
                If br.ReadByte() <> 0 Then
                    ' An xml parameter's schema information is read past and never checked.
                    br.ReadBytes(br.ReadByte() * 2) : br.ReadBytes(br.ReadByte() * 2) : br.ReadBytes(br.ReadUInt16() * 2)
                End If
        End Select
        Return ttType
    End Function

    ''' <summary>Reads one value of this type and returns it as the CLR value PostgreSQL takes, or DBNull.</summary>
    Public Function ReadValue(br As BinaryReader) As Object
        Dim abData As Byte()
        If Plp Then
            Dim ulTotal As ULong = br.ReadUInt64()
            If ulTotal = ULong.MaxValue Then Return DBNull.Value
            Using msData As New MemoryStream()
                Do
                    Dim intChunk As Integer = br.ReadInt32()
                    If intChunk = 0 Then Exit Do
                    msData.Write(br.ReadBytes(intChunk), 0, intChunk)
                Loop
                abData = msData.ToArray()
            End Using
        Else
            Dim intLength As Integer
            Select Case Tds
                Case &H30, &H32, &H34, &H38, &H3B, &H7A, &H3A, &H7F, &H3E, &H3C, &H3D : intLength = Size
                Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD : intLength = br.ReadUInt16() : If intLength = &HFFFF Then intLength = -1
                Case &H63, &H23, &H22 : intLength = br.ReadInt32()
                Case Else : intLength = br.ReadByte() : If intLength = 0 Then intLength = -1
            End Select
            If intLength < 0 Then Return DBNull.Value
            abData = br.ReadBytes(intLength)
        End If
        Select Case Tds
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case abData.Length
                    Case 1 : Return CShort(abData(0))
                    Case 2 : Return BitConverter.ToInt16(abData, 0)
                    Case 4 : Return BitConverter.ToInt32(abData, 0)
                    Case Else : Return BitConverter.ToInt64(abData, 0)
                End Select
            Case &H32, &H68 : Return abData(0) <> 0
            Case &H3B, &H3E, &H6D : Return If(abData.Length = 4, CDbl(BitConverter.ToSingle(abData, 0)), BitConverter.ToDouble(abData, 0))
            Case &H3C, &H7A, &H6E
                If abData.Length = 4 Then Return BitConverter.ToInt32(abData, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(abData, 0)) << 32) Or BitConverter.ToUInt32(abData, 4)) / 10000D
            Case &H3D, &H3A, &H6F
                If abData.Length = 4 Then Return datBase1900.AddDays(BitConverter.ToUInt16(abData, 0)).AddMinutes(BitConverter.ToUInt16(abData, 2))
                Return datBase1900.AddDays(BitConverter.ToInt32(abData, 0)).AddTicks(CLng(BitConverter.ToUInt32(abData, 4)) * 100000L \ 3L)
            Case &H28 : Return DateTime.MinValue.AddDays(abData(0) Or (CInt(abData(1)) << 8) Or (CInt(abData(2)) << 16))
            Case &H29 : Return New TimeSpan(ReadScaledTime(abData, 0, abData.Length))
            Case &H2A, &H2B
                ' For datetimeoffset, the two offset bytes are dropped and a plain DateTime is
                ' returned, so the offset SQL Server keeps is lost.
                Dim intTime As Integer = If(Tds = &H2B, abData.Length - 5, abData.Length - 3)
                Dim intDays As Integer = abData(intTime) Or (CInt(abData(intTime + 1)) << 8) Or (CInt(abData(intTime + 2)) << 16)
                Return DateTime.MinValue.AddDays(intDays).AddTicks(ReadScaledTime(abData, 0, intTime))
            Case &H6A, &H6C
                Dim abMagnitude(abData.Length - 1) As Byte
                Array.Copy(abData, 1, abMagnitude, 0, abData.Length - 1)
                Dim decValue As Decimal = CDec(New BigInteger(abMagnitude)) / CDec(Math.Pow(10, Scale))
                Return If(abData(0) = 0, -decValue, decValue)
            Case &H24 : Return New Guid(abData)
            Case &HE7, &HEF, &H63, &HF1 : Return Encoding.Unicode.GetString(abData)
            ' Non-Unicode text is always decoded as code page 1252. SQL Server uses the code page
            ' of the value's collation.
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1252).GetString(abData)
            Case Else : Return abData
        End Select
    End Function

    Private Function ReadScaledTime(abData As Byte(), intStart As Integer, intLength As Integer) As Long
        Dim lngValue As Long = 0
        For intIndex As Integer = intLength - 1 To 0 Step -1
            lngValue = (lngValue << 8) Or abData(intStart + intIndex)
        Next
        Return lngValue * CLng(Math.Pow(10, 7 - Scale))
    End Function

    ''' <summary>The PostgreSQL type a parameter of this type is sent as.</summary>
    Public Function PgType() As NpgsqlDbType
        Select Case Tds
            Case &H30, &H34 : Return NpgsqlDbType.Smallint
            Case &H38 : Return NpgsqlDbType.Integer
            Case &H7F : Return NpgsqlDbType.Bigint
            Case &H26 : Return If(Size = 8, NpgsqlDbType.Bigint, If(Size = 4, NpgsqlDbType.Integer, NpgsqlDbType.Smallint))
            Case &H32, &H68 : Return NpgsqlDbType.Boolean
            Case &H3B, &H3E, &H6D : Return NpgsqlDbType.Double
            Case &H3C, &H7A, &H6E, &H6A, &H6C : Return NpgsqlDbType.Numeric
            Case &H3D, &H3A, &H6F, &H2A, &H2B : Return NpgsqlDbType.Timestamp
            Case &H28 : Return NpgsqlDbType.Date
            Case &H29 : Return NpgsqlDbType.Time
            Case &H24 : Return NpgsqlDbType.Uuid
            Case &HA5, &HAD, &H22 : Return NpgsqlDbType.Bytea
            Case Else : Return NpgsqlDbType.Unknown
        End Select
    End Function

End Class
