' Reads a DER-encoded byte array as a series of tag, length and contents triples, and turns OID
' contents into an Oid. Each reader holds the source array and one forward-only position.
' ReadNextValue, SkipByte and the private ReadByte, ReadLength and ReadBytes all advance that
' shared position, and any read past the end throws IndexOutOfRangeException. The RawValue of a
' SEQUENCE or SET still holds its children's encodings, which another reader over that array can
' walk. GetOidFromDerValue takes such a RawValue directly and needs no reader.
Imports System.Security.Cryptography


Public Class Asn1DerReader

    ''' <summary>
    ''' Only single-byte tags are modelled; ReadNextValue stores whatever byte it reads, so a Tag
    ''' can hold a number that has no named member here.
    ''' </summary>
    Public Enum TagIdentifier As Byte
        TagBool = &H1
        TagInt = &H2
        TagBitString = &H3
        TagOctetString = &H4
        TagNull = &H5
        TagOid = &H6
        TagUtf8Str5ing = &HC
        TagPrintableString = &H13
        TagTeletexString = &H14
        TagIA5String = &H16
        TagBMPString = &H1E
        TagSequence = &H30
        TagSet = &H31
    End Enum

    ''' <summary>
    ''' Holds the result of one ReadNextValue call; Length equals RawValue's element count because
    ''' both come from the same decoded length.
    ''' </summary>
    Public Class DerValue
        Public ReadOnly Property Tag As TagIdentifier
        Public ReadOnly Property Length As Integer
        Public ReadOnly Property RawValue As Byte()

        Public Sub New(ByVal tiTag As TagIdentifier, ByVal intLength As Integer, ByVal abytRawValue As Byte())
            _Tag = tiTag
            _Length = intLength
            _RawValue = abytRawValue
        End Sub
    End Class


    Private ReadOnly m_abytSource As Byte()
    ''' <summary>
    ''' Index of the next unread byte; it only ever grows, so a reader cannot rewind and can be read
    ''' through only once.
    ''' </summary>
    Private m_intReadPos As Integer

    Public ReadOnly Property EndOfData As Boolean
        Get
            Return m_intReadPos >= m_abytSource.Length
        End Get
    End Property

    Public Sub New(ByVal abytAsn1Data As Byte())
        m_abytSource = abytAsn1Data
        m_intReadPos = 0
    End Sub

    ''' <summary>
    ''' Consumes one byte without returning it, with the same end-of-data check as every other read.
    ''' </summary>
    Public Sub SkipByte()
        ReadByte()
    End Sub

    ''' <summary>
    ''' Reads the identifier, the length and the contents in that order; the contents are copied
    ''' into a new array by ReadBytes.
    ''' </summary>
    Public Function ReadNextValue() As DerValue
        Dim tiTagName As TagIdentifier = ReadByte()
        Dim intLength As Integer = ReadLength()
        Dim abytRawValue As Byte() = ReadBytes(intLength)

        Return New DerValue(tiTagName, intLength, abytRawValue)
    End Function

    ''' <summary>
    ''' Long-form example: bytes 82 01 00 give a count of 2 and then the big-endian length 256,
    ''' while a first byte such as 05 is the length itself.
    ''' </summary>
    Private Function ReadLength() As Integer
        Dim intResult As Integer
        Dim currentByte As Byte = ReadByte()
        '' If length is > 127, it is expressed as the number
        '' of bytes required to hold the length, followed by
        '' the length itself.
        If (currentByte And &H80) = &H80 Then
            Dim byteCount As Integer = currentByte And &H7F
            intResult = 0
            For counter As Integer = 0 To byteCount - 1
                intResult <<= 8
                intResult = intResult Or ReadByte()
            Next
        Else
            intResult = currentByte
        End If

        Return intResult
    End Function

    Private Function ReadByte() As Byte
        If m_intReadPos + 1 > m_abytSource.Length Then
            Throw New IndexOutOfRangeException("Ran out of data reading ASN.1 DER")
        End If

        Dim bytResult As Byte = m_abytSource(m_intReadPos)
        m_intReadPos += 1
        Return bytResult
    End Function

    Private Function ReadBytes(ByVal intLength As Integer) As Byte()
        If m_intReadPos + intLength > m_abytSource.Length Then
            Throw New IndexOutOfRangeException("Ran out of data reading ASN.1 DER")
        End If

        ' A zero length gives an upper bound of -1, which is an empty array, so a NULL value
        ' decodes to an empty RawValue.
        Dim abytResult(intLength - 1) As Byte

        Array.Copy(m_abytSource, m_intReadPos, abytResult, 0, intLength)
        m_intReadPos += intLength

        Return abytResult
    End Function

    ''' <summary>
    ''' Needs at least one byte, because the first byte is indexed before any length check. The loop
    ''' stops at the array end as well as at a clear high bit, so a last byte that still has the
    ''' high bit set simply ends the final number.
    ''' </summary>
    Public Shared Function GetOidFromDerValue(ByVal abytRawValue As Byte()) As Oid
        Dim currentPosition As Integer
        '' The int value is a tiny ASN.1 int parser. When parsing a list
        '' of numbers, if the high bit is set on a number, it means the
        '' next byte also becomes part of the number.
        Dim sb As New List(Of String)
        currentPosition = 0
        ' Per ASN.1, the first value is special, and combines the
        ' first two values (40 * value1 + value2)
        Dim currentValue As Byte = abytRawValue(currentPosition)
        Dim firstValue As ULong = 0
        Do
            currentValue = abytRawValue(currentPosition)
            firstValue = (firstValue << 7) Or (currentValue And &H7FUL)
            currentPosition += 1
        Loop While currentPosition < abytRawValue.Length AndAlso (currentValue And &H80) <> 0
        ' The first number packs two arcs: 42 splits into 1 and 2, while 100 is at least 80 and
        ' becomes 2 and 20.
        If firstValue < 80UL Then
            sb.Add((firstValue \ 40UL).ToString())
            sb.Add((firstValue Mod 40UL).ToString())
        Else
            sb.Add("2")
            sb.Add((firstValue - 80UL).ToString())
        End If

        While currentPosition < abytRawValue.Length
            currentValue = abytRawValue(currentPosition)
            ' A byte up to 127 is a whole arc on its own; otherwise 7-bit groups are accumulated,
            ' e.g. 86 48 gives 6 * 128 + 72 = 840.
            If currentValue <= 127 Then
                sb.Add(currentValue)
                currentPosition += 1
            Else
                Dim realValue As ULong = 0
                ' More than 1 byte needed to represent this value
                Do
                    currentValue = abytRawValue(currentPosition)
                    ' Add seven bits worth of value in
                    realValue = (realValue << 7) Or currentValue And &H7F
                    currentPosition += 1
                Loop While currentPosition < abytRawValue.Length AndAlso (currentValue And &H80) <> 0
                sb.Add(realValue)
            End If
        End While

        Dim result As New Oid(String.Join(".", sb))
        Return result
    End Function
End Class
