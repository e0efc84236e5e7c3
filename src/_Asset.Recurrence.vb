Option Strict On
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Web.Http
Imports System.Net.Http
Imports System.Data
Imports System.Math

Partial Module _Asset

    Public Function DoesRecurMatchDate(dtDate As DateTime, sRecurrence As String, sRecurType As String, sRecurStart As String, sRecurEnd As String, sExceptions As String) As Boolean
        ' The fixed yyyy-MM-dd form lets plain string comparison order dates, so start and end
        ' must use the same form.
        Dim sDate = dtDate.ToString("yyyy-MM-dd")

        ' must fall on or after start if supplied
        If sRecurStart <> "" AndAlso sDate < sRecurStart Then
            Return False
        End If

        ' must fall on or before end if supplied
        If sRecurEnd <> "" AndAlso sDate > sRecurEnd Then
            Return False
        End If

        ' exceptions
        If sExceptions <> "" Then
            ' Entries are matched exactly, with no trimming, so each must be yyyy-MM-dd with no
            ' spaces.
            If sExceptions.Split(","c).ToList().IndexOf(sDate) > -1 Then Return False
        End If

        ' default to weekly
        If sRecurType = "" Then sRecurType = "weekly"

        ' check weekly
        If sRecurType = "weekly" Then
            ' Day codes must match GetDayCodeFromDate exactly, with the same case and no spaces.
            Dim lsDayCodes As List(Of String) = sRecurrence.Split(","c).ToList()
            Dim sDayCode = GetDayCodeFromDate(dtDate)
            Return (lsDayCodes.IndexOf(sDayCode) > -1)

            ' check fortnightly
        ElseIf sRecurType = "biweekly" Then
            Dim lsDayCodes As List(Of String) = sRecurrence.Split(","c).ToList()
            Dim sDayCode = GetDayCodeFromDate(dtDate)

            ' false if doesn't fall on the day at all
            If lsDayCodes.IndexOf(sDayCode) = -1 Then Return False

            ' falls on day of week, now we need to check if it's a fortnight that has it.
            ' this is a bit clunky, we're going by recurStart as never having a week, and going forward from there.
            ' the alternative beats my while braincells so it gets this solution...
            If sRecurStart <> "" AndAlso IsDate(sRecurStart) Then
                Dim dtStart As DateTime = CType(sRecurStart, Date)
                ' This holds whole weeks from the start, not days. For example, 14 days after the
                ' start gives 2, which is even, so it matches; 7 days after gives 1, which does
                ' not.
                Dim daysSinceStart As Integer = CInt(Floor((dtDate - dtStart).TotalDays / 7))
                Return (daysSinceStart Mod 2 = 0)
            Else
                ' no start date, assume this week
                Return True
            End If

            ' check monthly
        ElseIf sRecurType = "monthly" Then
            ' should be a day of month
            Dim iDay As Integer = 0
            Integer.TryParse(sRecurrence, iDay)
            If iDay > 0 Then
                ' A day such as 31 only matches in months that have that day.
                Return (dtDate.Day = iDay)
            Else
                Return False
            End If
        Else
            ' unknown recurType or no recurrence.
            Return False

        End If
    End Function

    Public Function FormatRecurrenceText(sRecurrence As String, sRecurType As String) As String
        ' recurrence into simple language that the end user can understand.
        ' recurrence is a list of day codes separated by commas
        ' day codes are two letter codes; Su, Mo, Tu, We, Th, Fr, Sa
        sRecurrence = Trim(If((sRecurrence), ""))
        ' The type is trimmed and lower-cased here, and a null type or recurrence counts as empty.
        sRecurType = LCase(Trim(If((sRecurType), "")))
        If sRecurType = "" Then sRecurType = "weekly"

        If sRecurType = "monthly" Then
            ' months are easy
            Dim iDay As Integer = 0
            If Integer.TryParse(sRecurrence, iDay) AndAlso iDay > 0 Then
                Return "Monthly: day " & CStr(iDay)
            Else
                Return "Monthly"
            End If
        End If

        ' catch all string - is it weekly or fortnightly?
        Dim sResult As String = If(sRecurType = "biweekly", "Fortnightly", "Weekly")

        ' danger, weeklies and fortnightlies are tricky
        ' text day codes in sequence
        Dim aShortDays() As String = {"Mo", "Tu", "We", "Th", "Fr", "Sa", "Su"}
        Dim aFullDays() As String = {"Mon", "Tue", "Wed", "Thu", "Fri", "Sat", "Sun"}

        ' format givens
        Dim lsGivens As List(Of String) = sRecurrence.Split(","c).Select(Function(d) Trim(d)).ToList()
        Dim lsReturn As New List(Of String)

        ' loop through short days
        For i As Integer = 0 To aShortDays.Length - 1
            ' The output follows Monday-first order whatever the input order is, and duplicate
            ' codes show once. For example, "We,Mo" gives "Weekly: Mon, Wed".
            If lsGivens.IndexOf(aShortDays(i)) > -1 Then
                lsReturn.Add(aFullDays(i))
            End If
        Next

        ' return days
        If lsReturn.Count = 0 Then
            ' If no code is recognised, only the type label is returned.
            Return sResult
        Else
            Return sResult & ": " & String.Join(", ", lsReturn)
        End If

    End Function

    Public Function GetDayCodeFromDate(dt As DateTime) As String
        Select Case dt.DayOfWeek
            Case DayOfWeek.Sunday
                Return "Su"
            Case DayOfWeek.Monday
                Return "Mo"
            Case DayOfWeek.Tuesday
                Return "Tu"
            Case DayOfWeek.Wednesday
                Return "We"
            Case DayOfWeek.Thursday
                Return "Th"
            Case DayOfWeek.Friday
                Return "Fr"
            Case DayOfWeek.Saturday
                Return "Sa"
            Case Else
                Return ""
        End Select
    End Function


End Module
