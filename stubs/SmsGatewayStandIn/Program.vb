' Stand-in for the SMS gateway's HTTP API: takes the send request that part 006's clsSMSBroadcast makes
' (one GET with username, password, from, to and message), checks the account, and "sends" the text to
' each valid number by writing it as a file; it answers one line per number, as the client reads it.
Imports System.Configuration

Public Module Program

    Public Sub Main()
        Dim sgGateway As New SmsGateway(ConfigurationManager.AppSettings("Username"), ConfigurationManager.AppSettings("Password"),
                                        Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("MessageFolder")))
        sgGateway.Serve(ConfigurationManager.AppSettings("Prefix"))
    End Sub

End Module

Public Class SmsGateway
    Private ReadOnly m_strUsername As String
    Private ReadOnly m_strPassword As String
    Private ReadOnly m_strMessageFolder As String

    Public Sub New(strUsername As String, strPassword As String, strMessageFolder As String)
        m_strUsername = strUsername
        m_strPassword = strPassword
        m_strMessageFolder = strMessageFolder
    End Sub

    ''' <summary>Answers requests on the prefix until the process ends.</summary>
    Public Sub Serve(strPrefix As String)
        Dim hlListener As New HttpListener()
        hlListener.Prefixes.Add(strPrefix)
        hlListener.Start()
        Console.WriteLine("SMS gateway stand-in listening on " & strPrefix)
        Do
            Dim hlcContext = hlListener.GetContext()
            Dim strAnswer = Send(hlcContext.Request.QueryString)
            Console.WriteLine("{0} -> {1}", hlcContext.Request.Url.AbsolutePath, strAnswer.Replace(vbLf, " | "))
            Dim arrBody = Text.Encoding.UTF8.GetBytes(strAnswer)
            hlcContext.Response.ContentType = "text/plain"
            hlcContext.Response.OutputStream.Write(arrBody, 0, arrBody.Length)
            hlcContext.Response.Close()
        Loop
    End Sub

    ''' <summary>"ERROR: …" for a refused request; else per number "OK: number:id" once the text is written, or "BAD: number: …".</summary>
    Private Function Send(nvcQuery As Specialized.NameValueCollection) As String
        If nvcQuery("username") <> m_strUsername OrElse nvcQuery("password") <> m_strPassword Then Return "ERROR: Username or password is incorrect"
        If String.IsNullOrEmpty(nvcQuery("message")) Then Return "ERROR: No message"
        If String.IsNullOrEmpty(nvcQuery("to")) Then Return "ERROR: No recipients"
        Directory.CreateDirectory(m_strMessageFolder)
        Dim lstLines As New List(Of String)
        For Each strNumber In nvcQuery("to").Split(","c)
            If strNumber.TrimStart("+"c).Length < 8 OrElse Not strNumber.TrimStart("+"c).All(AddressOf Char.IsDigit) Then
                lstLines.Add("BAD: " & strNumber & ": Invalid number")
                Continue For
            End If
            Dim strID = Guid.NewGuid().ToString("N")
            File.WriteAllText(Path.Combine(m_strMessageFolder, strID & ".txt"), "From: " & nvcQuery("from") & vbLf & "To: " & strNumber & vbLf & vbLf & nvcQuery("message"))
            lstLines.Add("OK: " & strNumber & ":" & strID)
        Next
        Return String.Join(vbLf, lstLines)
    End Function
End Class
