' Sends booking confirmation and cancellation emails to the employee on a booking, and supplies
' small lookup helpers for floor names, security group IDs, desk and booking categories, floor
' scale, and file-path-to-URL conversion. Both senders read ProjectSettings from session under the
' project name plus "_Settings". Each checks whether its event is enabled, fills an HTML template
' from the _engine folder (or a one-line fallback) by replacing bracketed placeholders, and passes
' the result to SendEmailViaProvider. Provider errors and exceptions are written through
' RecordAction rather than raised, and a failure while logging is swallowed. Each lookup runs one
' parameterized query on the caller's open connection and reads only the first row.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Security.Cryptography
Imports System.IO
Imports HtmlAgilityPack
Imports System.Net.Mail
Imports System.Net.Mime
Imports Newtonsoft.Json

Partial Module _Misc
    ''' <summary>
    ''' Booking data arrives as two index-aligned arrays in jsonObj, "fieldname" and "fieldvalue".
    ''' Field names are compared in lower case and values are kept as given. Names not listed below
    ''' are ignored, and a repeated name keeps its last value.
    ''' </summary>
    Public Sub SendBookingNotification(ByVal sProjectName As String, ByVal cn As Object, ByVal session As System.Web.SessionState.HttpSessionState, ByVal request As System.Web.HttpRequest, ByVal sAppRoot As String, ByVal jsonObj As Object)
        Try
            Dim osettings As ProjectSettings = session(sProjectName & "_Settings")
            ' The list in emailnotificationevents takes precedence. When it is non-empty, its
            ' pipe-separated entries must contain "booking_created" exactly after lowercasing, so
            ' "Booking_Created|x" passes but an entry with surrounding spaces does not. Only when
            ' the list is empty does the bookingnotifications flag decide, and it must read "true"
            ' in any case.
            Dim sEvents As String = LCase(osettings.emailnotificationevents & "")
            If sEvents <> "" Then
                Dim eventList As String() = sEvents.Split("|"c)
                If Not eventList.Contains("booking_created") Then Exit Sub
            Else
                If LCase(osettings.bookingnotifications & "") <> "true" Then Exit Sub
            End If
            ' Despite the variable name, this holds the sender address. With no sender configured,
            ' no email is attempted and nothing is logged.
            Dim sHostname As String = Trim(osettings.smtpfromemail & "")
            If sHostname = "" Then Exit Sub
            'get booking attributes
            Dim sEmpID As String = ""
            Dim sTitle As String = ""
            Dim sDeskID As String = ""
            Dim sStartTime As String = ""
            Dim sEndTime As String = ""
            Dim sBookingType As String = ""
            Dim sRecurrence As String = ""
            Dim sRecurrenceType As String = ""
            For i As Object = 0 To jsonObj("fieldname").count - 1
                Dim fieldnames As String = LCase(jsonObj("fieldname")(i).value)
                ' Prefixing "" turns a null JSON value into an empty string instead of failing the
                ' assignment.
                Dim sVal As String = "" & jsonObj("fieldvalue")(i).value
                Select Case fieldnames
                    Case "employee_id"
                        sEmpID = sVal
                    Case "title"
                        sTitle = sVal
                    Case "desk_id"
                        sDeskID = sVal
                    Case "starttime"
                        sStartTime = sVal
                    Case "endtime"
                        sEndTime = sVal
                    Case "bookingtype"
                        sBookingType = sVal
                    Case "recurrence"
                        sRecurrence = sVal
                    Case "recurrence_type"
                        sRecurrenceType = sVal
                End Select
            Next
            ' An employee with no email address ends the method silently, without a log entry.
            Dim sBookingEmpEmail As String = GetEmpEmailFromID(sEmpID, cn)
            If sBookingEmpEmail = "" Then Exit Sub
            ' Get employee name and desk title
            Dim sEmpName As String = GetEmpNameFromID(sEmpID, cn)
            Dim sDeskName As String = GetDeskNameFromID(cn, sDeskID)
            Dim sDatePattern As String = GetProjectDatePattern(sProjectName, session, request)
            Dim sTimeFmt As String = GetProjectTimeFmt(sProjectName, session)
            ' Format booking start and end dates and times
            Dim sBookingStart As String = sStartTime
            Dim sBookingEnd As String = sEndTime
            ' A parseable value becomes the project date pattern plus the lowercased time format,
            ' for example "pm" instead of "PM". An unparseable value is shown exactly as it was
            ' received.
            If IsDate(sStartTime) Then
                sBookingStart = CDate(sStartTime).ToString(sDatePattern) & " " & LCase(CDate(sStartTime).ToString(sTimeFmt))
            End If
            If IsDate(sEndTime) Then
                sBookingEnd = CDate(sEndTime).ToString(sDatePattern) & " " & LCase(CDate(sEndTime).ToString(sTimeFmt))
            End If
            ' Format recurring booking text
            Dim sRecurrences As String = ""
            ' Only a bookingtype of exactly "recurrence" (case-sensitive) with a non-empty rule
            ' gets descriptive text. Every other booking shows "None".
            If sBookingType = "recurrence" AndAlso sRecurrence <> "" Then
                sRecurrences = FormatRecurrenceText(sRecurrence, sRecurrenceType)
            Else
                sRecurrences = "None"
            End If
            ' Prepare email message for employee
            Dim sTemplateFilePath As String = sAppRoot & "_engine\System_BookingConfirmationEmail.htm"
            Dim sMessage As String = ""
            If File.Exists(sTemplateFilePath) Then
                Dim objValReader As New StreamReader(sTemplateFilePath)
                sMessage = objValReader.ReadToEnd()
                objValReader.Close()
            Else
                ' Without a template, a one-line plain-text message is sent. It contains no
                ' placeholders, so the replacements below leave it unchanged.
                sMessage = "Booking Confirmed: " & sTitle & " - " & sDeskName & " - " & sBookingStart
            End If
            ' Placeholders are matched case-insensitively and every occurrence is replaced. Values
            ' are HTML-encoded so that booking text cannot inject markup into the template.
            sMessage = Replace(sMessage, "[title]", HttpUtility.HtmlEncode(sTitle), , , vbTextCompare)
            sMessage = Replace(sMessage, "[employee]", HttpUtility.HtmlEncode(sEmpName), , , vbTextCompare)
            sMessage = Replace(sMessage, "[desk]", HttpUtility.HtmlEncode(sDeskName), , , vbTextCompare)
            sMessage = Replace(sMessage, "[starttime]", HttpUtility.HtmlEncode(sBookingStart), , , vbTextCompare)
            sMessage = Replace(sMessage, "[endtime]", HttpUtility.HtmlEncode(sBookingEnd), , , vbTextCompare)
            sMessage = Replace(sMessage, "[recurrence]", HttpUtility.HtmlEncode(sRecurrences), , , vbTextCompare)
            ' Email message to employee
            Dim sSubject As String = "Booking Confirmed: " & sTitle

            ' Send email via configured provider
            Dim sError As String = SendEmailViaProvider(sBookingEmpEmail, osettings.smtpfromemail, sSubject, sMessage, osettings)
            ' An empty string from the provider means the send succeeded. Anything else is an
            ' error text to log.
            If sError <> "" Then
                RecordAction(sProjectName, cn, "Email", "Booking notification error: " & sError, request, session)
            End If
        Catch ex As Exception
            ' Logging is wrapped again so that a failure in RecordAction, such as a broken
            ' connection, cannot escape this method.
            Try
                RecordAction(sProjectName, cn, "Email", "Booking notification error: " & ex.Message, request, session)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Page supplies the session, request and server path here. Only the employee and a single
    ''' booking description (sLogBooking) are known, so sLogBooking serves as both the title and the
    ''' subject.
    ''' </summary>
    Public Sub SendBookingCancelNotification(ByVal sProjectName As String, ByVal cn As Object, ByVal page As System.Web.UI.Page, ByVal sEmpID As String, ByVal sLogBooking As String)
        Try
            Dim osettings As ProjectSettings = page.Session(sProjectName & "_Settings")
            Dim sEvents As String = LCase(osettings.emailnotificationevents & "")
            If sEvents <> "" Then
                Dim eventList As String() = sEvents.Split("|"c)
                ' The event gate works as in the confirmation sender but looks for
                ' "booking_cancelled".
                If Not eventList.Contains("booking_cancelled") Then Exit Sub
            Else
                If LCase(osettings.bookingnotifications & "") <> "true" Then Exit Sub
            End If
            Dim sHostname As String = Trim(osettings.smtpfromemail & "")
            If sHostname = "" Then Exit Sub
            Dim sBookingEmpEmail As String = GetEmpEmailFromID(sEmpID, cn)
            If sBookingEmpEmail = "" Then Exit Sub
            ' Get employee name
            Dim sEmpName As String = GetEmpNameFromID(sEmpID, cn)
            ' Prepare email message for employee
            Dim sTemplateFilePath As String = page.Server.MapPath("~") & "\" & "_engine\System_BookingCancellationEmail.htm"
            Dim sMessage As String = ""
            If File.Exists(sTemplateFilePath) Then
                Dim objValReader As New StreamReader(sTemplateFilePath)
                sMessage = objValReader.ReadToEnd()
                objValReader.Close()
            Else
                sMessage = "Booking Cancelled: " & sLogBooking
            End If
            sMessage = Replace(sMessage, "[title]", HttpUtility.HtmlEncode(sLogBooking), , , vbTextCompare)
            sMessage = Replace(sMessage, "[employee]", HttpUtility.HtmlEncode(sEmpName), , , vbTextCompare)
            ' The cancellation may share placeholders with the confirmation template. Desk, times
            ' and recurrence are not known here, so they are blanked rather than left visible in
            ' the email.
            sMessage = Replace(sMessage, "[desk]", "", , , vbTextCompare)
            sMessage = Replace(sMessage, "[starttime]", "", , , vbTextCompare)
            sMessage = Replace(sMessage, "[endtime]", "", , , vbTextCompare)
            sMessage = Replace(sMessage, "[recurrence]", "", , , vbTextCompare)
            ' Email message to employee
            Dim sSubject As String = "Booking Cancelled: " & sLogBooking
            ' Send email via configured provider
            Dim sError As String = SendEmailViaProvider(sBookingEmpEmail, osettings.smtpfromemail, sSubject, sMessage, osettings)
            If sError <> "" Then
                RecordAction(sProjectName, cn, "Email", "Booking cancellation notification error: " & sError, page.Request, page.Session)
            End If
        Catch ex As Exception
            Try
                RecordAction(sProjectName, cn, "Email", "Booking cancellation notification error: " & ex.Message, page.Request, page.Session)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Returns the floorname of the first matching row, or "" when the row is missing or the column
    ''' is null. When the ID is blank, the function result is never assigned, so the caller receives
    ''' Nothing instead of "".
    ''' </summary>
    Public Function GetFloorNameFromID(ByVal sFloorID As String, ByVal cn As Object) As String
        Dim sSQL As String
        Dim cmdRun As Object
        Dim rs As Object
        Dim sResult As String = ""
        If Trim(sFloorID) <> "" Then
            sSQL = "select * from [_Floors] where floor_id = @floorid"
            cmdRun = cn.CreateCommand
            cmdRun.CommandText = sSQL
            cmdRun.Parameters.AddWithValue("@floorid", sFloorID)
            rs = cmdRun.ExecuteReader
            If rs.Read = True Then
                sResult = "" & rs.Item("floorname")
            End If
            rs.Close()
            cmdRun.Dispose()
            GetFloorNameFromID = sResult
        End If
    End Function
    Public Function GetGroupIDFromName(ByVal sGroupName As String, ByVal cn As Object) As String
        Dim sSQL As String
        Dim cmdRun As Object
        Dim rs As Object
        Dim sResult As String = ""
        If Trim(sGroupName) <> "" Then
            ' The text returned by CollateNoCase for this connection is appended after the name
            ' comparison. A blank name skips the query and returns Nothing.
            sSQL = "select SecurityGroup_id from [_SecurityGroups] where [Security Group] = @groupname" & _Misc.CollateNoCase(cn)
            cmdRun = cn.CreateCommand
            cmdRun.CommandText = sSQL
            cmdRun.Parameters.AddWithValue("@groupname", sGroupName)
            rs = cmdRun.ExecuteReader
            If rs.Read = True Then
                sResult = "" & rs.Item("SecurityGroup_id")
            End If
            rs.Close()
            cmdRun.Dispose()
            GetGroupIDFromName = sResult
        End If
    End Function
    ''' <summary>
    ''' Looks up the desk row and returns its Category column. It follows the same empty, null and
    ''' blank-ID rules as GetFloorNameFromID.
    ''' </summary>
    Public Function GetCatNameFromDeskID(ByVal sDeskID As String, ByVal cn As Object) As String
        Dim sSQL As String
        Dim cmdRun As Object
        Dim rs As Object
        Dim sResult As String = ""
        If Trim(sDeskID) <> "" Then
            sSQL = "select * from [_Desks] where desk_id = @deskid"
            cmdRun = cn.CreateCommand
            cmdRun.CommandText = sSQL
            cmdRun.Parameters.AddWithValue("@deskid", sDeskID)
            rs = cmdRun.ExecuteReader
            If rs.Read = True Then
                sResult = "" & rs.Item("Category")
            End If
            rs.Close()
            cmdRun.Dispose()
            GetCatNameFromDeskID = sResult
        End If
    End Function
    ''' <summary>
    ''' Looks up the booking row and returns its Category column. It follows the same empty, null
    ''' and blank-ID rules as GetFloorNameFromID.
    ''' </summary>
    Public Function GetCatNameFromBookingID(ByVal sBookingID As String, ByVal cn As Object) As String
        Dim sSQL As String
        Dim cmdRun As Object
        Dim rs As Object
        Dim sResult As String = ""
        If Trim(sBookingID) <> "" Then
            sSQL = "select * from [_Bookings] where booking_id = @bookingid"
            cmdRun = cn.CreateCommand
            cmdRun.CommandText = sSQL
            cmdRun.Parameters.AddWithValue("@bookingid", sBookingID)
            rs = cmdRun.ExecuteReader
            If rs.Read = True Then
                sResult = "" & rs.Item("Category")
            End If
            rs.Close()
            cmdRun.Dispose()
            GetCatNameFromBookingID = sResult
        End If
    End Function
    Public Function ConvertPathToURL(ByVal sPath As String, ByVal page As System.Web.UI.Page, ByVal sRootPath As String) As String
        Dim sHostURL As String = page.Request.Url.AbsoluteUri
        sHostURL = sHostURL.Substring(0, sHostURL.LastIndexOf("/"))
        sHostURL = sHostURL.Substring(0, sHostURL.LastIndexOf("/"))
        ConvertPathToURL = (sHostURL & "/" & sPath.Replace(sRootPath, "")).Replace("\", "/").Replace(" ", "%20")
    End Function
    ''' <summary>
    ''' Returns 1.0 when no floor row matches or its floorscale is null. Otherwise it returns the
    ''' stored value converted to Double.
    ''' </summary>
    Public Function GetFloorScale(ByVal cn As Object, ByVal sFloorID As String) As Double
        Dim cmdRun As Object
        Dim rs As Object
        GetFloorScale = 1.0#
        Dim sSQL As String = "Select [floorscale] from [_floors] where floor_id = @floorid"
        cmdRun = cn.CreateCommand
        ' Adding the parameter before setting CommandText is harmless, because the parameter binds
        ' by name when the command executes.
        cmdRun.Parameters.AddWithValue("@floorid", sFloorID)
        cmdRun.CommandText = sSQL
        rs = cmdRun.ExecuteReader
        If rs.Read = True Then
            If IsDBNull(rs.Item("floorscale")) = False Then
                GetFloorScale = CDbl(rs.Item("floorscale"))
            End If
        End If
        rs.Close()
        cmdRun.Dispose()
    End Function
End Module
