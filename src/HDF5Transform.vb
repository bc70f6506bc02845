Imports H5Assist
Imports System.IO
Imports System.Globalization
Public Class HDF5Transform
    ''' <summary>
    ''' Gets the latest start date for a specified date.
    ''' </summary>
    ''' <param name="dateIn">Input Date</param>
    ''' <param name="lngInterval">Time interval in minutes ...if > 1,440, then assumes hourly</param>
    ''' <returns>Start date ending with first interval</returns>
    ''' <remarks></remarks>
    Private Function GetStartDate(ByVal dateIn As Date, ByVal lngInterval As Long) As Date
        ' Intervals outside the listed cases return Nothing, which is Date.MinValue.
        GetStartDate = Nothing
        Try
            If lngInterval <= 1440 Then
                'get rid of second and milliseconds...snap to nearest minute
                GetStartDate = Date.FromOADate(Int(dateIn.ToOADate) + (DatePart(DateInterval.Minute, dateIn) + lngInterval) / 24 / 60)
            ElseIf lngInterval = 10080 Then 'weekly
                ' Weekday counts Sunday as 1, so this lands on the following Sunday and keeps
                ' the time of day.
                GetStartDate = Date.FromOADate(dateIn.ToOADate + (8 - Weekday(dateIn)))
            ElseIf lngInterval = 43200 Then 'monthly
                If Month(dateIn) = 12 Then
                    GetStartDate = DateSerial(Year(dateIn) + 1, 1, 1)
                Else
                    GetStartDate = DateSerial(Year(dateIn), Month(dateIn) + 1, 1)
                End If
            ElseIf lngInterval = 525600 Then 'yearly
                GetStartDate = DateSerial(Year(dateIn) + 1, 1, 1)
            End If
            Exit Function
        Catch Excep As Exception
            Throw Excep
        End Try
    End Function
    ''' <summary>
    ''' Moves a date forward to the next boundary of the interval. 10080, 43200 and 525600 are
    ''' the weekly, monthly and yearly cases.
    ''' </summary>
    Public Function DateSnapped(ByVal dat As Date, ByVal lngInterval As Long) As Date
        Try


            ' Intervals up to a day go to the next whole multiple of lngInterval minutes after
            ' midnight, so 00:30 with 60 gives 01:00 and a date on a boundary moves a full
            ' interval. Any other value outside the four cases leaves the result at Date.MinValue.
            If lngInterval <= 1440 Then
                DateSnapped = DateAdd(DateInterval.Minute, (Int(dat.TimeOfDay.TotalMinutes / lngInterval) + 1) * lngInterval, dat.Date)
            ElseIf lngInterval = 10080 Then 'weekly
                ' Weekday counts Sunday as 1, so 8 - Weekday adds 1 to 7 days and lands on the
                ' following Sunday. A Sunday input moves a full week.
                dat = Date.FromOADate(dat.ToOADate + (8 - Weekday(dat)))
                DateSnapped = DateSerial(dat.Year, dat.Month, dat.Day) 'go to midnight (0:00:00)
            ElseIf lngInterval = 43200 Then
                If Month(dat) = 12 Then
                    DateSnapped = DateSerial(Year(dat) + 1, 1, 1)
                Else
                    DateSnapped = DateSerial(Year(dat), Month(dat) + 1, 1)
                End If
            ElseIf lngInterval = 525600 Then
                DateSnapped = DateSerial(Year(dat) + 1, 1, 1)
            End If
        Catch Excep As Exception
            Throw Excep
        End Try
    End Function
    ''' <summary>
    ''' Gets a date from a starting date, an index offset, and a a specified time interval.
    ''' </summary>
    ''' <param name="datStart">Starting Time and Date</param>
    ''' <param name="lngIndex">Index Offset</param>
    ''' <param name="lngInterval">Interval</param>
    ''' <returns>Date from starting month with month offset</returns>
    ''' <remarks></remarks>
    Public Function DateTime(ByVal datStart As Date, ByVal lngIndex As Integer, ByVal lngInterval As Integer, Optional ByVal SnapToInterval As Boolean = True) As Date
        Dim lngYrChange As Short
        Dim lngMonthChange As Short

        If lngInterval = 525600 Then 'year
            ' Feb 29 is pinned to Feb 28 for every target year, leap or not, so DateSerial
            ' never rolls it into March.
            If Date.IsLeapYear(Year(datStart)) AndAlso datStart.Month = 2 AndAlso datStart.Day = 29 Then
                DateTime = DateSerial(Year(datStart) + lngIndex, 2, 28).Add(datStart.TimeOfDay)
            Else
                DateTime = DateSerial(datStart.Year + lngIndex, datStart.Month, datStart.Day).Add(datStart.TimeOfDay)
            End If

        ElseIf lngInterval = 43200 Then 'month
            If lngIndex = -1 Then
                lngYrChange = IIf(datStart.Month = 1, -1, 0)
            Else
                ' Example: month 11 with index 1 gives a year change of 1 and month 0.
                ' DateSerial reads month 0 as December of the year before, so the net result
                ' is December of the same year.
                lngYrChange = Int((datStart.Month + lngIndex) / 12)
            End If
            If lngIndex = -1 Then
                lngMonthChange = IIf(datStart.Month = 1, 12, datStart.Month - 1)
            Else
                lngMonthChange = datStart.Month + lngIndex - 12 * Int((datStart.Month + lngIndex) / 12)
            End If
            ' Days 29 to 31 are pinned to 28 so the date exists in every target month; the
            ' original day is not restored later.
            If datStart.Day > 28 Then
                DateTime = DateSerial(Year(datStart) + lngYrChange, lngMonthChange, 28).Add(datStart.TimeOfDay)
            Else
                DateTime = DateSerial(Year(datStart) + lngYrChange, lngMonthChange, datStart.Day).Add(datStart.TimeOfDay)
            End If
        Else
            DateTime = DateAdd(DateInterval.Minute, lngInterval * lngIndex, datStart)
        End If
        If SnapToInterval = True Then
            ' Snapping moves the result to the next interval boundary: a sub-daily result on a
            ' boundary moves lngInterval minutes again, and monthly goes to the first of the
            ' following month.
            Return DateSnapped(DateTime, lngInterval)
        Else
            Return DateTime
        End If
    End Function
    Public Function ConvertToDaily(ByVal StartDate As Date, ByVal EndDate As Date, ByVal DateIn() As Date, ByVal ValueIn() As Double, ByVal TranfromType As TransFormType, ByVal TimeSeriesType As TSType, Optional ByVal MissValueList As List(Of Double) = Nothing, Optional HandleMissingData As Boolean = True) As SortedDictionary(Of Date, Double)
        Dim sortedDictMean As New SortedDictionary(Of Date, Double) 'SortedDictionary that has a date (key) and the mean value (value) that coresspond to that date; the date is the end of that day
        Try
            Dim DateDaily() As Date
            Dim ValueDaily() As Double
            Dim culture As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
            Dim MultipleCount As Long
            ' The native interval is taken from the first two samples only, so DateIn must
            ' hold regularly spaced dates; with fewer than two nothing is converted.
            If DateIn.GetUpperBound(0) > 0 Then MultipleCount = Math.Abs(DateDiff(DateInterval.Minute, DateIn(1), DateIn(0)))
            ' Formatting and parsing with the same en-US culture keeps only the calendar day
            ' of StartDate.
            Dim datStartDay As Date = Date.Parse(StartDate.ToString("MM/dd/yyyy 00:00:00", culture), culture) 'going to get rid of hours, minutes, and seconds ...pad part of 24 hours clock.
            Dim datEndDay As Date = EndDate
            ' Any nonzero hour, minute or second counts as True. DateSnapped with 1440 moves
            ' to the midnight that ends the day of EndDate.
            If EndDate.Minute + EndDate.Second + EndDate.Hour Then datEndDay = DateSnapped(EndDate, 1440)
            If DateIn.GetUpperBound(0) > 0 Then
                ' Series spanning a day or less are not converted, and the empty dictionary is
                ' returned.
                If Math.Abs(DateDiff(DateInterval.Minute, DateIn(0), DateIn(DateIn.GetUpperBound(0)))) > 1440 Then 'test for less than a day
                    Dim i1 As Long
                    Dim i2 As Long
                    i1 = Array.FindIndex(DateIn, Function(s) s = datStartDay)
                    If i1 = -1 Then
                        'need this for TransformFromAverageTo...don 't want to drop the first day...
                        If (TimeSeriesType <> TSType.Instantaneous OrElse TranfromType <> TransFormType.Mean) AndAlso DateIn(0) = DateAdd(DateInterval.Minute, MultipleCount, datStartDay) Then
                            Dim DateINTemp As List(Of Date) = DateIn.ToList()
                            DateINTemp.Insert(0, datStartDay)
                            DateIn = DateINTemp.ToArray()
                            DateINTemp.Clear()
                            DateINTemp = Nothing
                            Dim ValuesINTemp As List(Of Double) = ValueIn.ToList()
                            ValuesINTemp.Insert(0, -901)
                            ValueIn = ValuesINTemp.ToArray()
                            ValuesINTemp.Clear()
                            ValuesINTemp = Nothing
                            i1 = 0
                        Else
                            ' The first sample stamped at midnight opens the range.
                            For i As Long = 0 To DateIn.GetUpperBound(0)
                                If DateIn(i).Hour = 0 AndAlso DateIn(i).Minute = 0 AndAlso DateIn(i).Second = 0 Then
                                    i1 = i
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    i2 = Array.FindIndex(DateIn, Function(s) s = datEndDay)
                    If i2 = -1 Then
                        ' The last sample stamped at midnight closes the range when datEndDay
                        ' itself is absent.
                        For i As Long = DateIn.GetUpperBound(0) To 0 Step -1
                            If DateIn(i).Hour = 0 AndAlso DateIn(i).Minute = 0 AndAlso DateIn(i).Second = 0 Then
                                i2 = i
                                Exit For
                            End If
                        Next
                    End If
                    ' Both bounds must be found and in order; otherwise the resource message
                    ' 01212 is thrown.
                    If i2 >= i1 AndAlso i1 > -1 AndAlso i2 > -1 Then
                        ReDim DateDaily(i2 - i1)
                        ReDim ValueDaily(i2 - i1)
                        ' Copies i1 through i2 inclusive, which is i2 - i1 + 1 elements.
                        Array.Copy(DateIn, i1, DateDaily, 0, i2 - i1 + 1)
                        Array.Copy(ValueIn, i1, ValueDaily, 0, i2 - i1 + 1)
                        If HandleMissingData Then
                            If MissValueList IsNot Nothing AndAlso MissValueList.Count > 0 Then
                                For i As Long = 0 To ValueDaily.GetUpperBound(0)
                                    ' Matching uses exact Double equality, so a missing code
                                    ' must equal the stored value exactly.
                                    If MissValueList.Contains(ValueDaily(i)) Then
                                        ValueDaily(i) = -901
                                    End If
                                Next
                            End If
                        End If
                        ' The transforms run with their default HandleMissingData of False, so
                        ' a single -901 inside a day leaves that day at -901.
                        If TimeSeriesType = TSType.Instantaneous AndAlso TranfromType = TransFormType.Mean Then
                            sortedDictMean = Me.TransformFromInstantaneousAverageTo(DateDaily, ValueDaily, MultipleCount)
                        ElseIf TranfromType = TransFormType.Mean Then
                            sortedDictMean = Me.TransformFromAverageTo(DateDaily, ValueDaily, MultipleCount)
                        ElseIf TranfromType = TransFormType.Max Then
                            sortedDictMean = TransformFromUseMax(DateDaily, ValueDaily, MultipleCount)
                        ElseIf TranfromType = TransFormType.Min Then
                            sortedDictMean = TransformFromUseMin(DateDaily, ValueDaily, MultipleCount)
                        Else
                            Throw New Exception(String.Format("{0}.", EFM_RM.GetString("01212")))
                        End If
                    Else
                        Throw New Exception(String.Format("{0}.", EFM_RM.GetString("01212")))
                    End If
                End If
            End If
        Catch Excep As Exception
            Throw Excep
        End Try
        Return sortedDictMean
    End Function
    Public Function TransformFromInstantaneousAverageTo(ByVal DateTimesIn() As Date, ByVal ValuesIn() As Double, ByVal IntervalInMinutes As Long, Optional ByVal NewIntervalInMinutes As Long = 1440) As SortedDictionary(Of Date, Double)
        ' Trapezoidal weighting: the two boundary samples count once and every interior sample
        ' counts twice, so the divisor is 2 * NewIntervalInMinutes / IntervalInMinutes. With
        ' hourly data and a daily target it is 48, which is 2 boundary weights plus 23
        ' interior samples times 2.
        Dim numDataPointsToAverageSinglePrevious As Double = 2 * NewIntervalInMinutes / IntervalInMinutes
        Dim TimeCounter As Long = 1
        Dim j As Long
        Dim sortedDictMean As New SortedDictionary(Of Date, Double) 'SortedDictionary that has a date (key) and the mean value (value) that coresspond to that date; the date is the end of that day
        Dim Prev As Double = Double.MinValue
        Dim cur As Double = 0
        Dim lastDay As Double = 0
        Dim PeriodVal As Double = 0
        Dim StartDate As Date
        If DateTimesIn(0).Minute = 0 AndAlso DateTimesIn(0).Hour = 0 AndAlso DateTimesIn(0).Second = 0 Then
            StartDate = DateTimesIn(0)
        Else
            StartDate = DateSnapped(DateTimesIn(0), NewIntervalInMinutes)
        End If
        Dim datePrev As Date = StartDate
        ' The first end is built without snapping and later ones with snapping, while
        ' TimeCounter lags by one, because snapping moves one extra interval. From a midnight
        ' start S with a daily target the ends are S+1 day, then S+2 (counter 1, snapped),
        ' then S+3 (counter 2, snapped).
        Dim dateEnd As Date = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, False)
        For i As Long = 0 To DateTimesIn.GetUpperBound(0)  'For each date and value in the native data
            ' Samples before the first window, which starts at the next midnight, are passed over.
            If DateTimesIn(i) < StartDate Then Continue For
            ' Unlike the period-average transforms, a sample exactly at datePrev also opens
            ' the window, so the starting midnight sample becomes the first opening value.
            If DateTimesIn(i) >= datePrev AndAlso DateTimesIn(i) <= dateEnd Then
                sortedDictMean.Add(dateEnd, -901)
                PeriodVal = 0
                If Prev = Double.MinValue Then
                    Prev = ValuesIn(i)
                Else
                    Prev = cur
                End If
                lastDay = 0
                If Prev = -901 Then
                    PeriodVal = -901
                End If
            ElseIf DateTimesIn(i) > dateEnd Then
                ' No sample falls in this window (a gap): it stays -901, and so does the next
                ' window, whose opening sample is missing.
                sortedDictMean.Add(dateEnd, -901)
                PeriodVal = -901
                cur = -901
            End If
            For j = i To DateTimesIn.GetUpperBound(0)
                If DateTimesIn(j) <= dateEnd Then
                    cur = ValuesIn(j)
                End If

                If cur = -901 Then
                    PeriodVal = -901
                End If
                If DateTimesIn(j) < dateEnd Then
                    If DateTimesIn(j) > datePrev AndAlso PeriodVal <> -901 Then
                        lastDay = lastDay + ValuesIn(j)
                    End If
                    ' Moving i forward by hand skips the interior samples. The sample at
                    ' dateEnd stops the scan, and its value stays in cur as the next period's
                    ' opening value.
                    i = i + 1
                Else 'Advance i to j so that when you loop to top of for next i = j...no need to recalculate values.
                    Exit For
                End If
            Next
            ' A sample past dateEnd (after a gap) is not used yet, so Next comes back to it.
            If i <= DateTimesIn.GetUpperBound(0) AndAlso DateTimesIn(i) > dateEnd Then i = i - 1
            If PeriodVal <> -901 Then
                ' Prev is the previous period's closing sample, reused here as this period's
                ' opening sample; lastDay holds only the interior samples.
                PeriodVal = (cur + Prev + 2 * lastDay) / numDataPointsToAverageSinglePrevious
                sortedDictMean(dateEnd) = PeriodVal
            End If
            datePrev = dateEnd
            dateEnd = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, True)
            TimeCounter = TimeCounter + 1
        Next
        Return sortedDictMean
    End Function
    ''' <summary>
    ''' Translates time series daily average and instantaneous values into daily average or minimums.
    ''' </summary>
    ''' <param name="ValuesIn">The value array to convert.</param>
    ''' <param name="DateTimesIn">The date and time of each value.</param>
    ''' <param name="IntervalInMinutes">The original interval (minutes) of the values.</param>
    ''' <param name="NewIntervalInMinutes">The new output interval (minutes) of the values.</param>
    ''' <returns>The values as a sorted dictionary where the key is the datetime and the value is the average of the time period.</returns>
    ''' <remarks></remarks>
    Public Function TransformFromAverageTo(ByVal DateTimesIn() As Date, ByVal ValuesIn() As Double, ByVal IntervalInMinutes As Long, Optional ByVal NewIntervalInMinutes As Long = 1440, Optional HandleMissingData As Boolean = False) As SortedDictionary(Of Date, Double)
        Dim numDataPointsToAverageSinglePrevious As Double = 2 * NewIntervalInMinutes / IntervalInMinutes
        Dim TimeCounter As Long = 1
        Dim j As Long
        Dim sortedDictMean As New SortedDictionary(Of Date, Double) 'SortedDictionary that has a date (key) and the mean value (value) that coresspond to that date; the date is the end of that day
        Dim countValue As Double = 0 'data points for that period
        Dim PeriodSum As Double = 0
        Dim PeriodVal As Double = 0
        Dim StartDate As Date
        If DateTimesIn(0).Minute = 0 AndAlso DateTimesIn(0).Hour = 0 AndAlso DateTimesIn(0).Second = 0 Then
            StartDate = DateTimesIn(0)
        Else
            StartDate = DateSnapped(DateTimesIn(0), NewIntervalInMinutes)
        End If
        Dim datePrev As Date = StartDate
        Dim dateEnd As Date = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, False)
        For i As Long = 0 To DateTimesIn.GetUpperBound(0)  'For each date and value in the native data
            ' A window takes samples after datePrev up to and including dateEnd; a sample
            ' exactly at datePrev belongs to the window before.
            If DateTimesIn(i) > datePrev AndAlso DateTimesIn(i) <= dateEnd Then
                ' Each period starts as -901 and is overwritten only when it has valid data.
                sortedDictMean.Add(dateEnd, -901)
                PeriodSum = 0
                countValue = 0
                For j = i To DateTimesIn.GetUpperBound(0)
                    If DateTimesIn(j) <= dateEnd Then
                        If DateTimesIn(j) > datePrev AndAlso countValue > -901.1 Then
                            If ValuesIn(j) > -901 Then
                                PeriodSum = PeriodSum + ValuesIn(j)
                                countValue = countValue + 1
                            ElseIf HandleMissingData = False Then
                                countValue = -901
                            End If
                        End If
                    Else 'Advance i to j so that when you loop to top of for next i = j...no need to recalculate values.
                        Exit For
                    End If
                Next
                ' j is the first sample past dateEnd; setting i to j - 1 makes Next resume
                ' there.
                i = j - 1
                ' A count of zero or below keeps the -901 placeholder, which also avoids
                ' dividing by zero.
                If countValue > 0 Then
                    PeriodVal = PeriodSum / countValue
                    sortedDictMean(dateEnd) = PeriodVal
                End If
                datePrev = dateEnd
                dateEnd = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, True)
                TimeCounter = TimeCounter + 1
            ElseIf DateTimesIn(i) > dateEnd Then
                ' No sample falls in this window (a gap): it stays -901, and sample i is looked at
                ' again for the next window.
                sortedDictMean.Add(dateEnd, -901)
                datePrev = dateEnd
                dateEnd = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, True)
                TimeCounter = TimeCounter + 1
                i = i - 1
            End If
        Next
        Return sortedDictMean
    End Function
    ''' <summary>
    ''' Translates time series values to maximum values.
    ''' </summary>
    ''' <param name="ValuesIn">The value array to convert.</param>
    ''' <param name="DateTimesIn">The date and time of each value.</param>
    ''' <param name="IntervalInMinutes">The original interval (minutes) of the values.</param>
    ''' <param name="NewIntervalInMinutes">The new output interval (minutes) of the values.</param>
    ''' <returns>The values as a sorted dictionary where the key is the datetime and the value is the maximum of the time period.</returns>
    ''' <remarks></remarks>
    Public Function TransformFromUseMax(ByVal DateTimesIn() As Date, ByVal ValuesIn() As Double, ByVal IntervalInMinutes As Long, Optional ByVal NewIntervalInMinutes As Long = 1440, Optional HandleMissingData As Boolean = False) As SortedDictionary(Of Date, Double)
        Dim TimeCounter As Long = 1
        Dim j As Long
        Dim sortedDictMax As New SortedDictionary(Of Date, Double) 'SortedDictionary that has a date (key) and the mean value (value) that coresspond to that date; the date is the end of that day
        Dim countValue As Double = 0 'data points for that period
        Dim PeriodMax As Double = 0
        Dim StartDate As Date
        If DateTimesIn(0).Minute = 0 AndAlso DateTimesIn(0).Hour = 0 AndAlso DateTimesIn(0).Second = 0 Then
            StartDate = DateTimesIn(0)
        Else
            StartDate = DateSnapped(DateTimesIn(0), NewIntervalInMinutes)
        End If
        Dim datePrev As Date = StartDate
        Dim dateEnd As Date = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, False)
        For i As Long = 0 To DateTimesIn.GetUpperBound(0)  'For each date and value in the native data
            If DateTimesIn(i) > datePrev AndAlso DateTimesIn(i) <= dateEnd Then
                sortedDictMax.Add(dateEnd, -901)
                PeriodMax = 0
                countValue = 0
                For j = i To DateTimesIn.GetUpperBound(0)
                    If DateTimesIn(j) <= dateEnd Then
                        ' The first sample in the window seeds the maximum instead of the
                        ' initial 0, so periods with only negative values are handled.
                        If j = i Then
                            PeriodMax = ValuesIn(j)
                        End If
                        If DateTimesIn(j) > datePrev AndAlso countValue > -901 Then
                            If ValuesIn(j) > -901 AndAlso countValue > -901 Then
                                If ValuesIn(j) > PeriodMax Then PeriodMax = ValuesIn(j)
                                countValue = countValue + 1
                            ElseIf HandleMissingData = False Then
                                ' Once a missing value is seen, no further samples count and
                                ' the -901 placeholder is kept.
                                countValue = -901
                            End If
                        End If
                    Else 'Advance i to j so that when you loop to top of for next i = j...no need to recalculate values.
                        Exit For
                    End If
                Next
                i = j - 1
                If countValue > -901 Then
                    sortedDictMax(dateEnd) = PeriodMax
                End If
                datePrev = dateEnd
                dateEnd = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, True)
                TimeCounter = TimeCounter + 1
            ElseIf DateTimesIn(i) > dateEnd Then
                ' No sample falls in this window (a gap): it stays -901, and sample i is looked at
                ' again for the next window.
                sortedDictMax.Add(dateEnd, -901)
                datePrev = dateEnd
                dateEnd = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, True)
                TimeCounter = TimeCounter + 1
                i = i - 1
            End If
        Next
        Return sortedDictMax
    End Function
    ''' <summary>
    ''' Translates time series values to minimum values.
    ''' </summary>
    ''' <param name="ValuesIn">The value array to convert.</param>
    ''' <param name="DateTimesIn">The date and time of each value.</param>
    ''' <param name="IntervalInMinutes">The original interval (minutes) of the values.</param>
    ''' <param name="NewIntervalInMinutes">The new output interval (minutes) of the values.</param>
    ''' <returns>The values as a sorted dictionary where the key is the datetime and the value is the minimum of the time period.</returns>
    ''' <remarks></remarks>
    Public Function TransformFromUseMin(ByVal DateTimesIn() As Date, ByVal ValuesIn() As Double, ByVal IntervalInMinutes As Long, Optional ByVal NewIntervalInMinutes As Long = 1440, Optional HandleMissingData As Boolean = False) As SortedDictionary(Of Date, Double)
        Dim TimeCounter As Long = 1
        Dim j As Long
        Dim sortedDictMin As New SortedDictionary(Of Date, Double) 'SortedDictionary that has a date (key) and the mean value (value) that coresspond to that date; the date is the end of that day
        Dim countValue As Double = 0 'data points for that period
        Dim PeriodMin As Double = 0
        Dim StartDate As Date
        If DateTimesIn(0).Minute = 0 AndAlso DateTimesIn(0).Hour = 0 AndAlso DateTimesIn(0).Second = 0 Then
            StartDate = DateTimesIn(0)
        Else
            StartDate = DateSnapped(DateTimesIn(0), NewIntervalInMinutes)
        End If
        Dim datePrev As Date = StartDate
        Dim dateEnd As Date = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, False)
        For i As Long = 0 To DateTimesIn.GetUpperBound(0)  'For each date and value in the native data
            If DateTimesIn(i) > datePrev AndAlso DateTimesIn(i) <= dateEnd Then
                sortedDictMin.Add(dateEnd, -901)
                PeriodMin = 0
                countValue = 0
                For j = i To DateTimesIn.GetUpperBound(0)
                    If DateTimesIn(j) <= dateEnd Then
                        ' The samples up to the first one counted seed the minimum instead of the initial 0,
                        ' so periods with only positive values, or a missing first sample, report neither 0 nor -901.
                        If countValue = 0 Then
                            PeriodMin = ValuesIn(j)
                        End If
                        If DateTimesIn(j) > datePrev AndAlso countValue > -901 Then
                            If ValuesIn(j) > -901 AndAlso countValue > -901 Then
                                If ValuesIn(j) < PeriodMin Then
                                    PeriodMin = ValuesIn(j)
                                End If
                                countValue = countValue + 1
                            ElseIf HandleMissingData = False Then
                                countValue = -901
                            End If
                        End If
                    Else 'Advance i to j so that when you loop to top of for next i = j...no need to recalculate values.
                        Exit For
                    End If
                Next
                i = j - 1
                If countValue > -901 Then
                    sortedDictMin(dateEnd) = PeriodMin
                End If
                datePrev = dateEnd
                dateEnd = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, True)
                TimeCounter = TimeCounter + 1
            ElseIf DateTimesIn(i) > dateEnd Then
                ' No sample falls in this window (a gap): it stays -901, and sample i is looked at
                ' again for the next window.
                sortedDictMin.Add(dateEnd, -901)
                datePrev = dateEnd
                dateEnd = DateTime(StartDate, TimeCounter, NewIntervalInMinutes, True)
                TimeCounter = TimeCounter + 1
                i = i - 1
            End If
        Next
        Return sortedDictMin
    End Function
    ''' <summary>
    ''' Returns every step from the start through the end inclusive. The interval must be
    ''' positive or the loop never ends.
    ''' </summary>
    Private Function GetTimeArrayFromStartEndDateInterval(datStart As Date, datEnd As Date, interval As Long) As List(Of Date)
        Dim startDate As Date
        ' A start with a nonzero minute is moved forward to the next interval boundary by DateSnapped.
        If datStart.Minute = 0 Then
            startDate = datStart
        Else
            startDate = DateSnapped(datStart, interval)
        End If
        ' An unset start or end gives an empty list.
        If datStart = Date.MinValue OrElse datEnd = Date.MinValue Then Return New List(Of Date)
        Dim datecount As New List(Of Date)

        Do While startDate <= datEnd
            datecount.Add(startDate)
            ' Steps are fixed minute counts, so 43200 is always 30 days, not a calendar month.
            startDate = startDate.AddMinutes(interval)
        Loop
        Return datecount
    End Function
    Public Function ReadHDF5OneDateDataset(ByVal pathToFile As String, ByVal InputDateAndTimeHDFTableName As String) As List(Of Date)

        Dim datesRead As New List(Of Date)
        ' A missing file yields an empty list rather than an error.
        If File.Exists(pathToFile) Then
            Dim hr As New H5Reader(pathToFile)
            Dim datesFromFile() As String
            ' The reader is released before parsing, and also when the read fails, so neither
            ' leaves the file open.
            Try
                datesFromFile = HDRReadOneDDatasetString(hr, InputDateAndTimeHDFTableName)
            Finally
                hr.Dispose()
            End Try
            hr = Nothing
            ' Date.Parse uses the current culture, so the stored strings must be in a format
            ' that culture accepts.
            datesRead = datesFromFile.ToList().ConvertAll(Function(str) Date.Parse(str))
            ReDim datesFromFile(0)
            datesFromFile = Nothing
        End If
        Return datesRead
    End Function
    Public Function HDRReadOneDDatasetString(hr As H5Assist.H5Reader, path As String) As String()
        Dim strings() As String = Nothing
        hr.ReadDataset(path, strings)
        Return strings
    End Function
    Private Function ReadHDF5Dates(objHDF5Import As HDF5Import) As List(Of Date)

        Dim datedat As New List(Of Date)
        ' With time linking, the dates of all files are joined in list order.
        If objHDF5Import.UseTimeLinkMultipleHDFFiles Then
            Dim initTransitions As Integer = objHDF5Import.FlowRegimeInputFilesNumberOfTimeStepsToSkip
            For multFileCount As Integer = 0 To objHDF5Import.FlowRegimeInputFiles.Count - 1
                If File.Exists(objHDF5Import.FlowRegimeInputFiles(multFileCount)) = False Then
                    Dim message As String = String.Format("{0} {2} {1}.", EFM_RM.GetString("01213"), EFM_RM.GetString("01214"), objHDF5Import.FlowRegimeInputFiles(multFileCount))
                    Throw New Exception(message)
                End If
                Dim datesread2 As List(Of Date) = ReadHDF5OneDateDataset(objHDF5Import.FlowRegimeInputFiles(multFileCount), objHDF5Import.InputDateAndTimeHDFTableName)
                ' Example for First: three files of 100 dates with a skip of 1 give 100 + 99 +
                ' 99 = 298 dates, so the step shared at each file boundary is kept once. A
                ' skip larger than a file's date count makes RemoveRange throw.
                If objHDF5Import.UseFlowRegimeInputFilesTransitionSkip AndAlso initTransitions > 0 Then
                    If objHDF5Import.FlowRegimeInputFilesTransitionType = HDF5Import.TransitionType.First AndAlso multFileCount > 0 Then 'remove first if not first
                        datesread2.RemoveRange(0, initTransitions)

                    ElseIf objHDF5Import.FlowRegimeInputFilesTransitionType = HDF5Import.TransitionType.Last AndAlso multFileCount < objHDF5Import.FlowRegimeInputFiles.Count - 1 Then 'remove last if not last
                        datesread2.RemoveRange(datesread2.Count - initTransitions, initTransitions)
                    End If
                End If
                datedat.AddRange(datesread2)
                datesread2.Clear()
                datesread2 = Nothing
            Next
        Else
            ' Without time linking, only the first file is read.
            If File.Exists(objHDF5Import.FlowRegimeInputFiles(0)) = False Then
                Dim message As String = String.Format("{0} {2} {1}.", EFM_RM.GetString("01213"), EFM_RM.GetString("01214"), objHDF5Import.FlowRegimeInputFiles(0))
                Throw New Exception(message)
            End If
            datedat = ReadHDF5OneDateDataset(objHDF5Import.FlowRegimeInputFiles(0), objHDF5Import.InputDateAndTimeHDFTableName)
        End If
        Return datedat
    End Function
    Public Function GetDatesHDF5Import(objHDF5Import As HDF5Import) As List(Of Date)
        Dim dateArray As New List(Of Date)
        If objHDF5Import.InputDateAndTimeUseHDFTable Then
            Dim dt As List(Of Date) = ReadHDF5Dates(objHDF5Import)
            Dim inter As Integer = ModHDF5.GetIntervalInMinutes(dt)
            ' The range is rebuilt from the first date, the count and the interval, so gaps or
            ' irregular steps in the stored table are not carried over. Example: 10 dates 60
            ' minutes apart give an end 540 minutes after the first.
            Dim endDat As Date = DateAdd(DateInterval.Minute, (dt.Count - 1) * inter, dt(0))
            dateArray = GetTimeArrayFromStartEndDateInterval(dt.First, endDat, inter)
            dt.Clear()
            dt = Nothing
        Else
            dateArray = GetTimeArrayFromStartEndDateInterval(objHDF5Import.InputSpecifyStartAndEndStarting, objHDF5Import.InputSpecifyStartAndEndEnding, objHDF5Import.InputSpecifyStartAndEndInterval)
        End If
        Dim startIndex As Long = 0
        ' The end is trimmed first so both indices refer to positions in the untrimmed list.
        ' Example: 100 dates with end 49 and start 10 keep rows 10 through 49, which is 40
        ' dates.
        If objHDF5Import.InputDateAndTimeHDFTableNameColumnRowUseEnd Then
            Dim endIndex As Long = objHDF5Import.InputDateAndTimeHDFTableNameColumnRowEnd
            If dateArray.Count > endIndex Then dateArray.RemoveRange(endIndex + 1, dateArray.Count - 1 - endIndex)
        End If
        If objHDF5Import.InputDateAndTimeHDFTableNameColumnRowUseStart Then
            startIndex = objHDF5Import.InputDateAndTimeHDFTableNameColumnRowStart
            If dateArray.Count - 1 > startIndex Then dateArray.RemoveRange(0, startIndex)
        End If
        Return dateArray
    End Function
    Public Enum TransFormType
        None = -1
        Mean = 0
        Max = 1
        Min = 2
    End Enum
    Public Enum TSType
        Instantaneous = 0
        PeriodAverage = 1
        Average = PeriodAverage
    End Enum
    Public Enum AggregationTypes
        atUseHighest = 0
        atUseLast = 1
        atUseAverage = 2
    End Enum
    Public Sub New()
        ' Resources are set up, when EFM_RM is still unset, as every class sets them up, with the
        ' language fall-back.
        CheckSetEFM_RM()
    End Sub
End Class
