' Breaks a one-line Australian address into street part, suburb, state code, postcode and country
' with one shared regular expression. Parse wraps the pieces in a Result whose Success flag tells
' whether the pattern matched.
Imports System.Text.RegularExpressions

Public Class AddressParser
    Private Shared ReadOnly __parse As New Regex("^(?<address>.*?)(?:,\s*)?(?<suburb>[A-Za-z\s\.\-]+?),?\s*(?<state>NSW|VIC|QLD|WA|SA|TAS|NT|ACT),?\s*(?:(?<post_code>\d{4}))?,?\s*(?:(?<country>Australia))?$")
    Public Class Result
        Public ReadOnly Property Success As Boolean
        Public Property Address As String
        Public Suburb As String
        Public Property State As String
        Public Property PostCode As String
        Public Property Country As String
        Friend Sub New(success As Boolean, address As String, suburb As String, state As String, postCode As String, country As String)
            _Success = success
            Me.Address = address
            Me.Suburb = suburb
            Me.State = state
            Me.PostCode = postCode
            Me.Country = country
        End Sub
    End Class
    Public Shared Function Parse(address As String) As Result
        Dim m As Match = __parse.Match(address)
        ' When nothing matches, the whole input stays in Address and the other parts are Nothing,
        ' so callers must check Success first.
        If Not m.Success Then Return New Result(False, address, Nothing, Nothing, Nothing, Nothing)
        ' An optional postcode or country that is absent comes back as an empty string, not
        ' Nothing.
        Return New Result(True, m.Groups("address").Value.Trim(), m.Groups("suburb").Value.Trim(), m.Groups("state").Value.Trim(), m.Groups("post_code").Value.Trim(), m.Groups("country").Value.Trim())
    End Function
End Class
