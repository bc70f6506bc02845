' Builds series of flow (Q) values, plus stage (Z) values when mblnHasStageData is set, from the
' daily arrays msngQ and msngZ, which are indexed by OLE Automation day serials, for each water
' year from mlngWaterYearBounds(0) to mlngWaterYearBounds(1) over the season set by mSeasonBounds.
' QueryByDurationDays gives one moving mean per season day, and QueryByChange gives one ChangeCalc
' result per season. In both, results from the water years are packed in order into one array.
' When meltDump is set, both write an XML trace: an options element, a season element per
' processed year from QDSeasonDump or QCSeasonDump, and the computed values. The value -901 marks
' missing data, and it is tested when mblnCheckMissing is set.
Option Strict Off
Option Explicit On

Imports Helpers.Utils
Imports Microsoft.VisualBasic.Compatibility
Imports System.Globalization
Imports System.Math
Imports System.Xml

Partial Public Class QZData

	Implements System.ICloneable


    ''' <summary>
    ''' For each day of each water year's season, returns the mean Q (and Z) over the
    ''' DurationDays-day window that starts on that day, dated by the window's first day. CalcType
    ''' is not read. mParmSelection is reset to psUseNone before any work.
    ''' </summary>
    Public Function QueryByDurationDays(ByVal DurationDays As Integer, ByVal CalcType As enuDurCalcTypes) As QZ()
        Dim qzResults() As QZ = Nothing

		Dim lngYearIndex, lngSeasonIndex(1), lngTimeSeriesCount, lngObservationCount As Integer, typQZ As QZ, i, j, lngSeasonLength, lngIndex, lngDays As Integer
		Dim eltOptions As XmlElement, lngDurationDaysBounds, lngWY As Integer, eltSeason, eltValue As XmlElement

        mParmSelection = enuParmSelections.psUseNone
        ' With zero raised to one, the averaging branch below handles a zero duration, giving each
        ' day's own value divided by 1.
        If DurationDays = 0 Then
            DurationDays = 1
        End If
        ' The first size spans the first year's season start to the last year's season end:
        ' lngSeasonIndex(1) holds that end plus DurationDays, and the ReDim subtracts it again.
        ' Example: start 1000, end 1400 and D = 7 give upper index 1407 - 1000 - 7 = 400, so 401
        ' slots. Each processed season resizes the array to the running total, and if no season is
        ' processed this size stays with every entry Nothing.
        lngSeasonIndex(0) = mSeasonBounds(0).AsCalendarDate(mlngWaterYearBounds(0)).ToOADate
        lngSeasonIndex(1) = mSeasonBounds(1).AsCalendarDate(mlngWaterYearBounds(1)).AddDays(DurationDays).ToOADate
        ReDim qzResults(lngSeasonIndex(1) - lngSeasonIndex(0) - DurationDays)
        ' Counts water years with both bounds included. Example: 1990 to 1999 gives 10.
        lngObservationCount = (mlngWaterYearBounds(1) - mlngWaterYearBounds(0)) + 1
        ' The options element records the computation as a mean.
        If Not IsNothing(meltDump) Then
            eltOptions = meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("options"))
            eltOptions.SetAttribute("calctype", CStr(enuDurCompTypes.dcMean))
            meltDump.AppendChild(meltDump.OwnerDocument.CreateTextNode(System.Environment.NewLine))
        End If
        lngTimeSeriesCount = 0
        eltSeason = Nothing
        eltValue = Nothing
        For lngYearIndex = 1 To lngObservationCount
            lngWY = mlngWaterYearBounds(0) + (lngYearIndex - 1)
            For i = 0 To 1
                ' Season bounds for this water year as day serials, the same numbering used to
                ' index msngQ and msngZ.
                lngSeasonIndex(i) = mSeasonBounds(i).AsCalendarDate(lngWY).ToOADate
            Next i
            ' A 366-day duration means a full year, so it becomes 365 when the calendar year of
            ' lngWY + 1 is not a leap year. The bounds check and the windows of a season longer
            ' than a day use this length.
            If DurationDays = 366 Then
                lngDurationDaysBounds = IIf(IsLeapYear(mSeasonBounds(0).AsCalendarYear(lngWY + 1)), 366, 365)
            Else
                lngDurationDaysBounds = DurationDays
            End If
            ' The season must start on record, and the window that begins on its last day must
            ' also end on record. Example: a season ending at serial 2000 with D = 30 needs data
            ' through 2029.
            If (lngSeasonIndex(0) >= msngQ.GetLowerBound(0)) AndAlso (lngSeasonIndex(1) + lngDurationDaysBounds - 1 <= msngQ.GetUpperBound(0)) Then
                ' Counts both ends. Example: start 1000 and end 1089 give 90 days, so 90 results.
                lngSeasonLength = lngSeasonIndex(1) - lngSeasonIndex(0) + 1
                If lngSeasonIndex(1) > lngSeasonIndex(0) Then
                    ' Resizes to the results of earlier seasons plus this season's, keeping the
                    ' earlier entries.
                    ReDim Preserve qzResults(lngTimeSeriesCount + lngSeasonLength - 1)
                    If Not IsNothing(meltDump) Then
                        QDSeasonDump(lngSeasonIndex, lngWY, lngDurationDaysBounds, eltSeason)
                    End If
                    ' False only for a negative duration, since zero was raised to one above.
                    If DurationDays >= 1 Then
                        For i = 1 To lngSeasonLength
                            typQZ = New QZ
                            typQZ.StageMeaningful = mblnHasStageData
                            typQZ.Q = 0
                            If mblnHasStageData Then typQZ.Z = 0
                            ' Sums the window that starts on day i. After a missing value, that
                            ' parameter is held at -901 for the rest of the window instead of
                            ' being summed. The loop stops early once both Q and Z are missing,
                            ' which can only happen with stage data.
                            For j = 0 To lngDurationDaysBounds - 1
                                lngIndex = lngSeasonIndex(0) + i + j - 1
                                If mblnCheckMissing Then
                                    If typQZ.HasMissingDataQ AndAlso typQZ.HasMissingDataZ Then Exit For
                                    If IsMissingDataNumeric(msngQ(lngIndex)) OrElse typQZ.HasMissingDataQ Then
                                        typQZ.HasMissingDataQ = True
                                        typQZ.Q = -901
                                    Else
                                        typQZ.Q = typQZ.Q + msngQ(lngIndex)
                                    End If
                                Else
                                    typQZ.Q = typQZ.Q + msngQ(lngIndex)
                                End If
                                If mblnHasStageData Then
                                    If mblnCheckMissing Then
                                        If IsMissingDataNumeric(msngZ(lngIndex)) OrElse typQZ.HasMissingDataZ Then
                                            typQZ.HasMissingDataZ = True
                                            typQZ.Z = -901
                                        Else
                                            typQZ.Z = typQZ.Z + msngZ(lngIndex)
                                        End If
                                    Else
                                        typQZ.Z = typQZ.Z + msngZ(lngIndex)
                                    End If
                                End If
                            Next j
                            ' Only unmarked sums are divided, so a missing result keeps -901.
                            ' Example: a 3-day window of 10, 12 and 14 gives 36 / 3 = 12.
                            If Not typQZ.HasMissingDataQ Then typQZ.Q = typQZ.Q / lngDurationDaysBounds
                            If mblnHasStageData Then
                                If Not typQZ.HasMissingDataZ Then typQZ.Z = typQZ.Z / lngDurationDaysBounds
                            End If
                            ' The value is dated by the first day of its window, not by its last.
                            typQZ.CalendarDate = Date.FromOADate(lngSeasonIndex(0) + i - 1)
                            ' This season's slots follow those of earlier seasons with no gap.
                            qzResults(lngTimeSeriesCount + (i - 1)) = typQZ
                            typQZ = Nothing
                        Next i
                    Else
                        ' Each day's own Q and Z are taken, with no window or averaging.
                        For i = 1 To lngSeasonLength
                            typQZ = New QZ
                            lngIndex = lngSeasonIndex(0) + i - 1
                            If mblnCheckMissing Then
                                If IsMissingDataNumeric(msngQ(lngIndex)) Then
                                    typQZ.HasMissingDataQ = True
                                    typQZ.Q = -901
                                Else
                                    typQZ.Q = typQZ.Q + msngQ(lngIndex)
                                End If
                            Else
                                typQZ.Q = typQZ.Q + msngQ(lngIndex)
                            End If
                            typQZ.StageMeaningful = mblnHasStageData
                            If mblnHasStageData Then
                                If mblnCheckMissing Then
                                    If IsMissingDataNumeric(msngZ(lngIndex)) Then
                                        typQZ.HasMissingDataZ = True
                                        typQZ.Z = -901
                                    Else
                                        typQZ.Z = msngZ(lngIndex)
                                    End If
                                Else
                                    typQZ.Z = msngZ(lngIndex)
                                End If
                            End If
                            typQZ.CalendarDate = Date.FromOADate(lngIndex)
                            If typQZ.HasMissingDataZ OrElse typQZ.HasMissingDataQ Then GoTo NextX
                            qzResults(lngTimeSeriesCount + i) = typQZ
                            typQZ = Nothing
                        Next i
                    End If
                    If Not IsNothing(meltDump) Then
                        ' nonperiodic season is empty after a duration transform, and 0 after an average. otherwise, it is includes the entire timeline
                        If Not eltSeason Is Nothing Then
                            ' Each trial is inserted before the first child, so the dump lists the
                            ' latest date first, and the newline text nodes collect at the end.
                            For i = 0 To (lngSeasonLength - 1)
                                If Not qzResults(lngTimeSeriesCount + i) Is Nothing Then
                                    eltValue = eltSeason.InsertBefore(eltSeason.OwnerDocument.CreateElement("trial"), eltSeason.FirstChild)
                                    eltValue.SetAttribute("end", DateTimeHelper.ToString(qzResults(lngTimeSeriesCount + i).CalendarDate))
                                    ' The dump shows Q unless the frequency setting is a lookup
                                    ' that is not a flow lookup; in that case it shows Z. With
                                    ' missing checks on, a missing value is written as empty text.
                                    If mlngFreqUserSetting <> enuFreqCalcTypes.frqLookup OrElse (mlngFreqUserSetting = enuFreqCalcTypes.frqLookup AndAlso IsFlowLookup) Then
                                        If mblnCheckMissing Then
                                            If IsMissingDataNumeric(qzResults(lngTimeSeriesCount + i).Q) Then
                                                eltValue.InnerText = ""
                                            Else
                                                eltValue.InnerText = qzResults(lngTimeSeriesCount + i).Q.ToString("0.###############", getCulture)
                                            End If
                                        Else
                                            eltValue.InnerText = qzResults(lngTimeSeriesCount + i).Q.ToString("0.###############", getCulture)
                                        End If
                                    Else
                                        If mblnCheckMissing Then
                                            If IsMissingDataNumeric(qzResults(lngTimeSeriesCount + i).Z) Then
                                                eltValue.InnerText = ""
                                            Else
                                                eltValue.InnerText = qzResults(lngTimeSeriesCount + i).Z.ToString("0.###############", getCulture)
                                            End If
                                        Else
                                            eltValue.InnerText = qzResults(lngTimeSeriesCount + i).Z.ToString("0.###############", getCulture)
                                        End If
                                    End If
                                    With eltSeason
                                        .AppendChild(.OwnerDocument.CreateTextNode(Environment.NewLine))
                                    End With
                                End If
                            Next i
                        End If
                    End If
                    ' Moves past this season so the next water year's values start after it.
                    lngTimeSeriesCount = lngTimeSeriesCount + lngSeasonLength
                ElseIf mblnOneDaySeason AndAlso (lngSeasonIndex(1) = lngSeasonIndex(0)) Then
                    ReDim Preserve qzResults(lngTimeSeriesCount + lngSeasonLength - 1)
                    'seasonal bounds match on a single day in the timeline.  no transform possible
                    lngDays = DurationDays
                    ' A one-day season is averaged over lngDays, which is shortened to fit the
                    ' real length of the month or year. Example: from 02/01 with 29 days, a
                    ' non-leap year gives 28; 366 days give the length the bounds check passed.
                    If mSeasonBounds(0).Formatted = "02/01" AndAlso DurationDays = 29 Then
                        ' The February case tests the calendar year of lngWY itself, while the
                        ' 366-day case tests that of lngWY + 1.
                        If Not IsLeapYear(mSeasonBounds(0).AsCalendarYear(lngWY)) Then
                            lngDays = lngDays - 1
                        End If
                    ElseIf DurationDays = 366 Then
                        If Not IsLeapYear(mSeasonBounds(0).AsCalendarYear(lngWY + 1)) Then
                            lngDays = lngDays - 1
                        End If
                    End If
                    If Not IsNothing(meltDump) Then
                        QDSeasonDump(lngSeasonIndex, lngWY, lngDays, eltSeason)
                    End If
                    If lngDays >= 1 Then
                        For i = 1 To lngSeasonLength
                            typQZ = New QZ
                            typQZ.StageMeaningful = mblnHasStageData
                            typQZ.Q = 0
                            If mblnHasStageData Then typQZ.Z = 0
                            ' Sums over lngDays days. A missing value sets -901, and that
                            ' parameter is no longer summed.
                            For j = 0 To lngDays - 1
                                lngIndex = lngSeasonIndex(0) + i + j - 1
                                If mblnCheckMissing Then
                                    If IsMissingDataNumeric(msngQ(lngIndex)) Then
                                        typQZ.Q = -901
                                        typQZ.HasMissingDataQ = True
                                    End If
                                    If Not typQZ.HasMissingDataQ Then
                                        typQZ.Q = typQZ.Q + msngQ(lngIndex)
                                    End If
                                Else
                                    typQZ.Q = typQZ.Q + msngQ(lngIndex)
                                End If
                                If mblnHasStageData Then
                                    If mblnCheckMissing Then
                                        If IsMissingDataNumeric(msngZ(lngIndex)) Then
                                            typQZ.Z = -901
                                            typQZ.HasMissingDataZ = True
                                        End If
                                        If Not typQZ.HasMissingDataZ Then
                                            typQZ.Z = typQZ.Z + msngZ(lngIndex)
                                        End If
                                    Else
                                        typQZ.Z = typQZ.Z + msngZ(lngIndex)
                                    End If
                                End If
                                ' Not (Not missing Q OrElse stage) reduces to missing Q with no
                                ' stage data. So the window stops at the first missing Q when
                                ' there is no stage data, or once both Q and Z are missing when
                                ' there is.
                                If Not (Not typQZ.HasMissingDataQ OrElse mblnHasStageData) OrElse ((typQZ.HasMissingDataQ AndAlso typQZ.HasMissingDataZ) AndAlso mblnHasStageData) Then Exit For
                            Next j
                            ' Divides by lngDays rather than DurationDays, so a 28-day February is
                            ' averaged over 28 days.
                            If Not typQZ.HasMissingDataQ Then typQZ.Q = typQZ.Q / (lngDays)
                            If mblnHasStageData Then
                                If Not typQZ.HasMissingDataZ Then
                                    typQZ.Z = typQZ.Z / (lngDays)
                                End If
                            End If
                            typQZ.CalendarDate = Date.FromOADate(lngSeasonIndex(0) + i - 1)
                            qzResults(lngTimeSeriesCount + (i - 1)) = typQZ
                            typQZ = Nothing
                        Next i
                    Else
                        ' A non-positive lngDays takes the day's own Q and Z, with no averaging.
                        For i = 1 To lngSeasonLength
                            typQZ = New QZ
                            lngIndex = lngSeasonIndex(0) + i - 1
                            typQZ.StageMeaningful = mblnHasStageData
                            If mblnCheckMissing Then
                                If IsMissingDataNumeric(msngQ(lngIndex)) Then
                                    typQZ.Q = -901
                                    typQZ.HasMissingDataQ = True
                                Else
                                    typQZ.Q = msngQ(lngIndex)
                                End If
                            Else
                                typQZ.Q = msngQ(lngIndex)
                            End If
                            If mblnHasStageData Then
                                If mblnCheckMissing Then
                                    If IsMissingDataNumeric(msngZ(lngIndex)) Then
                                        typQZ.Z = -901
                                        typQZ.HasMissingDataZ = True
                                    Else
                                        typQZ.Z = msngZ(lngIndex)
                                    End If
                                Else
                                    typQZ.Z = msngZ(lngIndex)
                                End If
                            End If
                            typQZ.CalendarDate = Date.FromOADate(lngIndex)
                            qzResults(lngTimeSeriesCount + (i)) = typQZ
                            typQZ = Nothing
                        Next i
                    End If
                    If Not IsNothing(meltDump) Then
                        ' nonperiodic season is empty after a duration transform, and 0 after an average. otherwise, it is includes the entire timeline
                        If Not eltSeason Is Nothing Then
                            ' This dump writes Q in every case, with no check of the frequency
                            ' setting as in the branch above.
                            For i = 0 To (lngSeasonLength - 1)
                                If Not qzResults(lngTimeSeriesCount + i) Is Nothing Then
                                    eltValue = eltSeason.InsertBefore(eltSeason.OwnerDocument.CreateElement("trial"), eltSeason.FirstChild)
                                    eltValue.SetAttribute("end", DateTimeHelper.ToString(qzResults(lngTimeSeriesCount + i).CalendarDate))
                                    If mblnCheckMissing Then
                                        If IsMissingDataNumeric(qzResults(lngTimeSeriesCount + i).Q) Then
                                            eltValue.InnerText = ""
                                        Else
                                            eltValue.InnerText = qzResults(lngTimeSeriesCount + i).Q.ToString("0.###############", getCulture)
                                        End If
                                    Else
                                        eltValue.InnerText = qzResults(lngTimeSeriesCount + i).Q.ToString("0.###############", getCulture)
                                    End If
                                    With eltSeason
                                        .AppendChild(.OwnerDocument.CreateTextNode(Environment.NewLine))
                                    End With
                                End If
                            Next i
                        End If
                    End If
                    ' A one-day season advances the count by one.
                    lngTimeSeriesCount = lngTimeSeriesCount + lngSeasonLength
                End If
            Else
                ' A season starting after the record ends is skipped and not recorded. A season
                ' that starts before the record or runs past its end is added to mdictMissingWY.
                If lngSeasonIndex(0) > msngQ.GetUpperBound(0) Then GoTo NextX
                mdictMissingWY.Add(lngWY, Nothing)
            End If
NextX:
        Next lngYearIndex

        ' Holds the packed results of every processed season in water-year order.
        Return qzResults
    End Function

    ''' <summary>
    ''' Returns one result per water year whose season fits the record. Each comes from ChangeCalc
    ''' over that season with Threshold, Days, CalcType and ParmSelection. Results are packed in
    ''' order with no slot for a skipped year, and ParmSelection is also stored in mParmSelection.
    ''' </summary>
    Public Function QueryByChange(ByVal Threshold As Double, ByVal Days As Integer, ByVal CalcType As enuRecCalcTypes, ByVal ParmSelection As enuParmSelections) As QZ()
        Dim qzResults() As QZ = Nothing

		Dim eltOptions, eltResult As XmlElement, lngSeasonIndex(1), lngYearIndex, lngWY As Integer

		mParmSelection = ParmSelection
		' One slot per water year to start with. The ReDim Preserve for each season trims the
		' array to the results produced so far; with none, it becomes one empty entry below.
		ReDim qzResults(mlngWaterYearBounds(1) - mlngWaterYearBounds(0))

        If Not IsNothing(meltDump) Then
            eltOptions = meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("options"))
            ' Without stage data, parmselection is written as Q whatever ParmSelection holds.
            eltOptions.SetAttribute("calctype", CalcType)
            If mblnHasStageData Then
                eltOptions.SetAttribute("parmselection", IIf(ParmSelection = enuParmSelections.psUseFlow, "Q", "Z"))
            Else
                eltOptions.SetAttribute("parmselection", "Q")
            End If
            With meltDump
                .AppendChild(.OwnerDocument.CreateTextNode(Environment.NewLine))
            End With
        End If

        ' Holds one more than the number of results so far, so slot lngTimeSeriesCount - 1 is the
        ' next to fill.
        Dim lngTimeSeriesCount As Integer = 1
        Dim eltSeason As XmlElement = Nothing
        Dim eltValue1 As XmlElement = Nothing
        Dim eltValue2 As XmlElement = Nothing

        ' The loop limit is evaluated once at entry, so shrinking qzResults with ReDim Preserve
        ' inside the loop does not shorten the pass over the water years.
        For lngYearIndex = 0 To (UBound(qzResults) - LBound(qzResults))
            lngWY = (mlngWaterYearBounds(0) + lngYearIndex)

            For i As Integer = 0 To 1
                lngSeasonIndex(i) = mSeasonBounds(i).AsCalendarDate(lngWY).ToOADate
            Next

            ' The record must begin by season start - (Days - 1), and ChangeCalc's last window, which
            ' starts on the season's last day, runs Days - 1 days past it, so those days must be on
            ' record too. Example: Days = 5 needs data from season start - 4 to season end + 4.
            If lngSeasonIndex(0) - Days + 1 >= msngQ.GetLowerBound(0) AndAlso lngSeasonIndex(1) + Days - 1 <= msngQ.GetUpperBound(0) Then
                If lngSeasonIndex(1) > lngSeasonIndex(0) Then

                    ' Resizes to the results so far plus this one, keeping earlier entries.
                    ReDim Preserve qzResults(lngTimeSeriesCount - 1)
                    If Not IsNothing(meltDump) Then QCSeasonDump(lngSeasonIndex, lngWY, Days, ParmSelection, eltSeason)
                    qzResults(lngTimeSeriesCount - 1) = ChangeCalc(lngSeasonIndex, Threshold, Days, CalcType, ParmSelection, True, eltSeason)
                    ' Set after ChangeCalc returns, so each result records whether stage data
                    ' exists.
                    qzResults(lngTimeSeriesCount - 1).StageMeaningful = mblnHasStageData
                ElseIf mblnOneDaySeason AndAlso lngSeasonIndex(1) = lngSeasonIndex(0) Then

                    ReDim Preserve qzResults(lngTimeSeriesCount - 1)
                    If Not IsNothing(meltDump) Then QCSeasonDump(lngSeasonIndex, lngWY, Days, ParmSelection, eltSeason)
                    qzResults(lngTimeSeriesCount - 1) = ChangeCalc(lngSeasonIndex, Threshold, Days, CalcType, ParmSelection, True, eltSeason)
                    qzResults(lngTimeSeriesCount - 1).StageMeaningful = mblnHasStageData
                Else
                    ' A season whose end is not after its start, with one-day seasons off, is not
                    ' calculated and takes no slot.
                    Continue For
                End If

                If Not IsNothing(meltDump) Then
                    ' The result is inserted as the season's first child, ahead of the daily
                    ' values QCSeasonDump wrote. val1 holds the selected parameter and val2 the
                    ' other, both dated by the result's date.
                    eltResult = eltSeason.InsertBefore(eltSeason.OwnerDocument.CreateElement("result"), eltSeason.FirstChild)
                    eltValue1 = eltResult.AppendChild(eltResult.OwnerDocument.CreateElement("val1"))
                    eltValue1.SetAttribute("date", DateTimeHelper.ToString(qzResults(lngTimeSeriesCount - 1).CalendarDate))
                    ' With flow selected, val1 is Q, and val2 is Z only when stage data exists.
                    ' With stage selected, val1 is Z and val2 is Q.
                    If ParmSelection = enuParmSelections.psUseFlow Then
                        If mblnCheckMissing Then
                            If qzResults(lngTimeSeriesCount - 1).HasMissingDataQ Then
                                eltValue1.InnerText = ""
                            Else
                                eltValue1.InnerText = qzResults(lngTimeSeriesCount - 1).Q.ToString("0.###############", getCulture)
                            End If
                        Else
                            eltValue1.InnerText = qzResults(lngTimeSeriesCount - 1).Q.ToString("0.###############", getCulture)
                        End If
                        If mblnHasStageData Then
                            eltValue2 = eltResult.AppendChild(eltResult.OwnerDocument.CreateElement("val2"))
                            eltValue2.SetAttribute("date", DateTimeHelper.ToString(qzResults(lngTimeSeriesCount - 1).CalendarDate))
                            If mblnCheckMissing Then
                                If qzResults(lngTimeSeriesCount - 1).HasMissingDataZ Then
                                    eltValue2.InnerText = ""
                                Else
                                    eltValue2.InnerText = qzResults(lngTimeSeriesCount - 1).Z.ToString("0.###############", getCulture)
                                End If
                            Else
                                eltValue2.InnerText = qzResults(lngTimeSeriesCount - 1).Z.ToString("0.###############", getCulture)
                            End If
                        End If
                    ElseIf mblnHasStageData Then
                        If mblnCheckMissing AndAlso qzResults(lngTimeSeriesCount - 1).HasMissingDataZ Then
                            eltValue1.InnerText = ""
                        Else
                            eltValue1.InnerText = qzResults(lngTimeSeriesCount - 1).Z.ToString("0.###############", getCulture)
                        End If
                        eltValue2 = eltResult.AppendChild(eltResult.OwnerDocument.CreateElement("val2"))
                        eltValue2.SetAttribute("date", DateTimeHelper.ToString(qzResults(lngTimeSeriesCount - 1).CalendarDate))
                        If mblnCheckMissing Then
                            If qzResults(lngTimeSeriesCount - 1).HasMissingDataQ Then
                                eltValue2.InnerText = ""
                            Else
                                eltValue2.InnerText = qzResults(lngTimeSeriesCount - 1).Q.ToString("0.###############", getCulture)
                            End If
                        Else
                            eltValue2.InnerText = qzResults(lngTimeSeriesCount - 1).Q.ToString("0.###############", getCulture)
                        End If
                    End If
                End If
                ' Counts only calculated seasons, so skipped years leave no gap.
                lngTimeSeriesCount = lngTimeSeriesCount + 1
            Else
                ' As in QueryByDurationDays, a season starting after the record end is skipped
                ' silently, and any other season that does not fit is recorded as a missing water
                ' year.
                If Not lngSeasonIndex(0) > msngQ.GetUpperBound(0) Then
                    mdictMissingWY.Add(lngWY, Nothing)
                End If
            End If
        Next lngYearIndex

        ' With no season calculated, the result is one empty entry, which the caller reports as no
        ' result.
        If lngTimeSeriesCount = 1 Then ReDim qzResults(0)

        If Not IsNothing(meltDump) Then
            ' The annual element lists each calculated result with the water year of its date, as
            ' the array holds calculated seasons only.
            Dim eltAnnual As XmlElement = meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("annual"))
            ' Runs over the lngTimeSeriesCount - 1 filled entries. With none, the range 0 to -1 is
            ' empty and no value is written.
            For lngYearIndex = 0 To lngTimeSeriesCount - 2
                lngWY = GetWYFromQZ(qzResults(lngYearIndex))

                eltValue1 = eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateElement("value"))
                eltValue1.SetAttribute("date", DateTimeHelper.ToString(qzResults(lngYearIndex).CalendarDate))
                ' The wy attribute comes from the result itself, because array positions no longer
                ' match water years once any year is skipped.
                eltValue1.SetAttribute("wy", lngWY)
                If mblnCheckMissing Then
                    If qzResults(lngYearIndex).HasMissingDataQ Then
                        eltValue1.InnerText = ""
                    Else
                        eltValue1.InnerText = qzResults(lngYearIndex).Q.ToString("0.###############", getCulture)
                    End If
                Else
                    eltValue1.InnerText = qzResults(lngYearIndex).Q.ToString("0.###############", getCulture)
                End If
                If mblnHasStageData Then
                    eltValue2 = eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateElement("value2"))
                    eltValue2.SetAttribute("date", DateTimeHelper.ToString(qzResults(lngYearIndex).CalendarDate))
                    eltValue2.SetAttribute("wy", lngWY)
                    If mblnCheckMissing Then
                        If qzResults(lngYearIndex).HasMissingDataZ Then
                            eltValue2.InnerText = ""
                        Else
                            eltValue2.InnerText = qzResults(lngYearIndex).Z.ToString("0.###############", getCulture)
                        End If
                    Else
                        eltValue2.InnerText = qzResults(lngYearIndex).Z.ToString("0.###############", getCulture)
                    End If
                End If
                eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateTextNode(Environment.NewLine))
            Next lngYearIndex
        End If

        Return qzResults
    End Function

    ''' <summary>
    ''' Appends a season element for lngWY to meltDump and hands it back through eltSeason, where
    ''' the caller inserts its result. The element lists one entry per day from the season start to
    ''' Days - 1 days past the season end, the span the caller's bounds check requires. value holds
    ''' the selected parameter, and value2 holds the other when stage data exists.
    ''' </summary>
    Private Sub QCSeasonDump(ByRef lngSeasonIndex() As Integer, ByVal lngWY As Integer, ByVal Days As Integer, ByVal ParmSelection As enuParmSelections, ByRef eltSeason As XmlElement)

        eltSeason = meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("season"))
        eltSeason.SetAttribute("wy", lngWY)

        Dim eltValue1, eltValue2 As XmlElement

        ' Example: a season from 1000 to 1089 with Days = 5 lists days 1000 to 1093.
        For i As Integer = lngSeasonIndex(0) To lngSeasonIndex(1) + Days - 1
            eltValue1 = eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value"))
            eltValue1.SetAttribute("date", DateTimeHelper.ToString(Date.FromOADate(i)))
            ' Days past the end of msngQ have no data, so they are written as empty text without
            ' reading either array.
            If i > msngQ.GetUpperBound(0) Then
                eltValue1.InnerText = ""
                If mblnHasStageData Then
                    eltValue2 = eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value2"))
                    eltValue2.SetAttribute("date", DateTimeHelper.ToString(Date.FromOADate(i)))
                    eltValue2.InnerText = ""
                End If
            Else
                If ParmSelection = enuParmSelections.psUseFlow Then
                    ' A value of -901 is written as empty text. This compares the value directly
                    ' instead of calling IsMissingDataNumeric.
                    If msngQ(i) = -901 Then
                        eltValue1.InnerText = ""
                    Else
                        eltValue1.InnerText = msngQ(i).ToString("0.###############", getCulture)
                    End If
                    If i < lngSeasonIndex(0) Then
                        eltValue1.SetAttribute("prior", "true")
                    ElseIf i > lngSeasonIndex(1) Then
                        eltValue1.SetAttribute("beyond", "true")
                    End If
                    If mblnHasStageData Then
                        eltValue2 = eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value2"))
                        eltValue2.SetAttribute("date", DateTimeHelper.ToString(Date.FromOADate(i)))
                        If msngZ(i) = -901 Then
                            eltValue2.InnerText = ""
                        Else
                            eltValue2.InnerText = msngZ(i).ToString("0.###############", getCulture)
                        End If
                        If i < lngSeasonIndex(0) Then
                            eltValue2.SetAttribute("prior", "true")
                        ElseIf i > lngSeasonIndex(1) Then
                            eltValue2.SetAttribute("beyond", "true")
                        End If
                    End If
                ElseIf mblnHasStageData Then
                    If msngZ(i) = -901 Then
                        eltValue1.InnerText = ""
                    Else
                        eltValue1.InnerText = msngZ(i).ToString("0.###############", getCulture)
                    End If
                    If i < lngSeasonIndex(0) Then
                        eltValue1.SetAttribute("prior", "true")
                    ElseIf i > lngSeasonIndex(1) Then
                        eltValue1.SetAttribute("beyond", "true")
                    End If
                    eltValue2 = eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value2"))
                    eltValue2.SetAttribute("date", DateTimeHelper.ToString(Date.FromOADate(i)))
                    If msngQ(i) = -901 Then
                        eltValue2.InnerText = ""
                    Else
                        eltValue2.InnerText = msngQ(i).ToString("0.###############", getCulture)
                    End If
                    If i < lngSeasonIndex(0) Then
                        eltValue2.SetAttribute("prior", "true")
                    ElseIf i > lngSeasonIndex(1) Then
                        eltValue2.SetAttribute("beyond", "true")
                    End If
                End If
            End If
            ' The newline after each day keeps the trace readable one day per line.
            With eltSeason
                .AppendChild(.OwnerDocument.CreateTextNode(Environment.NewLine))
            End With
        Next i

    End Sub

End Class
