''' <summary>
''' Holds a month and day without a year, tied to a water year that starts in October, and converts
''' it between text, calendar dates and a day count within the water year. SetMonthDay, SetFromDate
''' and Init fill the month and day. AssociatedWY chooses which calendar year the date falls in
''' relative to a given water year. Formatted, DayOfWaterYear, AsCalendarDate and AsCalendarYear
''' read that shared state, and AsCalendarDate takes its year from AsCalendarYear.
''' </summary>
Public Class MonthDay


    ''' <summary>
    ''' Zero in both month and day means no value, as left by an empty SetMonthDay; Formatted then
    ''' returns an empty string.
    ''' </summary>
    Private mintMonth As Double
    Private mintDay As Double

    ''' <summary>
    ''' The values are the offset from the water year to the calendar year; AsCalendarYear applies
    ''' them.
    ''' </summary>
    Public Enum enuAsocWY
        prevYr = -1
        currYr = 0
        nextYr = 1
    End Enum
    ''' <summary>
    ''' Defaults to the previous calendar year, so without an AssociatedWY call AsCalendarYear(2021)
    ''' gives 2020.
    ''' </summary>
    Private mWYassn As enuAsocWY = enuAsocWY.prevYr

    Public Sub New()
        ' Runs on every construction, ahead of SetMonthDay, which takes its error text from
        ' ModLanguage.EFM_RM.
        ModLanguage.CheckSetEFM_RM()
    End Sub

    ''' <summary>
    ''' Parses month/day text such as 3/5 or 10/31 after removing all spaces; empty text clears the
    ''' value instead of failing.
    ''' </summary>
    Sub SetMonthDay(ByVal strDateValue As String)
        Dim lintSlashAt As String
        strDateValue = strDateValue.Replace(" ", "")
        If strDateValue = "" Then
            mintMonth = 0
            mintDay = 0
            Exit Sub
        End If

        ' One-based position of the slash, held as text; with no slash IndexOf gives -1, so this
        ' is 0 and the next check rejects it.
        lintSlashAt = CStr(strDateValue.IndexOf("/"c) + 1)
        ' Rejects a missing or leading slash and any length outside 3 to 5, so 3/5 passes while
        ' /12 and 12/312 fail.
        If Helpers.Utils.StringsHelper.ToDoubleSafe(lintSlashAt) < 2 Or strDateValue.Length < 3 Or strDateValue.Length > 5 Then
            Throw New Exception(String.Format("{0}", ModLanguage.EFM_RM.GetString("01196")))
        Else
            ' For 10/31 the slash is at position 3, so the month is Val of the first two
            ' characters and the day is Val of the text after the slash; Val gives 0 for
            ' non-numeric text, which the range check below rejects.
            mintMonth = Microsoft.VisualBasic.Val(strDateValue.Substring(0, System.Math.Min(CInt(lintSlashAt - 1), strDateValue.Length)))
            mintDay = Microsoft.VisualBasic.Val(strDateValue.Substring(CInt(lintSlashAt + 1) - 1))
            If (mintMonth < 1 Or mintMonth > 12) Or (mintDay < 1 Or mintDay > DaysIn(CInt(mintMonth), True)) Then
                Throw New Exception(String.Format("{0}", ModLanguage.EFM_RM.GetString("01197")))
            End If
        End If
    End Sub

    ReadOnly Property Formatted() As String
        Get
            Dim strRtrn As String = String.Empty
            If mintDay > 0 And mintMonth > 0 Then
                ' Pads each part to two digits by prefixing 0 and keeping the last two characters,
                ' so month 3 becomes 03, 011 is trimmed to 11, and 3/5 formats as 03/05.
                strRtrn = String.Concat(("0" & CStr(mintMonth)).Substring(Math.Max(("0" & CStr(mintMonth)).Length - 2, 0)), "/", ("0" & CStr(mintDay)).Substring(Math.Max(("0" & CStr(mintDay)).Length - 2, 0)))
            End If
            Formatted = strRtrn
        End Get
    End Property

    WriteOnly Property AssociatedWY() As enuAsocWY
        Set(ByVal Value As enuAsocWY)
            mWYassn = Value
        End Set
    End Property


    Function Clone() As MonthDay
        Dim NewMonthDay As MonthDay = Nothing
        NewMonthDay = New MonthDay
        NewMonthDay.Init(CInt(mintMonth), CInt(mintDay), mWYassn)
        Clone = NewMonthDay
    End Function

    Sub SetFromDate(ByVal NewDate As Date)
        mintMonth = NewDate.Month
        mintDay = Day(NewDate)
    End Sub

    Sub Init(ByVal intMon As Integer, ByVal intDay As Integer, ByVal intAssn As enuAsocWY)
        Dim dtTemp As Date
        ' Year 2000 keeps February 29; DateSerial rolls out-of-range values over, so Init(2, 30,
        ' ...) stores March 1 and Init(13, 1, ...) stores January 1.
        dtTemp = DateSerial(2000, intMon, intDay)
        mintMonth = dtTemp.Month
        mintDay = Day(dtTemp)
        mWYassn = intAssn
    End Sub

    ''' <summary>
    ''' Counts from October 1 as day 1, so September 30 is day 365 or 366; the leap day is added
    ''' only when WaterYear is zero or more and IsLeapYear(WaterYear) is true.
    ''' </summary>
    Function DayOfWaterYear(Optional ByVal WaterYear As Integer = -1) As Integer
        Dim lngDayOY As Integer
        Dim intLeapDay As Integer = 0
        Dim intStartingMonth As Integer
        Dim iMonthCnt As Integer
        If Not WaterYear < 0 Then
            If IsLeapYear(WaterYear) Then
                intLeapDay = 1
            End If
        End If
        ' Maps the calendar month to its place in the water year: October gives 1, January 4,
        ' September 12.
        intStartingMonth = CInt(mintMonth + 2) Mod 12 + 1

        ' For March 15 the place is 6, so October through February add 31+30+31+31+28 = 151,
        ' giving day 166, or 167 with the leap day.
        For iMonthCnt = 1 To intStartingMonth - 1
            Select Case iMonthCnt
                Case 2, 7, 9, 12
                    lngDayOY += 30
                Case 4, 6, 8, 10, 11, 1, 3
                    lngDayOY += 31
                Case 5
                    lngDayOY += 28 + intLeapDay
            End Select
        Next
        DayOfWaterYear = CInt(lngDayOY + mintDay)
    End Function

    Function AsCalendarDate(ByVal WaterYear As Integer) As Date
        Dim lintDay As Integer
        Dim lintYear As Integer
        lintDay = CInt(Me.mintDay)
        lintYear = AsCalendarYear(WaterYear)

        ' February 29 becomes February 28 in a non-leap year, since DateSerial would otherwise
        ' roll it to March 1.
        If mintDay = 29 Then
            If mintMonth = 2 Then
                If Not IsLeapYear(lintYear) Then
                    lintDay = 28
                End If
            End If
        End If
        AsCalendarDate = DateSerial(lintYear, CInt(mintMonth), lintDay)
    End Function

    Function AsCalendarYear(ByVal WaterYear As Integer) As Integer
        Dim lintYear As Integer
        lintYear = 0
        ' An association value outside the three enum members leaves the year at 0.
        Select Case mWYassn
            Case enuAsocWY.prevYr
                lintYear = WaterYear - 1
            Case enuAsocWY.currYr
                lintYear = WaterYear
            Case enuAsocWY.nextYr
                lintYear = WaterYear + 1
        End Select
        AsCalendarYear = lintYear
    End Function

End Class
