' Sorts a set of flow/stage (Q/Z) records and computes one result for the query mode set in
' mlngFreqUserSetting: their mean, a reverse lookup of a requested flow or stage (single or a
' Min/Max range), or the value at a percent chance of exceedance through ComputePP. Records that
' are null, or whose water year is in mdictMissingWY, are dropped first, and if none remain an
' error is raised. When meltDump is set, every record is written to a freqanalysis or duranalysis
' element, largest first, with its rank and exceedance frequency. The computed rows are slotted in
' among them at their sorted position and marked with sel = -1, and requested values beyond the
' record range get error entries at the top or bottom. Class fields supply the settings, the
' requested values and the rating curve.
Imports System.Collections.Generic
Imports System.Xml
Imports VB = Microsoft.VisualBasic
Imports System.IO.Path
Imports System.Windows.Forms

Partial Public Class QZData

    ''' <summary>
    ''' NoInlining and NoOptimization tell the JIT to keep this method as its own frame and leave
    ''' its code unoptimized, so its locals and call site stay as written when debugging or reading
    ''' stack traces.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Function ExceedanceQuery(ByRef oQZin() As QZ, ByRef PPChoice As enuPlotPosnSelection) As List(Of QZ)

        ' Holds the target non-exceedance fraction in percentile mode, then is overwritten in the
        ' XML loop with each row's exceedance fraction.
        Dim sngFreq As Double
        Dim StatArray(-1) As Double
        ' EFreq and lPointer are handed to ComputePP in percentile mode and read back in the XML
        ' loop to find which sorted rows the percentile falls between. sngB is the
        ' plotting-position constant.
        Dim EFreq, sngB As Double
        Dim lPointer As Integer

        Dim oQZall As New List(Of QZ) ' All lookups or calculated data will be maintained in this collection.
        Dim oQZall2 As New Dictionary(Of String, QZ) ' Some lookups (Exceedance Mode) will have both Q,Z values.
        ' oRank and oFreq collect the rank and frequency of each computed row; a second entry is
        ' read only by range lookups.
        Dim oRank As New List(Of Integer)
        Dim oFreq As New List(Of Double)
        Dim oXMLelement As XmlElement
        Dim oXMLelement2 As XmlElement

        CheckSetEFM_RM() ' Class level string table.

        Dim lngWY As Integer

        ' This health check ensures that all Q/Z passed to this method, have a water year identified.
        ' They could of course be passed in without a "selected" data and this has to be supported too.
        ' However, if you happen to pass a Q/Z without a WY as part of the "selected" data, then something
        ' is wrong in the system and you are expected to correct the problem, NOT kludge around the problem.
        ' That's why this preconditioning".
        Dim iSorted As Integer = 0
        Dim oQZcopy(0) As QZ
        ' Counts through as many entries as oQZin holds. iSorted counts only the entries kept, so
        ' oQZcopy and StatArray stay packed with no gaps.
        For iOrig As Integer = 1 To oQZin.GetUpperBound(0) - oQZin.GetLowerBound(0) + 1
            lngWY = GetWYFromQZ(oQZin(iOrig - 1))
            If Not oQZin(iOrig - 1) Is Nothing Then
                ' Entries whose water year is listed in mdictMissingWY are left out of the sort,
                ' the statistics and the listing alike.
                If Me.mdictMissingWY.Contains(lngWY) Then
                    ' This one was noted to be missing a WY.
                    Debug.WriteLine("Company code pointer not found.")
                    Continue For ' Don't process this one.
                End If
                ' Both arrays grow by one slot per kept entry, which keeps StatArray(k) the sort
                ' key for oQZcopy(k).
                ReDim Preserve oQZcopy(iSorted)
                ' The clone is what gets stored; from here on only oQZcopy is read, never oQZin.
                oQZcopy(iSorted) = oQZin(iOrig - 1).Clone
                ReDim Preserve StatArray(iSorted)
                StatArray(iSorted) = oQZcopy(iSorted).Q
                If Me.mlngFreqUserSetting = enuFreqCalcTypes.frqLookup AndAlso Not IsFlowLookup Then
                    ' Use stage value as the ordinate if doing a stage-based lookup.
                    StatArray(iSorted) = oQZcopy(iSorted).Z
                End If
                iSorted += 1
            Else

            End If
        Next

        ' Every entry was null or had a missing water year. The dump element is dropped and
        ' Err.Raise throws, so nothing after this runs.
        If iSorted = 0 Then
            If Not IsNothing(meltDump) Then meltDump = Nothing

            Err.Raise(7103,, String.Format("{0}", ModLanguage.EFM_RM.GetString("01232")))
        End If
        ' index gets one slot per kept row. The code below reads index(k) - 1 as a position in
        ' oQZcopy, with index(0) taken as the smallest value and index(iSorted - 1) as the
        ' largest, so row order comes from index alone.
        Dim index(iSorted - 1) As Integer
        qsort(StatArray, index)

        ' The sort keys are not needed once index is set; only index and oQZcopy are read from
        ' here on.
        ReDim StatArray(0)

        ' Only settings from ppWeibull through ppDiscrete take a constant from msngPPGenConst. Any
        ' other setting uses 0, which turns the general formula in the loop into 1 - j / (n + 1).
        If Me.mlngPPuserSetting(PPChoice) >= enuPlotPosns.ppWeibull AndAlso _
            Me.mlngPPuserSetting(PPChoice) <= enuPlotPosns.ppDiscrete _
        Then
            sngB = msngPPGenConst(Me.mlngPPuserSetting(PPChoice))
        Else
            sngB = 0.0
        End If

        ' Each list starts with a single 0 so that oRank(0) and oFreq(0) exist for the calls
        ' below; in mean mode they stay 0. A range lookup passes the lists whole, and later code
        ' reads a second entry from them.
        oQZall.Clear()
        oFreq.Clear()
        oRank.Clear()
        oRank.Add(0)
        oFreq.Add(0)
        ' No other setting adds anything to oQZall.
        Select Case Me.mlngFreqUserSetting

            Case enuFreqCalcTypes.frqMean

                ' The mean itself does not depend on sort order, but index is still used to place
                ' the mean row in the listing.
                oQZall.Add(AverageOf(oQZcopy))

            Case enuFreqCalcTypes.frqLookup
                If Not IsRangeLookup Then
                    oQZall.Add(ReverseLookup(oQZcopy, index, iSorted, oRank(0), oFreq(0), PPChoice, sngB))
                Else
                    oQZall2 = ReverseLookupRange(oQZcopy, index, iSorted, oRank, oFreq, PPChoice, sngB)
                    ' Min goes to position 0 and Max to position 1. All later code pairs
                    ' oQZall.Item(0) with the requested minimum and Item(1) with the requested
                    ' maximum.
                    oQZall.Add(oQZall2("Min"))
                    oQZall.Add(oQZall2("Max"))
                End If


            Case enuFreqCalcTypes.frqPercentile
                ' I think the reason for this mess is to handle a seasonal weighting as an exceedance query.
                ' Weighted sum of percent chance exceedance within a flow season.
                sngFreq = 1 - msngPercentChanceExceedance / 100
                ' A 10 percent chance of exceedance gives sngFreq = 1 - 10 / 100 = 0.9. ComputePP
                ' also receives EFreq and lPointer, which the percentile branch of the XML loop
                ' reads back.
                oQZall.Add(ComputePP(PPChoice, oQZcopy, index, iSorted, sngFreq, EFreq, lPointer, sngB, oRank(0), oFreq(0)))


        End Select

        Dim sDate As String = ""
        ' Without meltDump only the computed rows are returned. Everything below builds the XML
        ' listing of all rows.
        If Not IsNothing(meltDump) Then
            ' These tests only needed if the data errors will be plotted.
            If Me.mlngFreqUserSetting <> enuFreqCalcTypes.frqMean Then
                ' In mean mode oRank and oFreq were never filled, so the computed row's rank and
                ' frequency are left alone.
                oQZall.Item(0).Rank = oRank.Item(0)
                oQZall.Item(0).Freq = oFreq.Item(0)
                ' The second rank and frequency apply only to the Max entry of a range lookup.
                If IsRangeLookup AndAlso oQZall.Count > 1 Then
                    oQZall.Item(1).Rank = oRank.Item(1)
                    oQZall.Item(1).Freq = oFreq.Item(1)
                End If
            End If
            ' Written only when at least one water year was recorded as missing.
            If mdictMissingWY.Count > 0 Then meltDump.SetAttribute("missingwy", GetAllMissingWY)

            Dim elNewFreq As XmlElement ' All WY will be added to this one element.
            ' PPChoice decides both the element name and the UseFrequency flag on each computed
            ' row.
            If PPChoice = enuPlotPosnSelection.ppsUseFrequency Then
                oQZall.Item(0).UseFrequency = True
                elNewFreq = meltDump.OwnerDocument.CreateElement("freqanalysis")
                If IsRangeLookup AndAlso oQZall.Count > 1 Then
                    oQZall.Item(1).UseFrequency = True
                End If
            Else
                oQZall.Item(0).UseFrequency = False
                elNewFreq = meltDump.OwnerDocument.CreateElement("duranalysis")
                If IsRangeLookup AndAlso oQZall.Count > 1 Then
                    oQZall.Item(1).UseFrequency = False
                End If
            End If
            ' If meltDump has no season child, SelectSingleNode returns Nothing and InsertBefore
            ' appends the new element at the end instead.
            meltDump.InsertBefore(elNewFreq, meltDump.SelectSingleNode("season"))
            elNewFreq.SetAttribute("pp", mlngPPuserSetting(PPChoice))
            If Me.mlngFreqUserSetting = QZData.enuFreqCalcTypes.frqMean Then
                elNewFreq.SetAttribute("mean", "true")
            End If

            ' bAlreadyProcessed stops a computed row from being written twice. In a range lookup,
            ' bLowRangeAdded tracks the Max entry (oQZall.Item(1)) and bHighRangeAdded tracks the
            ' Min entry (Item(0)). bAlreadyProcessed is set only once both are in.
            Dim bAlreadyProcessed As Boolean = False
            Dim bLowRangeAdded As Boolean = False
            Dim bHighRangeAdded As Boolean = False
            If Me.mlngFreqUserSetting = QZData.enuFreqCalcTypes.frqLookup Then
                elNewFreq.SetAttribute("lookup", "true")
                If IsRangeLookup Then
                    elNewFreq.SetAttribute("israngelookup", "true")
                    ' A bound with no value is written as -901.
                    elNewFreq.SetAttribute("range_min", IIf(msngRangeFlowStageRequested.Min.HasValue, msngRangeFlowStageRequested.Min.Value.ToString(getCulture), -901))
                    elNewFreq.SetAttribute("range_max", IIf(msngRangeFlowStageRequested.Max.HasValue, msngRangeFlowStageRequested.Max.Value.ToString(getCulture), -901))
                End If
                If Not IsFlowLookup Then elNewFreq.SetAttribute("stagelookup", "true")
                If IsFlowDurationOption Then
                    elNewFreq.SetAttribute("isflowdurationoption", "true")
                    elNewFreq.SetAttribute("flowdurationexceedance", FlowDurationOptionValue.ToString(getCulture))

                End If
                ' When sngReverseLookupErr is not -901, requested values above the largest record
                ' value get error entries here, before any row is written, so they head the
                ' listing. Setting the flags keeps the loop from placing them again.
                If sngReverseLookupErr <> -901 Then
                    Dim sQZtype As String = IIf(IsFlowLookup, "q", "z")
                    ' oQZcopy(index(iSorted - 1) - 1) is the largest value, compared by Q for a
                    ' flow lookup and by Z for a stage lookup. Example: a record maximum Q of 500
                    ' and a requested Max of 650 add the Max error entry.
                    If (msngRangeFlowStageRequested.Max > oQZcopy(index(iSorted - 1) - 1).Q AndAlso IsRangeLookup AndAlso IsFlowLookup) OrElse _
                        (msngRangeFlowStageRequested.Max > oQZcopy(index(iSorted - 1) - 1).Z AndAlso IsRangeLookup AndAlso Not (IsFlowLookup)) _
                    Then
                        BuildLookupValueErr(oQZall.Item(1), elNewFreq, msngRangeFlowStageRequested.Max, sQZtype)
                        bLowRangeAdded = True
                    End If

                    ' Min is checked on its own, so a range lying wholly above the record adds
                    ' both error entries.
                    If msngRangeFlowStageRequested.Min > oQZcopy(index(iSorted - 1) - 1).Q AndAlso IsRangeLookup AndAlso IsFlowLookup OrElse _
                        (msngRangeFlowStageRequested.Min > oQZcopy(index(iSorted - 1) - 1).Z AndAlso IsRangeLookup AndAlso Not (IsFlowLookup)) _
                    Then
                        BuildLookupValueErr(oQZall.Item(0), elNewFreq, msngRangeFlowStageRequested.Min, sQZtype)
                        bHighRangeAdded = True
                    End If

                    If (msngFlowStageRequested > oQZcopy(index(iSorted - 1) - 1).Q AndAlso Not (IsRangeLookup) AndAlso (IsFlowLookup)) OrElse _
                    (msngFlowStageRequested > oQZcopy(index(iSorted - 1) - 1).Z AndAlso Not (IsRangeLookup) AndAlso Not (IsFlowLookup)) _
                    Then
                        BuildLookupValueErr(oQZall.Item(0), elNewFreq, msngFlowStageRequested, sQZtype)
                        bAlreadyProcessed = True
                    End If

                End If
            End If

            ' Rows are visited from largest to smallest, and a row's rank is iSorted - jReverse +
            ' 1: with 5 rows, jReverse = 5 is rank 1 and jReverse = 1 is rank 5. Computed rows are
            ' placed by appending them just before or just after the current row.
            For jReverse As Integer = iSorted To 1 Step -1
                ' Shouldn't really need this ... instead I should discern when this happens
                ' and figure out why a zero rank is set to the value at an EXCEEDANCE freq of zero.
                ' I have found the reason and it's because there is a lookup which is out of range;
                ' it's resulting in a V_DEFAULT value i.e. zero (0).
                '
                ' I solved stalled lookups by using the frequency values instead to tackle "exceedance rank"
                ' stalls like this.
                If Not oQZcopy(index(jReverse - 1) - 1) Is Nothing Then
                    With oQZcopy(index(jReverse - 1) - 1)

                        ' I need to figure out why this bombs due to the lookup returning with value of zero
                        ' for EFreq() as shown by the next line of code. Exceedance errors.
                        ' This error does, however, appear with Lyman data so there's some factor related to zero
                        ' values.
                        If Me.mlngFreqUserSetting = enuFreqCalcTypes.frqMean Then

                            ' The mean row is inserted once, in front of the first row (going
                            ' down) whose value is at or below the mean.
                            If Not bAlreadyProcessed Then
                                If mParmSelection = enuParmSelections.psUseStage Then
                                    If oQZcopy(index(jReverse - 1) - 1).Z <= oQZall.Item(0).Z Then

                                        ' index(jReverse) is the row visited just before, the next
                                        ' larger value. The mean row takes the date of whichever
                                        ' neighbour is closer: with a mean Z of 5.0, a previous
                                        ' row of 5.4 and a current row of 4.9, 0.1 < 0.4, so the
                                        ' current row's date is used. On the first visited row
                                        ' there is no previous row, so the current date is taken.
                                        If jReverse < iSorted Then
                                            If Math.Abs(oQZcopy(index(jReverse - 1) - 1).Z - oQZall.Item(0).Z) < Math.Abs(oQZcopy(index(jReverse) - 1).Z - oQZall.Item(0).Z) Then
                                                oQZall.Item(0).CalendarDate = oQZcopy(index(jReverse - 1) - 1).CalendarDate ' Preserve current rating period endpoint.
                                                oQZall.Item(0).Q = InterpRatingCurve(msngRCZ, msngRCQ, oQZall.Item(0).Z) ' For consistency; not needed.
                                                oXMLelement2 = oQZall.Item(0).AsXML2("value") ' Mean data
                                            Else
                                                oQZall.Item(0).CalendarDate = oQZcopy(index(jReverse) - 1).CalendarDate ' Preserve actual date of plot.
                                                oQZall.Item(0).Q = InterpRatingCurve(msngRCZ, msngRCQ, oQZall.Item(0).Z) ' For consistency; not needed.
                                                oXMLelement2 = oQZall.Item(0).AsXML2("value") ' Mean data
                                            End If
                                        Else
                                            oQZall.Item(0).CalendarDate = oQZcopy(index(jReverse - 1) - 1).CalendarDate ' Preserve current rating period endpoint.
                                            oQZall.Item(0).Q = InterpRatingCurve(msngRCZ, msngRCQ, oQZall.Item(0).Z) ' For consistency; not needed.
                                            oXMLelement2 = oQZall.Item(0).AsXML2("value") ' Mean data
                                        End If

                                        ' The blank attributes, the -.500 frequency and sel = -1
                                        ' mark this row as the computed mean rather than a record.
                                        oXMLelement2.SetAttribute("wy", "") ' Appears only after discharge values are converted.
                                        oXMLelement2.SetAttribute("date", "")
                                        oXMLelement2.SetAttribute("rank", "")
                                        oXMLelement2.SetAttribute("freq", "-.500") ' Dummy place holder value

                                        oXMLelement2.SetAttribute("sel", -1)
                                        oXMLelement2 = elNewFreq.OwnerDocument.ImportNode(oXMLelement2, True)
                                        elNewFreq.AppendChild(oXMLelement2)
                                        bAlreadyProcessed = True
                                        elNewFreq.AppendChild(elNewFreq.OwnerDocument.CreateTextNode(Environment.NewLine))
                                    End If
                                Else
                                    If oQZcopy(index(jReverse - 1) - 1).Q <= oQZall.Item(0).Q Then
                                        If jReverse < iSorted Then
                                            If Math.Abs(oQZcopy(index(jReverse - 1) - 1).Q - oQZall.Item(0).Q) < Math.Abs(oQZcopy(index(jReverse) - 1).Q - oQZall.Item(0).Q) Then
                                                oQZall.Item(0).CalendarDate = oQZcopy(index(jReverse - 1) - 1).CalendarDate ' Preserve current rating period endpoint.
                                                ' Stage is recomputed from the rating curve only
                                                ' when stage data exists; otherwise Z is left
                                                ' unchanged.
                                                If mblnHasStageData Then oQZall.Item(0).Z = InterpRatingCurve(msngRCQ, msngRCZ, oQZall.Item(0).Q) ' For consistency; not needed.
                                                oXMLelement2 = oQZall.Item(0).AsXML2("value") ' Mean data
                                            Else
                                                oQZall.Item(0).CalendarDate = oQZcopy(index(jReverse) - 1).CalendarDate ' Preserve actual date of plot.
                                                If mblnHasStageData Then oQZall.Item(0).Z = InterpRatingCurve(msngRCQ, msngRCZ, oQZall.Item(0).Q) ' For consistency; not needed.
                                                oXMLelement2 = oQZall.Item(0).AsXML2("value") ' Mean data
                                            End If
                                        Else
                                            oQZall.Item(0).CalendarDate = oQZcopy(index(jReverse - 1) - 1).CalendarDate ' Preserve current rating period endpoint.
                                            If mblnHasStageData Then oQZall.Item(0).Z = InterpRatingCurve(msngRCQ, msngRCZ, oQZall.Item(0).Q) ' For consistency; not needed.
                                            oXMLelement2 = oQZall.Item(0).AsXML2("value") ' Mean data
                                        End If

                                        oXMLelement2.SetAttribute("wy", "") ' Appears only after discharge values are converted.
                                        oXMLelement2.SetAttribute("date", "")
                                        oXMLelement2.SetAttribute("rank", "")

                                        oXMLelement2.SetAttribute("freq", "-.500") ' Dummy place holder value
                                        oXMLelement2.SetAttribute("sel", -1)
                                        oXMLelement2 = elNewFreq.OwnerDocument.ImportNode(oXMLelement2, True)
                                        elNewFreq.AppendChild(oXMLelement2)
                                        bAlreadyProcessed = True
                                        elNewFreq.AppendChild(elNewFreq.OwnerDocument.CreateTextNode(Environment.NewLine))
                                    End If
                                End If
                            End If
                        ElseIf Me.mlngFreqUserSetting = enuFreqCalcTypes.frqLookup Then
                            ' In a stage-based analysis might want to insert the mean stage .. do some testing on conversion. 
                            ' .. consider ZCROSS in the conversion?

                            If Not bAlreadyProcessed Then
                                ' The lookup rank is that of the nearer record value, so the
                                ' lookup row goes in front of the first row, from the rank's row
                                ' on, whose value the requested value reaches: the rank's row
                                ' itself or the one after it.
                                If ((iSorted - jReverse + 1) >= oRank(0) OrElse (IsRangeLookup AndAlso (iSorted - jReverse + 1) >= oRank(1))) Then

                                    If IsRangeLookup Then
                                        If Not (bLowRangeAdded) AndAlso Not ((iSorted - jReverse + 1) < oRank(1)) Then
                                            If IsFlowLookup Then
                                                ' AndAlso binds tighter than OrElse.
                                                ' GetUpperBound(0) is iSorted - 1, so the right-hand
                                                ' test holds only when oRank(1) is below 1: with 10
                                                ' rows and oRank(1) = 0, 10 > 9 and the Max row is
                                                ' added without comparing values. Otherwise it is
                                                ' added once the requested Max reaches the current
                                                ' Q.
                                                If (iSorted - oRank(1)) <= index.GetUpperBound(0) AndAlso msngRangeFlowStageRequested.Max >= .Q OrElse (iSorted - oRank(1)) > index.GetUpperBound(0) Then
                                                    BuildLookupValue(oQZall.Item(1), elNewFreq, msngRangeFlowStageRequested.Max, "q")

                                                    bLowRangeAdded = True
                                                End If
                                            Else
                                                If (iSorted - oRank(1)) <= index.GetUpperBound(0) AndAlso msngRangeFlowStageRequested.Max >= .Z OrElse (iSorted - oRank(1)) > index.GetUpperBound(0) Then
                                                    BuildLookupValue(oQZall.Item(1), elNewFreq, msngRangeFlowStageRequested.Max, "z")

                                                    bLowRangeAdded = True
                                                End If
                                            End If
                                        End If
                                        ' The Min entry is placed once its own rank is reached and
                                        ' the requested Min reaches the current value.
                                        If Not (bHighRangeAdded) AndAlso Not ((iSorted - jReverse + 1) < oRank(0)) Then
                                            If IsFlowLookup Then
                                                ' A rank of 0 is accepted without comparing.
                                                If (oRank(0) <> 0) AndAlso (msngRangeFlowStageRequested.Min >= .Q) OrElse (oRank(0) = 0) Then
                                                    BuildLookupValue(oQZall.Item(0), elNewFreq, msngRangeFlowStageRequested.Min, "q")

                                                    bHighRangeAdded = True
                                                End If
                                            Else
                                                If (oRank(0) <> 0) AndAlso (msngRangeFlowStageRequested.Min >= .Z) OrElse (oRank(0) = 0) Then
                                                    BuildLookupValue(oQZall.Item(0), elNewFreq, msngRangeFlowStageRequested.Min, "z")

                                                    bHighRangeAdded = True
                                                End If
                                            End If
                                        End If
                                        ' A range lookup counts as done only when both entries are
                                        ' placed; until then later rows keep trying.
                                        If bLowRangeAdded AndAlso bHighRangeAdded Then
                                            bAlreadyProcessed = True
                                        Else
                                            bAlreadyProcessed = False
                                        End If
                                    Else
                                        If IsFlowLookup Then
                                            ' Non-range lookup: the row is added once the
                                            ' requested value reaches the current row's value.
                                            If msngFlowStageRequested >= .Q Then
                                                BuildLookupValue(oQZall.Item(0), elNewFreq, msngFlowStageRequested, "q")

                                                bAlreadyProcessed = True
                                            End If
                                        Else
                                            If msngFlowStageRequested >= .Z Then
                                                BuildLookupValue(oQZall.Item(0), elNewFreq, msngFlowStageRequested, "z")

                                                bAlreadyProcessed = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' The current record is serialized after any computed row added above, so
                        ' a mean or lookup row appears just ahead of the record it was compared
                        ' with.
                        oXMLelement2 = .AsXML2("value")


                        oXMLelement2 = elNewFreq.OwnerDocument.ImportNode(oXMLelement2, True)
                        elNewFreq.AppendChild(oXMLelement2)
                        elNewFreq.AppendChild(elNewFreq.OwnerDocument.CreateTextNode(Environment.NewLine))

                        ' California gives 1 - (j - 1) / n: with n = 4, the largest row (j = 4)
                        ' gets 0.25 and the smallest (j = 1) gets 1.
                        If mlngPPuserSetting(PPChoice) = enuPlotPosns.ppCalifornia Then
                            sngFreq = 1.0 - (jReverse - 1) / iSorted
                        ElseIf mlngPPuserSetting(PPChoice) = enuPlotPosns.ppMedian Then
                            sngFreq = 1.0 - MedianPPFreq(iSorted, jReverse)
                        Else
                            ' Exceedance fraction for sort position j out of n, with plotting
                            ' constant a (sngB): 1 - (j - a) / (n + 1 - 2a). With n = 9 and a
                            ' = 0, the largest value (j = 9) gets 1 - 9/10 = 0.1 and j = 3 gets
                            ' 0.7.
                            sngFreq = 1.0 - (jReverse - sngB) / (iSorted + 1.0 - 2 * sngB)
                        End If

                        ' The raw date is saved in sDate before the attribute is removed or
                        ' reformatted, because the season match below uses the unformatted value.
                        sDate = oXMLelement2.GetAttribute("date")
                        If PPChoice = enuPlotPosnSelection.ppsUseFrequency Then
                            oXMLelement2.RemoveAttribute("date")
                        Else
                            ' Duration listings keep the date, rewritten through DateTimeHelper;
                            ' frequency listings drop it.
                            oXMLelement2.SetAttribute("date", Helpers.Utils.DateTimeHelper.ToString(.CalendarDate))
                        End If

                        If PPChoice = enuPlotPosnSelection.ppsUseFrequency Then
                            ' Save only the FIRST occurrence of a data point with a given frequency and rank.

                            oXMLelement = elNewFreq.ParentNode.SelectSingleNode("season[@wy='" & CStr(GetWYFromQZ(oQZcopy(index(jReverse - 1) - 1))) & "' and value/@date  = '" & sDate & "']")

                            ' The wy comes from the first season element in meltDump that has the
                            ' row's water year and a value child carrying the row's original date.
                            oXMLelement2.SetAttribute("wy", oXMLelement.GetAttribute("wy"))
                        End If

                        oXMLelement2.SetAttribute("rank", iSorted - jReverse + 1)
                        ' The format gives at least five decimals and no leading zero: 0.7 is
                        ' written as .70000.
                        oXMLelement2.SetAttribute("freq", sngFreq.ToString(".00000##########", getCulture))
                        If (Me.mlngFreqUserSetting = enuFreqCalcTypes.frqMean) OrElse (Me.mlngFreqUserSetting = enuFreqCalcTypes.frqLookup) Then

                            If mlngFreqUserSetting = enuFreqCalcTypes.frqLookup Then

                                If Not bAlreadyProcessed Then
                                    If IsFlowLookup Then
                                        ' On the first visited row (jReverse = iSorted, the
                                        ' largest value), a requested value above it that was not
                                        ' placed earlier marks this row with sel = -1 instead of
                                        ' adding a lookup row.
                                        If (Not IsRangeLookup AndAlso jReverse = iSorted AndAlso msngFlowStageRequested > .Q) OrElse _
                                            (IsRangeLookup AndAlso jReverse = iSorted AndAlso msngRangeFlowStageRequested.Max > .Q AndAlso Not (bLowRangeAdded)) OrElse _
                                           (IsRangeLookup AndAlso jReverse = iSorted AndAlso msngRangeFlowStageRequested.Min > .Q AndAlso Not (bHighRangeAdded)) _
                                        Then
                                            oXMLelement2.SetAttribute("sel", -1)
                                            bAlreadyProcessed = True
                                        ElseIf (iSorted - jReverse + 1 >= oRank(0)) OrElse (IsRangeLookup AndAlso Not ((iSorted - jReverse + 1) < oRank(1))) Then

                                            If IsRangeLookup Then
                                                ' Handle cases other than record low/high already taken care of.
                                                If Not (bLowRangeAdded) AndAlso Not ((iSorted - jReverse + 1) < oRank(1)) Then
                                                    ' After the row is written, a requested value up to
                                                    ' 0.05 percent below its value still places the
                                                    ' lookup row, now just after it. With Q = 200 the
                                                    ' window runs from 199.9 up to 200.1, so a Max of
                                                    ' 199.95 is placed here; the test before the row
                                                    ' needed Max >= 200.
                                                    If msngRangeFlowStageRequested.Max >= .Q * 0.9995 AndAlso msngRangeFlowStageRequested.Max < .Q * 1.0005 Then
                                                        BuildLookupValue(oQZall.Item(1), elNewFreq, msngRangeFlowStageRequested.Max, "q")
                                                        bLowRangeAdded = True
                                                    End If
                                                End If
                                                If Not (bHighRangeAdded) AndAlso Not ((iSorted - jReverse + 1) < oRank(0)) Then
                                                    If msngRangeFlowStageRequested.Min >= .Q * 0.9995 AndAlso msngRangeFlowStageRequested.Min < .Q * 1.0005 Then
                                                        BuildLookupValue(oQZall.Item(0), elNewFreq, msngRangeFlowStageRequested.Min, "q")
                                                        bHighRangeAdded = True
                                                    End If
                                                End If
                                                ' As before the row, a range lookup is finished only
                                                ' once both entries have been placed.
                                                If bLowRangeAdded AndAlso bHighRangeAdded Then
                                                    bAlreadyProcessed = True
                                                Else
                                                    bAlreadyProcessed = False
                                                End If
                                            Else
                                                If (msngFlowStageRequested >= .Q * 0.9995 AndAlso msngFlowStageRequested < .Q * 1.0005) Then
                                                    BuildLookupValue(oQZall.Item(0), elNewFreq, msngFlowStageRequested, "q")

                                                    bAlreadyProcessed = True
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Stage version of the checks above, comparing against Z
                                        ' instead of Q.
                                        If (Not IsRangeLookup AndAlso jReverse = iSorted AndAlso msngFlowStageRequested > .Z) OrElse _
                                            (IsRangeLookup AndAlso jReverse = iSorted AndAlso msngRangeFlowStageRequested.Max > .Z AndAlso Not (bLowRangeAdded)) OrElse _
                                           (IsRangeLookup AndAlso jReverse = iSorted AndAlso msngRangeFlowStageRequested.Min > .Z AndAlso Not (bHighRangeAdded)) _
                                        Then
                                            oXMLelement2.SetAttribute("sel", -1)
                                            bAlreadyProcessed = True
                                        ElseIf (iSorted - jReverse + 1 >= oRank(0)) OrElse (IsRangeLookup AndAlso Not ((iSorted - jReverse + 1) < oRank(1))) Then

                                            If IsRangeLookup Then
                                                ' Handle cases other than record low/high already taken care of.
                                                If Not (bLowRangeAdded) AndAlso Not ((iSorted - jReverse + 1) < oRank(1)) Then
                                                    If msngRangeFlowStageRequested.Max >= .Z * 0.9995 AndAlso msngRangeFlowStageRequested.Max < .Z * 1.0005 Then
                                                        BuildLookupValue(oQZall.Item(1), elNewFreq, msngRangeFlowStageRequested.Max, "z")
                                                        bLowRangeAdded = True
                                                    End If
                                                End If
                                                If Not (bHighRangeAdded) AndAlso Not ((iSorted - jReverse + 1) < oRank(0)) Then
                                                    If msngRangeFlowStageRequested.Min >= .Z * 0.9995 AndAlso msngRangeFlowStageRequested.Min < .Z * 1.0005 Then
                                                        BuildLookupValue(oQZall.Item(0), elNewFreq, msngRangeFlowStageRequested.Min, "z")
                                                        bHighRangeAdded = True
                                                    End If
                                                End If
                                                If bLowRangeAdded AndAlso bHighRangeAdded Then
                                                    bAlreadyProcessed = True
                                                Else
                                                    bAlreadyProcessed = False
                                                End If
                                            Else
                                                If msngFlowStageRequested >= .Z * 0.9995 AndAlso msngFlowStageRequested < .Z * 1.0005 Then
                                                    BuildLookupValue(oQZall.Item(0), elNewFreq, msngFlowStageRequested, "z")

                                                    bAlreadyProcessed = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            Else

                                ' jReverse = 1 is the last and smallest row, so a computed row
                                ' never placed in the loop is appended after it.
                                If jReverse = 1 Then
                                    If Not bAlreadyProcessed Then
                                        ' Insert freq data here, even though no "matching rank" was found ie. this guarantees that the "mean" CalcDate is
                                        ' available when the freq data is displayed via the GUI.
                                        If Me.mlngFreqUserSetting = enuFreqCalcTypes.frqMean Then

                                            oXMLelement2 = oQZall.Item(0).AsXML2("value") ' Mean data
                                            oXMLelement2.SetAttribute("wy", "") ' Appears only after discharge values are converted.
                                            oXMLelement2.SetAttribute("date", "")
                                            oXMLelement2.SetAttribute("rank", "")

                                            oXMLelement2.SetAttribute("freq", "-.500") ' Dummy place holder value
                                            oXMLelement2.SetAttribute("sel", -1)

                                            oXMLelement2 = elNewFreq.OwnerDocument.ImportNode(oXMLelement2, True)
                                            elNewFreq.AppendChild(oXMLelement2)

                                            bAlreadyProcessed = True
                                            elNewFreq.AppendChild(elNewFreq.OwnerDocument.CreateTextNode(Environment.NewLine))
                                        ElseIf Me.mlngFreqUserSetting = enuFreqCalcTypes.frqLookup Then

                                            ' Display lookup values for record low if both are within range.
                                            If IsFlowLookup Then
                                                ' A range lookup appends both entries here, Max
                                                ' first, then Min.
                                                If IsRangeLookup Then
                                                    BuildLookupValue(oQZall.Item(1), elNewFreq, msngRangeFlowStageRequested.Max, "q")
                                                    BuildLookupValue(oQZall.Item(0), elNewFreq, msngRangeFlowStageRequested.Min, "q")
                                                Else
                                                    BuildLookupValue(oQZall.Item(0), elNewFreq, msngFlowStageRequested, "q")
                                                End If
                                                bAlreadyProcessed = True
                                            Else
                                                If IsRangeLookup Then
                                                    BuildLookupValue(oQZall.Item(1), elNewFreq, msngRangeFlowStageRequested.Max, "z")
                                                    BuildLookupValue(oQZall.Item(0), elNewFreq, msngRangeFlowStageRequested.Min, "z")
                                                Else
                                                    BuildLookupValue(oQZall.Item(0), elNewFreq, msngFlowStageRequested, "z")

                                                    bAlreadyProcessed = True
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else

                            ' In percentile mode, lPointer and EFreq from ComputePP put the
                            ' percentile between rows lPointer and lPointer + 1. Within 0.05 of a
                            ' row, that row gets sel = -1; between 0.05 and 0.95, a computed row
                            ' is added. With lPointer = 3: EFreq 3.02 marks row 3, 3.97 marks row
                            ' 4, and 3.5 appends the computed row right after row 4, which the
                            ' descending loop writes before row 3.
                            If jReverse = lPointer Then
                                ' An EFreq above iSorted also marks this row; one below 1 marks
                                ' row lPointer + 1 in the branch below.
                                If (Math.Abs(EFreq - lPointer) <= 0.05) OrElse (EFreq > iSorted) Then
                                    oXMLelement2.SetAttribute("sel", -1)
                                    bAlreadyProcessed = True
                                    elNewFreq.AppendChild(elNewFreq.OwnerDocument.CreateTextNode(Environment.NewLine))
                                End If
                            ElseIf jReverse = lPointer + 1 Then
                                If EFreq - lPointer >= 0.95 OrElse (EFreq < 1.0) Then
                                    oXMLelement2.SetAttribute("sel", -1)
                                    bAlreadyProcessed = True
                                    elNewFreq.AppendChild(elNewFreq.OwnerDocument.CreateTextNode(Environment.NewLine))
                                ElseIf (EFreq - lPointer > 0.05) AndAlso (EFreq - lPointer < 0.95) Then
                                    ' The computed row carries no rank or date, keeps wy only
                                    ' under California plotting positions, and takes its frequency
                                    ' from oFreq(0) rather than from a sorted position.
                                    oXMLelement2 = oQZall.Item(0).AsXML2("value")
                                    oXMLelement2.RemoveAttribute("rank")
                                    If mlngPPuserSetting(PPChoice) <> enuPlotPosns.ppCalifornia Then
                                        oXMLelement2.RemoveAttribute("wy")
                                    End If

                                    oXMLelement2.RemoveAttribute("date")
                                    oXMLelement2.SetAttribute("freq", oFreq(0).ToString(".00000##########", getCulture))
                                    oXMLelement2 = elNewFreq.OwnerDocument.ImportNode(oXMLelement2, True)
                                    elNewFreq.AppendChild(oXMLelement2)
                                    ' sel is set on the imported node, which is the one already in
                                    ' elNewFreq.
                                    oXMLelement2.SetAttribute("sel", -1)
                                    bAlreadyProcessed = True
                                    elNewFreq.AppendChild(elNewFreq.OwnerDocument.CreateTextNode(Environment.NewLine))
                                End If
                            End If
                        End If
                    End With

                End If
            Next

            ' Requested values below the smallest record value get error entries after all rows,
            ' so they close the listing.
            If sngReverseLookupErr <> -901 Then
                Dim sQZtype As String = IIf(IsFlowLookup, "q", "z")
                ' index has iSorted slots, so this tells a record of several rows apart from a
                ' single row.
                If index.Count > 1 Then

                    ' oQZcopy(index(0) - 1) is the smallest value. When Max is below it, Min is
                    ' not checked, so only the Max error entry is added.
                    If (msngRangeFlowStageRequested.Max < oQZcopy(index(0) - 1).Q AndAlso IsRangeLookup AndAlso IsFlowLookup) OrElse _
                        (msngRangeFlowStageRequested.Max < oQZcopy(index(0) - 1).Z AndAlso IsRangeLookup AndAlso Not (IsFlowLookup)) _
                    Then
                        BuildLookupValueErr(oQZall.Item(1), elNewFreq, msngRangeFlowStageRequested.Max, sQZtype)
                    Else

                        If (msngRangeFlowStageRequested.Min < oQZcopy(index(0) - 1).Q AndAlso IsRangeLookup AndAlso IsFlowLookup) OrElse _
                            (msngRangeFlowStageRequested.Min < oQZcopy(index(0) - 1).Z AndAlso IsRangeLookup AndAlso Not (IsFlowLookup)) _
                        Then
                            BuildLookupValueErr(oQZall.Item(0), elNewFreq, msngRangeFlowStageRequested.Min, sQZtype)
                        ElseIf (msngFlowStageRequested < oQZcopy(index(0) - 1).Q AndAlso Not (IsRangeLookup) AndAlso IsFlowLookup) OrElse _
                        (msngFlowStageRequested < oQZcopy(index(0) - 1).Z AndAlso Not (IsRangeLookup) AndAlso Not (IsFlowLookup)) _
                        Then
                            BuildLookupValueErr(oQZall.Item(0), elNewFreq, msngFlowStageRequested, sQZtype)
                        End If
                    End If
                Else

                    ' With one row the comparisons use oQZcopy(0) directly, and a single
                    ' (non-range) lookup always gets an error entry here.
                    If IsRangeLookup Then
                        If (IsFlowLookup AndAlso msngRangeFlowStageRequested.Max < oQZcopy(0).Q) OrElse (Not (IsFlowLookup) AndAlso msngRangeFlowStageRequested.Max < oQZcopy(0).Z) Then
                            BuildLookupValueErr(oQZall.Item(1), elNewFreq, msngRangeFlowStageRequested.Max, sQZtype)
                        Else
                            If (IsFlowLookup AndAlso msngRangeFlowStageRequested.Min < oQZcopy(0).Q) OrElse (Not (IsFlowLookup) AndAlso msngRangeFlowStageRequested.Min < oQZcopy(0).Z) Then
                                BuildLookupValueErr(oQZall.Item(0), elNewFreq, msngRangeFlowStageRequested.Min, sQZtype)
                            End If
                        End If
                    Else
                        BuildLookupValueErr(oQZall.Item(0), elNewFreq, msngFlowStageRequested, sQZtype)
                    End If

                End If

            End If
        End If

        ' oQZall is returned whether or not meltDump was set; the computed rows' Rank, Freq and
        ' UseFrequency are set only when it was.
        Return oQZall

    End Function

End Class
