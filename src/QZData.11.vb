Option Explicit On

Imports System.Math
Imports System.Text
Imports System.IO

Partial Public Class QZData
    Implements ICloneable
    Dim getCulture As System.Globalization.CultureInfo = Globalization.CultureInfo.CreateSpecificCulture("en-US")

    'stores the beginning and ending dates of the season to be analyzed.
    Dim mSeasonBounds(1) As MonthDay
    'the starting and ending years formating the time spane to be analyzed.
    Dim mlngWaterYearBounds(1) As Integer  're-used as the season bounds
    Dim msngRangeFlowStageRequested As New Range

    Dim mProjectName As String = ""

    ''' <summary>
    ''' -901 is the missing-value marker used throughout this class.
    ''' </summary>
    Dim msngEcoValue As Double = -901
    Dim msngSummationTotal As String = CStr(-901)
    'Data label for Flow tabs = "FLOW", may be "COMBINED FLOW", "TOTAL FLOW", etc.
    Dim mDataLabel1 As String = ""
    'Data label for Stage tabs = "STAGE", may be "ELEVATION", "DAM LAKE", etc.
    Dim mDataLabel2 As String = ""

    'If false flows are excluded from the selected range; if true flows with associated WSELs of 0 and 100 are included with lowest and highest ranges, respectively
    Private mHandleOutOfRange0Or100 As Boolean = False

    'Write input data to the Arrays.dss - used by ratingform and used when "view input as array" checked.
    Private mBlnWriteInputToArrays As Boolean = True    'default to true to maintain backwards compatibility

    ''' <summary>
    ''' One plotting-position constant for each setting from 0 to 5.
    ''' </summary>
    Dim msngPPGenConst(5) As Double
    ''' <summary>
    ''' Two plotting-position settings; the percentile routines read slot 1.
    ''' </summary>
    Dim mlngPPuserSetting(1) As QZData.enuPlotPosns

    ''' <summary>
    ''' Performs a mean computation on a set of QZ objects.  Only outputs the
    ''' mean Q and Z values.
    ''' </summary>
    ''' <param name="QZTrial"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetMean(ByRef QZTrial() As QZ) As QZ
        Dim sngSumQ As Double, sngSumZ As Double
        Dim lngCount As Integer
        Dim objQZMean As QZ = Nothing
        Dim intCount As Integer

        For intCount = 0 To QZTrial.GetUpperBound(0)
            sngSumQ = sngSumQ + QZTrial(intCount).Q
            If mblnHasStageData Then
                sngSumZ = sngSumZ + QZTrial(intCount).Z
            End If
        Next

        objQZMean = New QZ
        lngCount = QZTrial.GetUpperBound(0) + 1
        ' This divides by the element count. An empty array gives 0/0, which for Double is NaN
        ' rather than an error.
        objQZMean.Q = sngSumQ / lngCount
        If mblnHasStageData Then
            objQZMean.Z = sngSumZ / lngCount
        End If

        Return objQZMean

    End Function

    ''' <summary>
    ''' Automatically determine when both flow and stage values are
    ''' determined to be missing.  This is when the project.MissingDataOption
    ''' is set to 'True'.
    ''' </summary>
    ''' <param name="lngIndexLower"></param>
    ''' <param name="lngIndexUpper"></param>
    ''' <param name="blnIsMissingQ"></param>
    ''' <param name="blnIsMissingZ"></param>
    ''' <remarks></remarks>
    Private Sub GetQZMissing(ByVal lngIndexLower As Integer, ByVal lngIndexUpper As Integer, ByRef blnIsMissingQ As Boolean, ByRef blnIsMissingZ As Boolean)

        ' ******************************************************************************************
        ' * Subroutine: GetQZMissing
        ' *
        ' * Description: optional missing argument to the QZ() object properties
        ' *
        ' * Parameters:
        ' *	blnIsMissingQ: an argument to be passed into the QZ(Q, Z, isMissing)
        ' *	blnIsMissingZ: an argument to be passed into the QZ(Q, Z, isMissing)
        ' ******************************************************************************************
        Dim intIndex As Integer

        ' The flags are ByRef and are only ever set to True below, never reset. The callers shown
        ' pass fresh locals, which start False.
        If mblnCheckMissing = False Then
            ' * HEC-DSS records read from file may have missing data (FEQZ-901), 
            ' * the determination of missing is no longer evaluated.
            blnIsMissingQ = False
            blnIsMissingZ = False

        Else
            ' * For data collected in QZData, automatic missing checking is enabled.
            ' * Missing data is defined when a QZ pair has either a flow or a stage value
            ' * of -901.  The "if either the flow or stage is missing, the whole QZ pair
            '   * is considered missing" policy is maintained throughout EFM.
            If IsMissingDataNumeric(msngQ(lngIndexLower)) = True Then
                blnIsMissingQ = True
            End If

            If mblnHasStageData Then
                If IsMissingDataNumeric(msngZ(lngIndexLower)) = True Then
                    blnIsMissingZ = True
                End If
            End If

            ' The loop starts one past the lower index because that element was checked above.
            For intIndex = lngIndexLower + 1 To lngIndexUpper

                ' * Conditional short-circuit to speed up last missing
                ' * determination in long arrays.
                If mblnHasStageData = True Then
                    If blnIsMissingZ = False Then
                        If IsMissingDataNumeric(msngZ(intIndex)) = True Then
                            blnIsMissingZ = True
                        End If
                    End If
                End If

                If blnIsMissingQ = False Then
                    If IsMissingDataNumeric(msngQ(intIndex)) = True Then
                        blnIsMissingQ = True
                    End If
                End If

                ' Stop as soon as nothing more can change: both flags are set, or the flow flag is
                ' set when there is no stage.
                If blnIsMissingQ = True AndAlso mblnHasStageData = True AndAlso blnIsMissingZ = True Then
                    Exit For
                ElseIf blnIsMissingQ = True AndAlso mblnHasStageData = False Then
                    Exit For
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Determines the largest or smallest (extremum) value for 
    ''' flows and stages (when mblnHasStageData = True).
    ''' Missing data is determined automatically for DSSDataset classes
    ''' </summary>
    ''' <param name="lngIndexLower"></param>
    ''' <param name="lngIndexUpper"></param>
    ''' <param name="blnFindLargest"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetExtremum(ByVal lngIndexLower As Integer, ByVal lngIndexUpper As Integer, ByVal blnFindLargest As Boolean) As QZ

        ' ******************************************************************************************
        ' * Function: subGetExtremum()
        ' * Description: stores flow (marks) array
        ' * Parameters:
        ' *   lngIndexLower - the lower 0 based index to the x() array
        ' *   lngIndexUpper - the upper 0 based index to the x() array
        ' * Returns: extremum object
        ' ******************************************************************************************

        ' ***********************************************************************
        ' Missing data is checked from [lngIndexLower, lngIndexUpper]
        ' within the q() and z() arrays
        ' ***********************************************************************

        Dim objQZ As QZ = Nothing
        objQZ = New QZ
        objQZ.StageMeaningful = mblnHasStageData
        Dim sngQ As Double
        Dim blnExtremum As Boolean
        Dim blnIsMissingQ As Boolean, blnIsMissingZ As Boolean

        GetQZMissing(lngIndexLower, lngIndexUpper, blnIsMissingQ, blnIsMissingZ)
        objQZ.HasMissingDataQ = blnIsMissingQ
        objQZ.HasMissingDataZ = blnIsMissingZ

        ' With flow selected, a missing stage also voids the result when stage data exist. With
        ' stage selected, only a missing stage does. Any other selection goes on to the search
        ' with the missing flags still set.
        If mParmSelection = enuParmSelections.psUseFlow Then
            If blnIsMissingQ OrElse (mblnHasStageData AndAlso blnIsMissingZ) Then
                objQZ.HasMissingDataQ = True
                objQZ.HasMissingDataZ = True
                objQZ.Q = -901
                objQZ.Z = -901
                Return objQZ
            End If
        ElseIf mParmSelection = enuParmSelections.psUseStage Then
            If blnIsMissingZ Then
                objQZ.HasMissingDataQ = True
                objQZ.HasMissingDataZ = True
                objQZ.Q = -901
                objQZ.Z = -901
                Return objQZ
            End If
        End If

        ' ***********************************************************************
        ' Ensure that at least one value exists for the extremum value, because without
        ' GetExtremum() is undefined.
        ' ***********************************************************************

        objQZ.Q = msngQ(lngIndexLower)
        If mblnHasStageData Then
            objQZ.Z = msngZ(lngIndexLower)
        End If
        ' The time line is indexed by OLE Automation day numbers, so an index converts straight to
        ' a date; e.g. index 2 is 1 January 1900.
        objQZ.CalendarDate = Date.FromOADate(CDbl(lngIndexLower))
        For intRunCount = lngIndexLower + 1 To lngIndexUpper
            ' ***********************************************************************
            ' Pick the largest between the numbers
            ' ***********************************************************************
            sngQ = msngQ(intRunCount)

            If blnFindLargest = True Then
                blnExtremum = sngQ > objQZ.Q
            Else
                blnExtremum = sngQ < objQZ.Q
            End If

            If blnExtremum Then
                objQZ.Q = sngQ
                ' The extremum is searched on flow only, and the stage kept is the one at the time
                ' step of the extreme flow, not the extreme stage. Ties keep the earliest time
                ' step because the comparisons are strict.
                If mblnHasStageData Then objQZ.Z = msngZ(intRunCount)
                objQZ.CalendarDate = Date.FromOADate(CDbl(intRunCount))
            End If
        Next
        Return objQZ

    End Function

    ''' <summary>
    ''' Get the percentile value for the x(i) flow and y(i) stage values.
    ''' Missing data is determined automatically for DSSDataset classes
    ''' </summary>
    ''' <returns>Percentile value</returns>
    ''' <remarks></remarks>
    Private Function GetPercents(ByVal lngIndexLower As Integer, ByVal lngIndexUpper As Integer, ByVal sngPercent As Double) As QZ
        ' ******************************************************************************************
        ' * Function: getPercent()
        ' * Description: computes the values for specified probability level.
        ' * Parameters:
        ' *   lngIndexLower - the lower 0 based index to the x() array
        ' *   lngIndexUpper - the upper 0 based index to the x() array
        ' *   sngPercent - the percent from 0 to 100 percent.
        ' * Returns: percentile value
        ' ******************************************************************************************
        Dim sortedQ() As Double
        Dim sortedZ() As Double
        Dim msngExceedence As Double
        Dim intRunCount As Integer
        Dim objQZPercent As QZ = Nothing
        Dim intSortCount As Integer = 0
        Dim intUbound As Integer
        Dim lngN As Integer
        Dim dbleA As Double = 0
        Dim lngPPID As Long
        Dim sngValue As Double
        Dim sngPPValue As Double
        Dim lsInput As New System.Collections.Generic.List(Of QZ)
        Dim blnIsMissingQ As Boolean, blnIsMissingZ As Boolean
        ReDim sortedQ(-1)
        ReDim sortedZ(-1)

        objQZPercent = New QZ
        objQZPercent.StageMeaningful = mblnHasStageData

        GetQZMissing(lngIndexLower, lngIndexUpper, blnIsMissingQ, blnIsMissingZ)

        objQZPercent.HasMissingDataQ = blnIsMissingQ
        objQZPercent.HasMissingDataZ = blnIsMissingZ
        ' Any missing flow, or a missing stage when stage data exist, makes the whole percentile
        ' -901, dated at the first time step of the range.
        If blnIsMissingQ = True OrElse (mblnHasStageData AndAlso blnIsMissingZ) Then
            objQZPercent.Q = -901
            objQZPercent.Z = -901
            objQZPercent.CalendarDate = Date.FromOADate(CDbl(lngIndexLower))
            GetPercents = objQZPercent
            Exit Function
        End If
        lngN = lngIndexUpper - lngIndexLower + 1
        intSortCount = 0
        For intRunCount = lngIndexLower To lngIndexUpper

            ' After GetQZMissing passes, pairs holding -901 are still filtered out here. That
            ' matters when mblnCheckMissing is False, since GetQZMissing then reports nothing
            ' missing.
            If (msngQ(intRunCount) <> -901 AndAlso mblnHasStageData = False) OrElse (msngQ(intRunCount) <> -901 AndAlso mblnHasStageData AndAlso msngZ(intRunCount) <> -901) Then
                intSortCount = intSortCount + 1
                ReDim Preserve sortedQ(intSortCount - 1)
                ReDim Preserve sortedZ(intSortCount - 1)
                lsInput.Add(New QZ() With {.Q = msngQ(intRunCount), .Z = If(mblnHasStageData, msngZ(intRunCount), 0), .StageMeaningful = mblnHasStageData})
                sortedQ(intSortCount - 1) = msngQ(intRunCount)
                If mblnHasStageData Then sortedZ(intSortCount - 1) = msngZ(intRunCount)
            End If
        Next
        ' Every lookup below uses pIndex(k) - 1 into sortedQ, so pIndex holds 1-based positions
        ' filled in by qsort.
        Dim pIndex(intSortCount - 1) As Integer
        qsort(sortedQ, pIndex)
        objQZPercent = New QZ
        objQZPercent.StageMeaningful = mblnHasStageData
        ' At or below one rank step of 100/n, the value qsort placed last is returned without
        ' calling ComputePP. For example, with 20 kept values any percent up to 5 takes this
        ' shortcut, but only under the California setting.
        If sngPercent <= (1 / intSortCount * 100) AndAlso mlngPPuserSetting(1) = enuPlotPosns.ppCalifornia Then
            objQZPercent.Q = sortedQ(pIndex(intSortCount - 1) - 1)
            If mblnHasStageData Then
                objQZPercent.Z = sortedZ(pIndex(intSortCount - 1) - 1)
            End If
            Return objQZPercent
        ElseIf sngPercent = 100 Then
            objQZPercent.Q = sortedQ(pIndex(0) - 1)
            If mblnHasStageData Then
                objQZPercent.Z = sortedZ(pIndex(0) - 1)
            End If
            Return objQZPercent
        End If

        ' ComputePP takes the complement of the percent; e.g. a percent of 10 becomes 0.9.
        msngExceedence = 1 - sngPercent / 100
        ' msngPPGenConst has six slots, so settings 0 to 5 select their own constant and any other
        ' setting falls back to 0.
        If mlngPPuserSetting(1) >= enuPlotPosns.ppWeibull AndAlso mlngPPuserSetting(1) <= enuPlotPosns.ppDiscrete Then dbleA = msngPPGenConst(mlngPPuserSetting(1)) Else dbleA = 0
        ' Only the filtered pairs in lsInput are passed, so pIndex and intSortCount line up with
        ' the array ComputePP receives.
        objQZPercent = ComputePP(enuPlotPosnSelection.ppsUseDuration, lsInput.ToArray, pIndex, intSortCount, msngExceedence, sngPPValue, intUbound, dbleA, lngPPID, sngValue)
        lsInput.Clear()
        Return objQZPercent

    End Function

    ''' <summary>
    ''' Get the pthPercentile value for the x(i) flow and y(i) stage value array.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetPercent(ByRef QZTrial() As QZ, ByRef sngPercent As Double) As QZ
        ' ******************************************************************************************
        ' * Function: getPercent()
        ' * Description: computes the values for specified probability level.
        ' * Parameters:
        ' *   sngPercent - the percent from 0 to 100 percent.
        ' * Returns: percentile value
        ' ******************************************************************************************
        Dim sortedQ() As Double
        Dim sortedZ() As Double
        Dim msngExceedence As Double
        Dim intRunCount As Integer
        Dim objQZPercent As QZ = Nothing
        Dim intSortCount As Integer = 0
        Dim intUbound As Integer
        Dim lngN As Integer
        Dim dbleA As Double = 0
        Dim lngPPID As Long
        Dim sngValue As Double
        Dim sngPPValue As Double
        Dim lsInput As New System.Collections.Generic.List(Of QZ)
        ReDim sortedQ(-1)
        ReDim sortedZ(-1)

        lngN = QZTrial.GetUpperBound(0)
        intSortCount = 0
        For intRunCount = 0 To lngN

            If (QZTrial(intRunCount).Q <> -901 AndAlso mblnHasStageData = False) OrElse (QZTrial(intRunCount).Q <> -901 AndAlso mblnHasStageData AndAlso QZTrial(intRunCount).Z <> -901) Then
                intSortCount = intSortCount + 1
                ReDim Preserve sortedQ(intSortCount - 1)
                ReDim Preserve sortedZ(intSortCount - 1)
                sortedQ(intSortCount - 1) = QZTrial(intRunCount).Q
                sortedZ(intSortCount - 1) = QZTrial(intRunCount).Z
                lsInput.Add(QZTrial(intRunCount))
            End If
        Next

        Dim pIndex(intSortCount - 1) As Integer
        qsort(sortedQ, pIndex)
        objQZPercent = New QZ
        objQZPercent.StageMeaningful = mblnHasStageData
        ' Unlike GetPercents, the low-percent shortcut here applies to every setting except
        ' discrete, and the discrete setting takes it only at exactly 0.
        If (sngPercent <= (1 / intSortCount * 100) AndAlso Not (mlngPPuserSetting(1) = enuPlotPosns.ppDiscrete)) OrElse (mlngPPuserSetting(1) = enuPlotPosns.ppDiscrete AndAlso sngPercent = 0) Then
            objQZPercent.Q = sortedQ(pIndex(intSortCount - 1) - 1)
            If mblnHasStageData Then
                objQZPercent.Z = sortedZ(pIndex(intSortCount - 1) - 1)
            End If
            Return objQZPercent
        ElseIf sngPercent = 100 Then
            objQZPercent.Q = sortedQ(pIndex(0) - 1)
            If mblnHasStageData Then
                objQZPercent.Z = sortedZ(pIndex(0) - 1)
            End If
            Return objQZPercent
        End If

        msngExceedence = 1 - sngPercent / 100
        ' Only the discrete setting takes its constant here; every other setting passes 0.
        If mlngPPuserSetting(1) = enuPlotPosns.ppDiscrete Then dbleA = msngPPGenConst(mlngPPuserSetting(1)) Else dbleA = 0
        ' Only the kept trials in lsInput are passed, so pIndex and intSortCount line up with the
        ' array ComputePP receives.
        objQZPercent = ComputePP(enuPlotPosnSelection.ppsUseDuration, lsInput.ToArray, pIndex, intSortCount, msngExceedence, sngPPValue, intUbound, dbleA, lngPPID, sngValue)
        Return objQZPercent

    End Function


    Private Function GetMedians(ByVal lngIndexLower As Integer, ByVal lngIndexUpper As Integer) As QZ
        ' ******************************************************************************************
        ' * Function: getMedian()
        ' * Description: gets the median value.
        ' * Parameters:
        ' *   lngIndexLower - the lower 0 based index to the x() array
        ' *   lngIndexUpper - the upper 0 based index to the x() array
        ' * Returns: median value
        ' ******************************************************************************************

        Dim sortedQ() As Double            ' sort array used for median calc
        Dim sortedZ() As Double
        Dim leftMed As Integer               ' median array index left of midpoint
        Dim rightMed As Integer              ' median array index right of midpoint
        Dim intRunCount As Integer
        Dim lngN As Integer
        Dim intSortCount As Integer = 0
        Dim objQZMedian As QZ = Nothing
        Dim blnIsMissingQ As Boolean, blnIsMissingZ As Boolean
        ReDim sortedQ(-1)
        ReDim sortedZ(-1)

        lngN = lngIndexUpper - lngIndexLower + 1
        objQZMedian = New QZ
        objQZMedian.StageMeaningful = mblnHasStageData
        GetQZMissing(lngIndexLower, lngIndexUpper, blnIsMissingQ, blnIsMissingZ)
        objQZMedian.HasMissingDataQ = blnIsMissingQ
        objQZMedian.HasMissingDataZ = blnIsMissingZ
        ' Any missing flow, or a missing stage when stage data exist, makes the whole median -901,
        ' dated at the first time step of the range.
        If blnIsMissingQ = True OrElse (mblnHasStageData AndAlso blnIsMissingZ) Then
            objQZMedian.Q = -901
            objQZMedian.Z = -901
            objQZMedian.CalendarDate = Date.FromOADate(CDbl(lngIndexLower))
            GetMedians = objQZMedian
            Exit Function
        End If
        lngN = 0
        intSortCount = 0
        For intRunCount = lngIndexLower To lngIndexUpper

            If (msngQ(intRunCount) <> -901 AndAlso mblnHasStageData = False) OrElse (msngQ(intRunCount) <> -901 AndAlso mblnHasStageData AndAlso msngZ(intRunCount) <> -901) Then
                intSortCount = intSortCount + 1
                ReDim Preserve sortedQ(intSortCount - 1)
                ReDim Preserve sortedZ(intSortCount - 1)
                sortedQ(intSortCount - 1) = msngQ(intRunCount)
                If mblnHasStageData Then sortedZ(intSortCount - 1) = msngZ(intRunCount)
            End If
        Next
        Dim pIndex(intSortCount - 1) As Integer
        qsort(sortedQ, pIndex)
        objQZMedian = New QZ
        objQZMedian.StageMeaningful = mblnHasStageData
        ' An even count averages the two middle ranks in qsort order, e.g. 4 values use ranks 2
        ' and 3. An odd count takes the middle one, e.g. 5 values use rank 3. Stage is averaged at
        ' the same ranks as flow, so it is the stage paired with the median flow, not the median
        ' of stage.
        If intSortCount Mod 2 = 0 Then
            ' ***********************************************************************
            ' Select the two middle numbers
            ' ***********************************************************************
            leftMed = pIndex(intSortCount \ 2 - 1)
            rightMed = pIndex(intSortCount \ 2)

            ' ***********************************************************************
            ' Get the average of the right and left numbers
            ' ***********************************************************************
            objQZMedian.Q = (sortedQ(leftMed - 1) + sortedQ(rightMed - 1)) / 2

            If mblnHasStageData Then
                objQZMedian.Z = (sortedZ(leftMed - 1) + sortedZ(rightMed - 1)) / 2
            End If
        Else
            leftMed = pIndex(intSortCount \ 2)
            objQZMedian.Q = sortedQ(leftMed - 1)
            If mblnHasStageData Then objQZMedian.Z = sortedZ(leftMed - 1)
        End If
        Return objQZMedian

    End Function

    Private Function GetMedian(ByRef QZTrial() As QZ) As QZ
        ' ******************************************************************************************
        ' * Function: getMedian()
        ' * Description: gets the median value.
        ' * Parameters:
        ' *   QZTrial - the flow and stage values.
        ' * Returns: median value
        ' ******************************************************************************************

        Dim sortedQ() As Double            ' sort array used for median calc
        Dim sortedZ() As Double
        Dim leftMed As Integer               ' median array index left of midpoint
        Dim rightMed As Integer              ' median array index right of midpoint
        Dim intRunCount As Integer
        Dim intSortCount As Integer = 0
        Dim objQZMedian As QZ = Nothing
        ReDim sortedQ(-1)
        ReDim sortedZ(-1)


        ' The loop counts from 1 and reads QZTrial(intRunCount - 1), so every element from 0 to
        ' the upper bound is visited.
        For intRunCount = 1 To QZTrial.GetUpperBound(0) + 1
            If (QZTrial(intRunCount - 1).Q <> -901 AndAlso mblnHasStageData = False) OrElse (QZTrial(intRunCount - 1).Q <> -901 AndAlso mblnHasStageData AndAlso QZTrial(intRunCount - 1).Z <> -901) Then
                intSortCount = intSortCount + 1
                ReDim Preserve sortedQ(intSortCount - 1)
                ReDim Preserve sortedZ(intSortCount - 1)
                sortedQ(intSortCount - 1) = QZTrial(intRunCount - 1).Q
                sortedZ(intSortCount - 1) = QZTrial(intRunCount - 1).Z
            End If
        Next
        Dim pIndex(intSortCount - 1) As Integer
        qsort(sortedQ, pIndex)
        objQZMedian = New QZ
        objQZMedian.StageMeaningful = mblnHasStageData
        ' Same rank rule as GetMedians: for example, 6 values average ranks 3 and 4, and 7 values
        ' take rank 4.
        If intSortCount Mod 2 = 0 Then
            ' ***********************************************************************
            ' Select the two middle numbers
            ' ***********************************************************************
            leftMed = pIndex(intSortCount \ 2 - 1)
            rightMed = pIndex(intSortCount \ 2)

            ' ***********************************************************************
            ' Get the average of the right and left numbers
            ' ***********************************************************************
            objQZMedian.Q = (sortedQ(leftMed - 1) + sortedQ(rightMed - 1)) / 2

            If mblnHasStageData Then
                objQZMedian.Z = (sortedZ(leftMed - 1) + sortedZ(rightMed - 1)) / 2
            End If
        Else
            leftMed = pIndex(intSortCount \ 2)
            objQZMedian.Q = sortedQ(leftMed - 1)
            If mblnHasStageData Then objQZMedian.Z = sortedZ(leftMed - 1)
        End If
        Return objQZMedian

    End Function

    Public Sub New()
        Call CheckSetEFM_RM()

        mblnHasStageData = False
        mDataLabel1 = ""
        mDataLabel2 = ""
        mblnOneDaySeason = False

    End Sub

    ''' <summary>
    ''' Interpolates for a single frequency, when only two frequencies were chosen
    ''' </summary>
    ''' <param name="sngInd"></param>
    ''' <param name="sngDep"></param>
    ''' <param name="sngArg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InterpFreq(ByRef sngInd() As Double, ByRef sngDep() As Double, ByVal sngArg As Double) As Double
        ' ******************************************************************************************
        ' * Function: interp()
        ' * Description: interpolates a value
        ' ******************************************************************************************

        Call CheckSetEFM_RM()

        InterpFreq = 0
        ' When the two abscissas are equal, equal ordinates return that ordinate; otherwise error
        ' 1103 is raised instead of dividing by zero.
        If sngInd(0) = sngInd(1) Then               ' prevent div by 0
            If sngDep(1) = sngDep(0) Then
                InterpFreq = sngDep(0)
            Else
                InterpFreq = -901       ' error
                If Not IsNothing(meltDump) Then
                    meltDump = Nothing
                End If

                Err.Raise(1103, , EFM_RM.GetString("01241"))
            End If
        ElseIf (sngArg >= sngInd(0) AndAlso sngArg <= sngInd(1)) OrElse (sngArg >= sngInd(1) AndAlso sngArg <= sngInd(0)) Then
            ' * Arg is ok
            InterpFreq = sngDep(0) + (sngArg - sngInd(0)) * (sngDep(1) - sngDep(0)) / (sngInd(1) - sngInd(0))
        Else                                        ' arg is out of range
            InterpFreq = -901       ' error
            If Not IsNothing(meltDump) Then
                meltDump = Nothing
            End If

            Err.Raise(1105, , EFM_RM.GetString("01242"))
        End If

    End Function

    ''' <summary>
    ''' Computes a Median Plotting Position
    ''' </summary>
    ''' <param name="lngN"></param>
    ''' <param name="lngRank"></param>
    ''' <returns>Median Plotting Position (Double)</returns>
    ''' <remarks></remarks>
    Private Function MedianPPFreq(ByVal lngN As Integer, ByVal lngRank As Integer) As Double
        '******************************************************************************************
        '* Function: medianPPFreq()
        '* Description: 
        '*  Compute the median plotting position frequency for the discharge array.
        '* Parameters:
        '*  The number of values in the array.
        '*  The ordinal number from 1 to n
        '*  that matches the sorted discharge.
        '* Returns:
        '*	The value of the median plotting position.  For highest
        '*	flow 1/2.
        '******************************************************************************************
        Call CheckSetEFM_RM()

        ' Checks run in order: n at least 1, rank at least 1, rank not above n. Each raises its
        ' own error number after meltDump is cleared.
        If lngN < 1 Then
            If Not IsNothing(meltDump) Then
                meltDump = Nothing
            End If

            Err.Raise(7171, , String.Format("{0}", EFM_RM.GetString("01243")))
        ElseIf lngRank < 1 Then
            If Not IsNothing(meltDump) Then
                meltDump = Nothing
            End If

            Err.Raise(7172, , String.Format("{0}", EFM_RM.GetString("01244")))
        ElseIf lngRank > lngN Then                     ' flow rank should not be > number of flow values
            If Not IsNothing(meltDump) Then
                meltDump = Nothing
            End If

            Err.Raise(7173, , String.Format("{0}", EFM_RM.GetString("01245")))
        End If

        ' n = 1 is handled apart because the general formula divides by n - 1.
        If lngN = 1 AndAlso lngRank = 1 Then      ' only one value?
            MedianPPFreq = 0.5              ' yes, median in middle
        Else                              ' else, calc median plotting pos
            ' dF_k is the position of the top rank and 1 - dF_k that of the bottom rank, with the
            ' ranks between spaced evenly. For example, n = 2 gives dF_k = 0.7071, so rank 1 is
            ' 0.2929 and rank 2 is 0.7071.
            Dim dF_k As Double = 0.5 ^ (1 / lngN) ' intermediate factor to simplify below equation.
            MedianPPFreq = ((lngRank - 1) * dF_k + (lngN - lngRank) * (1 - dF_k)) / (lngN - 1)
        End If

    End Function

    ''' <summary>
    ''' Converts a space separated string into a comma separated string of its
    ''' first, middle and last parts
    ''' </summary>
    ''' <param name="strValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getcsvfromspace(ByVal strValue As String) As String
        'sample values: "#JAN 08 1972", "1940 08 30 1944", "01JAN1940 00:00:00"

        Dim strStringOutput = String.Empty
        Dim strTemp As String = strValue.Trim
        ' The string is split at its first and last spaces: "1940 08 30 1944" gives "1940,08
        ' 30,1944" and "#JAN 08 1972" gives "#JAN,08,1972".
        strStringOutput = strTemp.Substring(0, min(strTemp.IndexOf(" "c) + 1, strTemp.Length)).Trim & ","
        strStringOutput &= strTemp.Substring(strTemp.IndexOf(" "c), min(IIf(strTemp = "", 0, strTemp.LastIndexOf(" ") + 1) - (strTemp.IndexOf(" "c) + 1), strTemp.Length - strTemp.IndexOf(" "c))).Trim
        strStringOutput &= "," & strTemp.Substring(max(IIf(strTemp = "", 0, strTemp.LastIndexOf(" ") + 1), 0))

        ' With only one space the middle part is empty, and the replace folds the double comma;
        ' e.g. "01JAN1940 00:00:00" gives "01JAN1940,00:00:00".
        Return strStringOutput.Replace(",,", ",")

    End Function

    Public Sub ComputeRatingCurve(ByVal ArraysDSSFile As HecDssFile, ByVal OutputDssFile As String, Optional ByVal WriteToDSS As Boolean = True)
        ' Compute the probability plotting position of each value, sort by flow, and then
        ' pick the flow, stage and date at each of the rating curve percentiles.

        If mblnRatingCurve Then Exit Sub

        Dim msngQSorted() As Double
        Dim msngZSorted() As Double

        ' **********************************************************************************
        ' If the rating curve can be read from the DSS file, it is used instead of recomputing it
        ' **********************************************************************************
        If ReadRatingCurve(ArraysDSSFile, WriteToDSS) Then
            ' A curve found in the working file is also copied to the output file when one is
            ' named.
            If OutputDssFile <> "" Then WriteRatingCurve(ArraysDSSFile, OutputDssFile)
            Exit Sub
        End If

        ' **********************************************************************************
        ' The rating curve contains 121 values of specific percentiles from 0% to 100% in increments
        ' of .005 up to 10%, .01 up to 90% and .005 up to 100%.  The y() values are an exact sampling of the
        ' plotting positions from the original time series of specified percentages and not a combined
        ' probability plot of the entire time series.  At each percentile in the rating curve, the value
        ' of the q(intNow) and z(intNow) values from exactly the same time index in the time series are
        ' used as the q() and z()-values for a specific percentile.
        ' **********************************************************************************
        Dim lngCount As Integer = 0
        Dim msngPP() As Double
        Dim datRCDate() As Date
        Dim lngIndex() As Integer
        Dim intRunCount As Integer
        Dim lngIndexMin As Integer = msngQ.GetLowerBound(0)
        Dim lngIndexMax As Integer = msngQ.GetUpperBound(0)

        ReDim msngQSorted(lngIndexMax - lngIndexMin)
        ReDim msngZSorted(lngIndexMax - lngIndexMin)
        ReDim datRCDate(lngIndexMax - lngIndexMin)

        ' The time line's index bounds are day numbers, so each kept step records its date with
        ' Date.FromOADate.
        For intRunCount = lngIndexMin To lngIndexMax
            ' **********************************************************************************
            ' Remove the missing data if the mblnCheckMissing variable is true, if false, don't check for 
            ' missing value.  This will speed up computation tremendously.
            ' **********************************************************************************
            If mblnCheckMissing = True Then
                ' With checking on, a pair is kept only when neither flow nor stage is missing.
                ' With checking off, every step is kept as read.
                If IsMissingDataNumeric(msngQ(intRunCount)) = False AndAlso IsMissingDataNumeric(msngZ(intRunCount)) = False Then
                    lngCount = lngCount + 1
                    msngQSorted(lngCount - 1) = msngQ(intRunCount)
                    msngZSorted(lngCount - 1) = msngZ(intRunCount)
                    datRCDate(lngCount - 1) = Date.FromOADate(CDbl(intRunCount))
                End If
            Else
                lngCount = lngCount + 1
                msngQSorted(lngCount - 1) = msngQ(intRunCount)
                msngZSorted(lngCount - 1) = msngZ(intRunCount)
                datRCDate(lngCount - 1) = Date.FromOADate(CDbl(intRunCount))
            End If
        Next

        ' The buffers shrink to the kept count, so the sort and positions below see no unused
        ' slots.
        ReDim Preserve msngQSorted(lngCount - 1)
        ReDim Preserve msngZSorted(lngCount - 1)
        ReDim Preserve datRCDate(lngCount - 1)

        ReDim msngPP(lngCount - 1)
        ReDim lngIndex(lngCount - 1)

        qsort(msngQSorted, lngIndex)

        For intRunCount = 1 To lngCount

            ' Position (i - 1) / (n - 1) of the i-th value in qsort order, so the first value gets
            ' 0 and the last gets 1. For example, n = 5 gives 0, 0.25, 0.5, 0.75 and 1. Rounding
            ' to 15 places lets these meet the grid targets in the equality test below.
            msngPP(lngIndex(intRunCount - 1) - 1) = Math.Round((intRunCount - 1) / (lngCount - 1), 15)              ' prob exceed, rounded to fifteen decimal places

        Next


        ' Target grid of 121 exceedance levels: 0 to 0.1 by 0.005 (21 values), 0.11 to 0.9 by 0.01
        ' (80 values), and 0.905 to 1.0 by 0.005 (20 values). Each step is rounded to 3 places so
        ' repeated addition does not drift away from the exact values the equality test needs.
        msngRCPP(0) = 0
        For intRunCount = 2 To 21
            msngRCPP(intRunCount - 1) = Math.Round((msngRCPP(intRunCount - 2) + 0.005), 3)
        Next

        For intRunCount = 22 To 101
            msngRCPP(intRunCount - 1) = Math.Round((msngRCPP(intRunCount - 2) + 0.01), 3)
        Next

        For intRunCount = 102 To 121
            msngRCPP(intRunCount - 1) = Math.Round((msngRCPP(intRunCount - 2) + 0.005), 3)
        Next


        ' Positions run from 0 to 1 and the grid also ends at 1, so with at least two kept values
        ' every target is matched. The flow, stage and date for a target always come from one and
        ' the same time step; nothing is interpolated.
        For intRunCount = 1 To 121
            ' ***********************************************************************
            ' Generate the Rating Curve
            ' ***********************************************************************

            For intCounter = 1 To lngCount
                ' ********************************************************************************
                ' If the target percentile is exactly the same as the probability exceedence, then
                ' we have the value at exactly that point.  Save and exit loop.
                ' ********************************************************************************
                If msngRCPP(intRunCount - 1) = msngPP(lngIndex(intCounter - 1) - 1) Then
                    msngRCQ(intRunCount - 1) = msngQSorted(lngIndex(intCounter - 1) - 1)
                    msngRCZ(intRunCount - 1) = msngZSorted(lngIndex(intCounter - 1) - 1)
                    mdatRCDate(intRunCount - 1) = datRCDate(lngIndex(intCounter - 1) - 1)
                    Exit For
                    ' ********************************************************************************
                    ' If the probability exceedence is > the target percentile, then
                    ' the target lies between the new probability exceedence position and one index before.
                    ' In this case, we select the probability exceedence position which is closer to the
                    ' target percentile.
                    ' ********************************************************************************
                ElseIf RoundIt(msngPP(lngIndex(intCounter - 1) - 1), 6) > msngRCPP(intRunCount - 1) Then
                    ' ********************************************************************************
                    ' Pick the point that is closer to the desired Percentile location
                    ' ********************************************************************************
                    If Math.Abs(RoundIt(msngPP(lngIndex(intCounter - 2) - 1), 6) - msngRCPP(intRunCount - 1)) < Math.Abs(RoundIt(msngPP(lngIndex(intCounter - 1) - 1), 6) - msngRCPP(intRunCount - 1)) Then
                        msngRCQ(intRunCount - 1) = msngQSorted(lngIndex(intCounter - 2) - 1)
                        msngRCZ(intRunCount - 1) = msngZSorted(lngIndex(intCounter - 2) - 1)
                        mdatRCDate(intRunCount - 1) = datRCDate(lngIndex(intCounter - 2) - 1)
                    Else
                        msngRCQ(intRunCount - 1) = msngQSorted(lngIndex(intCounter - 1) - 1)
                        msngRCZ(intRunCount - 1) = msngZSorted(lngIndex(intCounter - 1) - 1)
                        mdatRCDate(intRunCount - 1) = datRCDate(lngIndex(intCounter - 1) - 1)
                    End If
                    Exit For
                End If
            Next

        Next

        ' With WriteToDSS False, the computed curve stays only in memory.
        If WriteToDSS Then WriteRatingCurve(ArraysDSSFile, OutputDssFile)

    End Sub

    Private Sub WriteRatingCurve(ByVal ArraysDSSFile As HecDssFile, Optional ByVal OutputDssFile As String = "")
        ' Indices 0 to 120 carry the 121 flows and 121 to 241 the 121 stages. ReadRatingCurve
        ' reads the stages back from the same offset of 121.
        Dim sngRCQ32(241) As Single
        Call CheckSetEFM_RM()
        Dim strBSSUnit As String, strCU_MINMUnit As String
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
        Dim strTC As String = TSIdentifier
        Dim strRATING_CURVE As String = "RATING CURVE"
        Dim strBSSname As String = "FLOW-STAGE"
        ' The time line's bounds are day numbers, turned into dates with en-US month names and
        ' then upper-cased, e.g. "01JAN1940 TO 31DEC1949". The culture is fixed so the pathname
        ' does not change with the machine's locale.
        Dim strDates As String = (Date.FromOADate(CDbl(msngQ.GetLowerBound(0))).ToString("ddMMMyyyy", culture) & " to " &
                                  Date.FromOADate(CDbl(msngQ.GetUpperBound(0))).ToString("ddMMMyyyy", culture)).ToUpper
        Dim status As Integer, lngRLTimeLength As Integer
        Dim strDSSDPathname As String
        Dim strTimeUnits As String = "UNT"
        Dim strIrregTimeIntervalUnit As String = "UNT"
        Dim strCULTURAL_MINIMUM(0) As String

        ' set up path name
        strDSSDPathname = "/" & strTC & "/" & strRATING_CURVE & "/" & strBSSname & "///" & strDates & "/"

        strTimeUnits = "UNT"                         ' allow only either SI or USC
        strIrregTimeIntervalUnit = "UNT"

        ' SI selects CMS with METERS; otherwise CFS with FEET is used.
        If mblnUseSI = True Then

            strBSSUnit = "CMS"
            strCU_MINMUnit = "METERS"
        Else

            strBSSUnit = "CFS"
            strCU_MINMUnit = "FEET"
        End If
        For intRunCount = 1 To 121
            sngRCQ32(intRunCount - 1) = CSng(msngRCQ(intRunCount - 1))
            sngRCQ32(intRunCount - 1 + 121) = CSng(msngRCZ(intRunCount - 1))
        Next
        ' ********************************************************************
        ' * Write Sub-sampled Series to File
        ' ********************************************************************
        lngRLTimeLength = 121
        strCULTURAL_MINIMUM(0) = "Rating Curve"

        ArraysDSSFile.ZSPD(strDSSDPathname, lngRLTimeLength, 1, 1, strBSSUnit, strTimeUnits, strCU_MINMUnit,
                    strIrregTimeIntervalUnit,
                    sngRCQ32, strCULTURAL_MINIMUM, 0, status)

        ' The curve is written to the working file first and then copied to the output file. An
        ' output file that cannot be opened raises error 700.
        If OutputDssFile <> "" Then
            Dim dssFile As New HecDssFile
            Using dssFile
                status = dssFile.ZOPEN(OutputDssFile)
                If status <> 0 Then
                    If Not IsNothing(meltDump) Then
                        meltDump = Nothing
                    End If

                    Err.Raise(700, , String.Format("{0}", "Unable to connect to " & OutputDssFile))
                End If
                dssFile.ZSPD(strDSSDPathname, lngRLTimeLength, 1, 1, strBSSUnit, strTimeUnits, strCU_MINMUnit,
                             strIrregTimeIntervalUnit,
                             sngRCQ32, strCULTURAL_MINIMUM, 0, status)
            End Using
            dssFile.Dispose()
            dssFile = Nothing
        End If

    End Sub

    Private Function ReadRatingCurve(ByVal ArraysHecDSS As HecDssFile, Optional ByVal ReadFromDSS As Boolean = True) As Boolean

        ReadRatingCurve = False
        ' ********************************************************************
        ' * DECLARE VARIABLES AND INITIALIZE LOCAL
        ' ********************************************************************
        Dim lngRLTimeLength As Integer = 121
        ' A 2000-slot buffer. Flows are taken from slots 0 to 120 and stages from 121 to 241, the
        ' layout WriteRatingCurve stores.
        Dim sngCULTURAL_MINIMUM(1999) As Double
        Dim strPreDate As String = ""
        Dim strTimeIntervalUnits As String = ""
        Dim strTimeUnits As String = ""
        Dim strCU_MINMUnit As String = ""
        Dim strUnits(1) As String
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        ' ********************************************************************
        ' SET parts of DSS pathname
        ' ********************************************************************

        Dim strTC As String = TSIdentifier
        Dim strRATING_CURVE As String = "RATING CURVE"
        Dim strBSSname As String = "FLOW-STAGE"
        Dim strDates As String = (Date.FromOADate(CDbl(msngQ.GetLowerBound(0))).ToString("ddMMMyyyy", culture) & " to " &
                                  Date.FromOADate(CDbl(msngQ.GetUpperBound(0))).ToString("ddMMMyyyy", culture)).ToUpper
        Dim strDSSDPathname As String = "/" & strTC & "/" & strRATING_CURVE & "/" & strBSSname & "///" & strDates & "/"
        Dim status As Integer
        ' ********************************************************************
        ' * RETRIEVE SAMPLED DATA FROM TEMPLATE FILE
        ' ********************************************************************

        If ReadFromDSS Then
            ' Status 0 marks a stored curve as found. Any other status returns False, so the
            ' caller computes the curve.
            ArraysHecDSS.ZRPDD(strDSSDPathname, lngRLTimeLength, 1, 1, strTimeUnits, strPreDate, strCU_MINMUnit,
                               strTimeIntervalUnits, sngCULTURAL_MINIMUM, strUnits, 0, status)
            If status = 0 Then
                ReadRatingCurve = True
            Else
                ReadRatingCurve = False
                ' This keeps the arrays below at 121 entries after a failed read.
                lngRLTimeLength = 121
            End If
            ReDim msngRCPP(lngRLTimeLength - 1)
            ReDim msngRCQ(lngRLTimeLength - 1)
            ReDim msngRCZ(lngRLTimeLength - 1)
            ReDim mdatRCDate(lngRLTimeLength - 1)
            For intRunCount As Integer = 0 To lngRLTimeLength - 1
                msngRCQ(intRunCount) = sngCULTURAL_MINIMUM(intRunCount)
                msngRCZ(intRunCount) = sngCULTURAL_MINIMUM(intRunCount + lngRLTimeLength)
            Next
        Else
            ' Without reading, the arrays are still sized to 121 so the caller can fill them, and
            ' the function returns False.
            ReDim msngRCPP(lngRLTimeLength - 1)
            ReDim msngRCQ(lngRLTimeLength - 1)
            ReDim msngRCZ(lngRLTimeLength - 1)
            ReDim mdatRCDate(lngRLTimeLength - 1)
            For intRunCount As Integer = 0 To lngRLTimeLength - 1
                msngRCQ(intRunCount) = sngCULTURAL_MINIMUM(intRunCount)
                msngRCZ(intRunCount) = sngCULTURAL_MINIMUM(intRunCount + lngRLTimeLength)
            Next
        End If
    End Function

End Class
