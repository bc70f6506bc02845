' Computes one flow-and-stage result per water year over a duration window tied to each season,
' and can record every step as XML. QueryByDuration walks the class's water-year range and turns
' each year's season bounds into day numbers that index the flow and stage series directly. It
' checks that the season end plus the duration stays inside the flow series, then passes each year
' that fits to DurationCalc. When the dump element meltDump is set, QDSeasonDump writes the
' window's daily values into a season element, QueryByDuration puts the result first in it, and an
' annual element lists all results at the end. The dump element, the missing-data flag and the
' stage-data flag are shared class state read by these methods.
Option Strict Off
Option Explicit On

Imports Helpers.Utils
Imports H5Assist

Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml

Imports EFMEngine.ModLanguage

Partial Public Class QZData
    Implements System.ICloneable


#Region " USER-DEFINED OBJECTS "

#Region " Property Procedures "

    ''' <summary>
    ''' Returns the calculated years in water-year order with no slot for skipped years, so an index
    ''' into the result does not map to a water year. objDOI is ByRef, so a duration of 0 is changed
    ''' to 1 in the caller's object as well.
    ''' </summary>
    Function QueryByDuration(ByRef objDOI As typDurationSpec) As QZ()

        Dim lngWY As Integer
        Dim lngIndex As Integer
        Dim lngSeasonIndex(1) As Integer

        Dim qzResults() As QZ
        Dim eltDetail As XmlElement
        Dim eltResult, eltAnnual As XmlElement

        Dim lngCalendarYear As Integer, lngDays As Integer

        ' Resets the shared parameter selection before any year is calculated.
        mParmSelection = enuParmSelections.psUseNone

        ' A zero duration would make the window end one day before the season end, so it is raised
        ' to one day.
        If objDOI.DurationOfInundation = 0 Then objDOI.DurationOfInundation = 1

        ' ReDim Preserve later trims this to the years actually calculated. If no year is
        ' calculated, it becomes one empty entry after the loop.
        ReDim qzResults(mlngWaterYearBounds(1) - mlngWaterYearBounds(0))

        If Not IsNothing(meltDump) Then
            ' The options element records the compute type as its integer enum value, once per
            ' query, ahead of all season elements.
            eltDetail = CType(meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("options")), XmlElement)
            eltDetail.SetAttribute("calctype", CType(objDOI.DurComputeType(0), Integer))
            meltDump.AppendChild(meltDump.OwnerDocument.CreateTextNode(Environment.NewLine))
        End If

        Dim ix As Integer = 0
        Dim eltSeason As XmlElement = Nothing
        Dim eltValueQ As XmlElement = Nothing
        Dim eltValueZ As XmlElement = Nothing

        ' lngIndex counts every year in the bounds while ix counts only calculated ones. Example:
        ' bounds 2001 to 2005 give lngIndex 0 to 4, and if 2003 is skipped, ix ends at 4.
        For lngIndex = 0 To qzResults.GetUpperBound(0)
            lngWY = mlngWaterYearBounds(0) + lngIndex

            ' Season bounds become OLE Automation day numbers converted to Integer, and these are
            ' used directly as indexes into msngQ and msngZ.
            lngSeasonIndex(0) = CType(mSeasonBounds(0).AsCalendarDate(lngWY).ToOADate(), Integer)
            lngSeasonIndex(1) = CType(mSeasonBounds(1).AsCalendarDate(lngWY).ToOADate(), Integer)

            ' A duration of 366 asks for a full year: 366 days if the calendar year holding the
            ' season start in the next water year is a leap year, else 365.
            If objDOI.DurationOfInundation = 366 Then
                lngCalendarYear = mSeasonBounds(0).AsCalendarYear(lngWY + 1)
                lngDays = CType(IIf(IsLeapYear(lngCalendarYear), 366, 365), Integer)
            Else
                lngDays = CType(objDOI.DurationOfInundation, Integer)
            End If

            ' The window runs from the season start to the season end plus lngDays minus one, all
            ' inside msngQ. Example: end day 40000 with lngDays 30 needs an upper bound of at
            ' least 40029. Only the bounds of msngQ are checked; msngZ is read over the same days
            ' without its own check.
            If (lngSeasonIndex(0) < msngQ.GetLowerBound(0)) OrElse (lngSeasonIndex(1) + lngDays - 1 > msngQ.GetUpperBound(0)) Then
                ' A season that starts after the series ends is skipped without being recorded.
                ' One that starts before the series, or whose window runs past its end, is
                ' recorded in mdictMissingWY.
                If lngSeasonIndex(0) > msngQ.GetUpperBound(0) Then
                    'nothing
                Else
                    mdictMissingWY.Add(lngWY, Nothing)
                End If
            Else
                ' The dump and the calculation use lngDays, the length the bound check passed.
                If lngSeasonIndex(1) > lngSeasonIndex(0) Then
                    ' The first ReDim Preserve shrinks the full-range array to one slot and each
                    ' later one grows it by one, so the array holds only calculated years.
                    ReDim Preserve qzResults(ix)
                    If Not IsNothing(meltDump) Then
                        ' Writes the window's daily values and sets eltSeason, which DurationCalc
                        ' and the result block below both use. Without a dump, eltSeason stays
                        ' Nothing.
                        QDSeasonDump(lngSeasonIndex, lngWY, lngDays, eltSeason)
                    End If
                    ' DurationCalc gets the same lngDays the bound check passed, so its reads stay
                    ' within msngQ.
                    qzResults(ix) = DurationCalc(lngSeasonIndex, lngDays, objDOI, eltSeason)
                    qzResults(ix).StageMeaningful = mblnHasStageData
                ElseIf mblnOneDaySeason AndAlso lngSeasonIndex(1) = lngSeasonIndex(0) Then
                    ReDim Preserve qzResults(ix)
                    ' The duration is read again here, replacing the full-year length worked out
                    ' above, and then adjusted below.
                    lngDays = CType(objDOI.DurationOfInundation, Integer)
                    ' The February check compares the formatted text, so the bound must format
                    ' exactly as "02/01". In a non-leap year a 29-day February window becomes 28
                    ' days, ending Feb 28. A 366-day window becomes 365 days unless the following
                    ' calendar year is a leap year, the length the bound check passed.
                    If mSeasonBounds(0).Formatted = "02/01" AndAlso objDOI.DurationOfInundation = 29 Then
                        lngCalendarYear = mSeasonBounds(0).AsCalendarYear(lngWY)
                        If Not IsLeapYear(lngCalendarYear) Then lngDays -= 1
                    ElseIf objDOI.DurationOfInundation = 366 Then
                        lngCalendarYear = mSeasonBounds(0).AsCalendarYear(lngWY + 1)
                        If Not IsLeapYear(lngCalendarYear) Then lngDays -= 1
                    End If

                    If Not IsNothing(meltDump) Then
                        QDSeasonDump(lngSeasonIndex, lngWY, lngDays, eltSeason)
                    End If
                    qzResults(ix) = DurationCalc(lngSeasonIndex, lngDays, objDOI, eltSeason)
                    qzResults(ix).StageMeaningful = mblnHasStageData
                Else
                    ' A season whose end is not after its start, with one-day seasons off, is not
                    ' calculated and takes no slot.
                    Continue For
                End If

                If Not IsNothing(meltDump) Then
                    ' The result element goes in as the season's first child, ahead of the daily
                    ' values QDSeasonDump wrote, so each season shows its result first.
                    eltResult = CType(eltSeason.InsertBefore(eltSeason.OwnerDocument.CreateElement("result"), eltSeason.FirstChild), XmlElement)
                    eltValueQ = CType(eltResult.AppendChild(eltResult.OwnerDocument.CreateElement("val1")), XmlElement)
                    eltValueQ.SetAttribute("date", DateTimeHelper.ToString(qzResults(ix).CalendarDate))
                    ' With mblnCheckMissing set, a result flagged as missing is written as empty
                    ' text. The format gives up to 15 decimals with no trailing zeros, in
                    ' getCulture's notation, so 12.50 is written as 12.5.
                    If mblnCheckMissing Then
                        If qzResults(ix).HasMissingDataQ Then
                            eltValueQ.InnerText = ""
                        Else
                            eltValueQ.InnerText = qzResults(ix).Q.ToString("0.###############", getCulture)
                        End If
                    Else
                        eltValueQ.InnerText = qzResults(ix).Q.ToString("0.###############", getCulture)
                    End If

                    ' Stage results appear only when the series has stage data, as val2 beside the
                    ' flow's val1.
                    If mblnHasStageData Then
                        eltValueZ = CType(eltResult.AppendChild(eltResult.OwnerDocument.CreateElement("val2")), XmlElement)
                        eltValueZ.SetAttribute("date", DateTimeHelper.ToString(qzResults(ix).CalendarDate))
                        If mblnCheckMissing Then
                            If qzResults(ix).HasMissingDataZ Then

                                eltValueZ.InnerText = ""
                            Else
                                eltValueZ.InnerText = qzResults(ix).Z.ToString("0.###############", getCulture)

                            End If
                        Else
                            eltValueZ.InnerText = qzResults(ix).Z.ToString("0.###############", getCulture)
                        End If
                    End If
                End If
                ' ix advances only for a calculated year, after its slot is filled.
                ix += 1
            End If
        Next

        ' With no year calculated, the result is one empty entry, which the caller reports as no
        ' result.
        If ix = 0 Then ReDim qzResults(0)

        eltAnnual = Nothing
        If Not IsNothing(meltDump) Then
            ' The annual element lists every calculated result again, after all season elements,
            ' in the array's order.
            eltAnnual = CType(meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("annual")), XmlElement)

            ' The array holds calculated years only, so each result takes the water year of its date.
            For lngIndex = 0 To ix - 1
                lngWY = GetWYFromQZ(qzResults(lngIndex))
                eltValueQ = CType(eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateElement("value")), XmlElement)
                ' An empty entry in the result array would be reported with the localized resource
                ' message rather than as a null reference.
                Try
                    eltValueQ.SetAttribute("date", DateTimeHelper.ToString(qzResults(lngIndex).CalendarDate))
                Catch ex As Exception
                    Throw New Exception(String.Format("{0}", EFM_RM.GetString("01232")))
                End Try

                eltValueQ.SetAttribute("date", DateTimeHelper.ToString(qzResults(lngIndex).CalendarDate))
                ' Each entry carries both its date and its water year, so a reader can match it to
                ' its season element.
                eltValueQ.SetAttribute("wy", lngWY)
                If mblnCheckMissing Then
                    If qzResults(lngIndex).HasMissingDataQ Then
                        eltValueQ.InnerText = ""
                    Else
                        eltValueQ.InnerText = qzResults(lngIndex).Q.ToString("0.###############", getCulture)
                    End If
                Else
                    eltValueQ.InnerText = qzResults(lngIndex).Q.ToString("0.###############", getCulture)
                End If

                ' A stage value2 follows each flow value only when stage data exist, with the same
                ' missing-data rule.
                If mblnHasStageData Then
                    eltValueZ = CType(eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateElement("value2")), XmlElement)
                    eltValueZ.SetAttribute("date", DateTimeHelper.ToString(qzResults(lngIndex).CalendarDate))
                    eltValueZ.SetAttribute("wy", lngWY)
                    If mblnCheckMissing Then
                        If qzResults(lngIndex).HasMissingDataZ Then
                            eltValueZ.InnerText = ""
                        Else
                            eltValueZ.InnerText = qzResults(lngIndex).Z.ToString("0.###############", getCulture)
                        End If
                    Else
                        eltValueZ.InnerText = qzResults(lngIndex).Z.ToString("0.###############", getCulture)
                    End If
                End If

                ' A newline after each year's values keeps one year per line in the dump text.
                eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateTextNode(Environment.NewLine))
            Next
        End If

        ' The caller always gets at least one slot: the calculated results, or one empty entry.
        Return qzResults
    End Function

    ''' <summary>
    ''' Writes a season element whose daily values run from the season start through a stop that
    ''' adds both DurationDays and Days to the season end. ParmSelection sets the order: psUseFlow
    ''' writes flow as value and stage as value2. Any other selection writes stage as value and flow
    ''' as value2, and only when stage data exist; otherwise value gets no text.
    ''' </summary>
    Private Sub QDCSeasonDump(ByRef lngSeasonIndex() As Integer, ByVal lngWY As Integer, ByVal Days As Integer, ByVal DurationDays As Integer, ByRef ParmSelection As enuParmSelections, ByRef eltSeason As XmlElement)

        Dim eltValue, eltValue2 As XmlElement
        Dim lngIX As Integer
        Dim lngStop As Integer

        eltSeason = CType(meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("season")), XmlElement)
        eltSeason.SetAttribute("wy", lngWY)

        lngIX = lngSeasonIndex(0)
        ' Example: season end 110, DurationDays 5 and Days 3 give a last day of 110 + 4 + 2 = 116.
        lngStop = lngSeasonIndex(1) + DurationDays - 1 + Days - 1
        Do While lngIX <= lngStop
            eltValue = CType(eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value")), XmlElement)
            eltValue.SetAttribute("date", DateTimeHelper.ToString(DateTime.FromOADate(lngIX)))

            ' This stop is not checked against the series, so days past the end of msngQ are
            ' written as empty values instead of being read.
            If lngIX > msngQ.GetUpperBound(0) Then
                eltValue.InnerText = ""
                If mblnHasStageData Then
                    eltValue2 = CType(eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value2")), XmlElement)
                    eltValue2.SetAttribute("date", DateTimeHelper.ToString(DateTime.FromOADate(lngIX)))
                    eltValue2.InnerText = ""
                End If
            Else
                If ParmSelection = enuParmSelections.psUseFlow Then
                    If mblnCheckMissing Then
                        If IsMissingDataNumeric(msngQ.Value(lngIX)) Then
                            eltValue.InnerText = ""
                        Else
                            eltValue.InnerText = msngQ(lngIX).ToString("0.###############", getCulture)
                        End If
                    Else
                        eltValue.InnerText = msngQ(lngIX).ToString("0.###############", getCulture)
                    End If
                    ' Days after the season end are flagged beyond, marking the part of the window
                    ' that extends past the season.
                    If lngIX < lngSeasonIndex(0) Then
                        eltValue.SetAttribute("prior", "true")
                    ElseIf lngIX > lngSeasonIndex(1) Then
                        eltValue.SetAttribute("beyond", "true")
                    End If
                    If mblnHasStageData Then
                        eltValue2 = CType(eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value2")), XmlElement)
                        eltValue2.SetAttribute("date", DateTimeHelper.ToString(DateTime.FromOADate(lngIX)))
                        If mblnCheckMissing Then
                            If IsMissingDataNumeric(msngZ.Value(lngIX)) Then
                                eltValue2.InnerText = ""
                            Else
                                eltValue2.InnerText = msngZ(lngIX).ToString("0.###############", getCulture)
                            End If
                        Else
                            eltValue2.InnerText = msngZ(lngIX).ToString("0.###############", getCulture)
                        End If
                        If lngIX < lngSeasonIndex(0) Then
                            eltValue2.SetAttribute("prior", "true")
                        ElseIf lngIX > lngSeasonIndex(1) Then
                            eltValue2.SetAttribute("beyond", "true")
                        End If
                    End If
                Else
                    ' With any selection other than psUseFlow, stage leads and flow follows,
                    ' mirroring the flow-first branch above.
                    If mblnHasStageData Then
                        If mblnCheckMissing Then
                            If IsMissingDataNumeric(msngZ.Value(lngIX)) Then
                                eltValue.InnerText = ""
                            Else
                                eltValue.InnerText = msngZ(lngIX).ToString("0.###############", getCulture)
                            End If
                        Else
                            eltValue.InnerText = msngZ(lngIX).ToString("0.###############", getCulture)
                        End If
                        If lngIX < lngSeasonIndex(0) Then
                            eltValue.SetAttribute("prior", "true")
                        ElseIf lngIX > lngSeasonIndex(1) Then
                            eltValue.SetAttribute("beyond", "true")
                        End If
                        eltValue2 = CType(eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value2")), XmlElement)
                        eltValue2.SetAttribute("date", DateTimeHelper.ToString(DateTime.FromOADate(lngIX)))
                        If mblnCheckMissing Then
                            If IsMissingDataNumeric(msngQ.Value(lngIX)) Then
                                eltValue2.InnerText = ""
                            Else
                                eltValue2.InnerText = msngQ(lngIX).ToString("0.###############", getCulture)
                            End If
                        Else
                            eltValue2.InnerText = msngQ(lngIX).ToString("0.###############", getCulture)
                        End If
                        If lngIX < lngSeasonIndex(0) Then
                            eltValue2.SetAttribute("prior", "true")
                        ElseIf lngIX > lngSeasonIndex(1) Then
                            eltValue2.SetAttribute("beyond", "true")
                        End If
                    End If
                End If
            End If
            eltSeason.AppendChild(eltSeason.OwnerDocument.CreateTextNode(Environment.NewLine))
            lngIX += 1
        Loop

    End Sub

    ''' <summary>
    ''' Writes a season element for water year lngWY with one value per day from the season start to
    ''' the season end plus DurationDays minus one, and returns it through eltSeason. Example: start
    ''' 100, end 110, DurationDays 7 writes days 100 to 116, with 111 to 116 flagged beyond. It
    ''' reads msngQ and msngZ without a bound check, so the caller must already have checked that
    ''' the last day lies within msngQ.
    ''' </summary>
    Private Sub QDSeasonDump(ByRef lngSeasonIndex() As Integer, ByVal lngWY As Integer, ByVal DurationDays As Integer, ByRef eltSeason As XmlElement)

        Dim eltValue, eltValue2 As XmlElement
        Dim lngIX As Integer
        Dim lngStop As Integer

        eltSeason = CType(meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("season")), XmlElement)
        eltSeason.SetAttribute("wy", lngWY)

        lngIX = lngSeasonIndex(0)
        lngStop = lngSeasonIndex(1) + DurationDays - 1
        Do While lngIX <= lngStop
            eltValue = CType(eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value")), XmlElement)
            eltValue.SetAttribute("date", DateTimeHelper.ToString(DateTime.FromOADate(lngIX)))
            ' Days past the season end belong only to the trailing duration window, so they are
            ' flagged beyond.
            If lngIX > lngSeasonIndex(1) Then eltValue.SetAttribute("beyond", "true")
            ' A missing daily value is written as empty text only when mblnCheckMissing is set;
            ' otherwise the stored number is written as is.
            If mblnCheckMissing Then
                If IsMissingDataNumeric(msngQ.Value(lngIX)) Then
                    eltValue.InnerText = ""
                Else
                    eltValue.InnerText = msngQ(lngIX).ToString("0.###############", getCulture)
                End If
            Else
                eltValue.InnerText = msngQ(lngIX).ToString("0.###############", getCulture)
            End If
            ' The stage value for the same day follows as value2, with the same beyond flag and
            ' missing-data rule.
            If mblnHasStageData Then
                eltValue2 = CType(eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value2")), XmlElement)
                eltValue2.SetAttribute("date", DateTimeHelper.ToString(DateTime.FromOADate(lngIX)))
                If lngIX > lngSeasonIndex(1) Then eltValue2.SetAttribute("beyond", "true")
                If mblnCheckMissing Then
                    If IsMissingDataNumeric(msngZ.Value(lngIX)) Then
                        eltValue2.InnerText = ""
                    Else
                        eltValue2.InnerText = msngZ(lngIX).ToString("0.###############", getCulture)
                    End If
                Else
                    eltValue2.InnerText = msngZ(lngIX).ToString("0.###############", getCulture)
                End If
            End If
            eltSeason.AppendChild(eltSeason.OwnerDocument.CreateTextNode(Environment.NewLine))
            lngIX += 1
        Loop
    End Sub

#End Region

#End Region

End Class
