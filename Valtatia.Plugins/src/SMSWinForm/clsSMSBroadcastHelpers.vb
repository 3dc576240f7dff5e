' Sends a daily SMS reminder to the company contacts that are scheduled for the current weekday.
' The constructor only stores two connection strings and an optional parameter dictionary.
' SendSMSReminder then opens the SMS database and loads the broadcast contacts through
' clsSMSCompanyContact, then filters them by today's weekday flag. It reads the API credentials,
' sender and message template from clsSMSConfig, then sends one personalised message per contact
' through a single clsSMSBroadcast instance. A failure for one contact is logged and the loop
' moves on, while any other failure is logged once and never rethrown.
Imports Valtatia.Logging
Imports System
Imports System.Data
Imports System.Data.SqlClient

Namespace SMSWinForm
Public Class clsSMSBroadcastHelpers

    Dim m_strConnectionString_PCS As String = ""
    Dim m_strConnectionString_SMS As String = ""
    ''' <summary>
    ''' Optional per-run settings keyed by lowercase names such as "customtextmon" or "customtext".
    ''' It may stay Nothing, so every read checks for that first.
    ''' </summary>
    Dim m_dicParameters As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Only stores its arguments; no connection is opened until SendSMSReminder runs.
    ''' </summary>
    Public Sub New(ByVal strPCSConnection As String, ByVal strSMSConnection As String, Optional ByVal dicParameters As Dictionary(Of String, String) = Nothing)
        Me.m_strConnectionString_PCS = strPCSConnection
        Me.m_strConnectionString_SMS = strSMSConnection
        Me.m_dicParameters = dicParameters
    End Sub

    ''' <summary>
    ''' Returns nothing and reports outcomes only through Log. The outer handler catches failures
    ''' from opening the connection or loading contacts, so callers never see an exception.
    ''' </summary>
    Public Sub SendSMSReminder()
        Dim dt_broadCast As DataTable
        Dim intNoOfRecords As Integer
        Dim rowArr() As DataRow = Nothing

        Try
            Using conn_sms As New SqlConnection(m_strConnectionString_SMS)
                conn_sms.Open()

                ' The whole broadcast list is fetched once, and the weekday filtering happens in
                ' memory through DataTable.Select below.
                dt_broadCast = clsSMSCompanyContact.GetCompanyContactSMSBroadCast(conn_sms)
                intNoOfRecords = dt_broadCast.Rows.Count()

                Log.LogInfo("Start Sending SMS Reminder to " & intNoOfRecords.ToString & " Customer(s)")
                ' When there are zero rows, no configuration is read and only the start and finish
                ' messages are logged.
                If intNoOfRecords > 0 Then

                    ' Uses the local clock. Each case picks the rows whose weekday column equals 1
                    ' and the matching weekday text. For example, a Wednesday selects rows with
                    ' CompanyContactWednesday = 1 and the value under "customtextwed".
                    Dim intToday As DayOfWeek = Date.Now.DayOfWeek
                    Dim customtext As String = ""
                    Select Case intToday
                        Case DayOfWeek.Sunday
                            rowArr = dt_broadCast.Select("CompanyContactSunday = 1")
                            If Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("customtextsun") Then customtext = m_dicParameters("customtextsun")
                        Case DayOfWeek.Monday
                            rowArr = dt_broadCast.Select("CompanyContactMonday = 1")
                            If Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("customtextmon") Then customtext = m_dicParameters("customtextmon")
                        Case DayOfWeek.Tuesday
                            rowArr = dt_broadCast.Select("CompanyContactTuesday = 1")
                            If Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("customtexttue") Then customtext = m_dicParameters("customtexttue")
                        Case DayOfWeek.Wednesday
                            rowArr = dt_broadCast.Select("CompanyContactWednesday = 1")
                            If Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("customtextwed") Then customtext = m_dicParameters("customtextwed")
                        Case DayOfWeek.Thursday
                            rowArr = dt_broadCast.Select("CompanyContactThursday = 1")
                            If Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("customtextthu") Then customtext = m_dicParameters("customtextthu")
                        Case DayOfWeek.Friday
                            rowArr = dt_broadCast.Select("CompanyContactFriday = 1")
                            If Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("customtextfri") Then customtext = m_dicParameters("customtextfri")
                        Case DayOfWeek.Saturday
                            rowArr = dt_broadCast.Select("CompanyContactSaturday = 1")
                            If Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("customtextsat") Then customtext = m_dicParameters("customtextsat")
                    End Select

                    ' Select returns an empty array when no contact is flagged for today, and that
                    ' also skips the rest of the configuration and sending.
                    If Not rowArr Is Nothing AndAlso rowArr.Length > 0 Then

                        Dim username As String = Valtatia.Plugins.SMSWinForm.clsSMSConfig.GetValue(conn_sms, "SMSBroadcastAPIUser", "")
                        ' Each config value is turned into an empty string when Nothing, so the
                        ' later Length, Trim and Replace calls never run on Nothing.
                        If username Is Nothing Then username = ""

                        Dim password As String = Valtatia.Plugins.SMSWinForm.clsSMSConfig.GetValue(conn_sms, "SMSBroadcastAPIPassword", "")
                        If password Is Nothing Then password = ""
                        ' The stored password goes through DESDecryptString only when it is
                        ' non-empty.
                        If password.Length > 0 Then password = DESDecryptString(password)

                        Dim from As String = Valtatia.Plugins.SMSWinForm.clsSMSConfig.GetValue(conn_sms, "SMSBroadcastFrom", "Valtatia SMS")
                        If from Is Nothing Then from = ""

                        Dim content As String = Valtatia.Plugins.SMSWinForm.clsSMSConfig.GetValue(conn_sms, "SMSBroadcastContent", "")
                        If content Is Nothing Then content = ""

                        ' The generic "customtext" is a fallback, used only when the weekday entry
                        ' is missing, empty or whitespace.
                        If customtext.Trim.Length = 0 AndAlso Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("customtext") Then
                            customtext = m_dicParameters("customtext")
                        End If

                        ' One client is configured once here and reused for every recipient.
                        Dim objSMSBroadcast As New Valtatia.Plugins.SMSWinForm.clsSMSBroadcast

                        objSMSBroadcast.APIURL = Valtatia.Plugins.SMSWinForm.clsSMSConfig.GetValue(conn_sms, "SMSBroadcastAPIURL", "")
                        objSMSBroadcast.Username = username
                        objSMSBroadcast.Password = password
                        objSMSBroadcast.From = from

                        Dim strMOBILE As String
                        Dim strMessageHTML As String

                        ' An empty or whitespace-only template stops the whole run with one error
                        ' log, so no blank messages are sent.
                        If content.Trim.Length > 0 Then

                            For Each currentRow As DataRow In rowArr
                                Try
                                    ' Concatenating "" turns a DBNull field into an empty string,
                                    ' so a missing name does not throw.
                                    Dim strCompanyContactFirstName As String = currentRow("CompanyContactFirstName") & ""
                                    Dim strCompanyContactLastName As String = currentRow("CompanyContactLastName") & ""
                                    Dim strCompanyName As String = currentRow("CompanyName") & ""

                                    strMOBILE = currentRow("CompanyContactMobile") & ""
                                    ' Falls back to the contact number when the mobile field is
                                    ' blank.
                                    If strMOBILE.Trim.Length = 0 Then strMOBILE = currentRow("CompanyContactNo") & ""

                                    If strMOBILE.Trim.Length > 0 Then
                                        ' Semicolons become commas and spaces are removed. For
                                        ' example, "0400 111 222; 0400 333 444" becomes
                                        ' "0400111222,0400333444" and is passed to Send as one
                                        ' string.
                                        strMOBILE = strMOBILE.Replace(";", ",")
                                        strMOBILE = strMOBILE.Replace(" ", "")

                                        strMessageHTML = content
                                        ' Names and company are substituted before [CustomText],
                                        ' so placeholder tokens inside the custom text itself stay
                                        ' literal.
                                        strMessageHTML = strMessageHTML.Replace("[FirstName]", strCompanyContactFirstName)
                                        strMessageHTML = strMessageHTML.Replace("[LastName]", strCompanyContactLastName)
                                        strMessageHTML = strMessageHTML.Replace("[Company]", strCompanyName)
                                        strMessageHTML = strMessageHTML.Replace("[CustomText]", customtext)
                                        ' CRLF pairs and the [CRLF] token both become a single CR.
                                        strMessageHTML = strMessageHTML.Replace(vbCrLf, vbCr)
                                        strMessageHTML = strMessageHTML.Replace("[CRLF]", vbCr)

                                        objSMSBroadcast.Send(strMOBILE, strMessageHTML)
                                        Log.LogInfo("Sent SMS Reminder Successfully. Customer '" & strCompanyName & "' (" & strCompanyContactFirstName & " - " & strMOBILE & ") ")
                                    Else
                                        Log.LogError("Error in sending SMS Reminder. Customer '" & strCompanyName & "' has no mobile number in Company Contact")
                                    End If

                                Catch ex As Exception
                                    Log.LogError("Error in sending SMS Reminder. " & ex.Message)
                                End Try

                            Next

                        Else
                            Log.LogError("SMS Content is Empty!")
                        End If

                    End If
                End If

                ' The Using block would also dispose the connection, so this explicit Close only
                ' makes the order visible before the finish message.
                conn_sms.Close()
                Log.LogInfo("Finish Sending SMS Reminder.")
            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try
    End Sub

End Class
End Namespace
