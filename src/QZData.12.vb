' Defines the duration, plotting-position and calculation enumerations used by QZData, and loads
' daily flow and stage series from a DSS cache into two day-indexed TimeLineArray fields, msngQ
' and msngZ. Their lower bounds are day numbers from GetDays, so an index is a day count from
' BaseDate rather than a position. Other methods count usable water years, build an XML summary of
' the data set, and turn duration-trial values held in the XML dump into plotting-position
' frequencies and a single result value. ResetQZs clears both series, so anything that reads
' msngQ's bounds needs ReadFromCache to run again first.
Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Globalization

Partial Public Class QZData : Implements ICloneable


    ''' <summary>
    ''' Two-element arrays (VBFixedArray(1) gives indexes 0 and 1) hold user-defined values and
    ''' compute types. A plain New leaves both arrays Nothing, so CreateInstance is the way to get a
    ''' usable value.
    ''' </summary>
    Public Structure typDurationSpec : Implements ICloneable
        Public DurationOfInundation As Double
        <VBFixedArray(1)> Public DurUserDefine() As Double
        <VBFixedArray(1)> Public DurComputeType() As enuDurCompTypes
        Public DurCalcType As enuDurCalcTypes

        Public Shared Function CreateInstance() As typDurationSpec
            Dim result As New typDurationSpec()
            ReDim result.DurUserDefine(1)
            ReDim result.DurComputeType(1)
            Return result
        End Function
        ''' <summary>
        ''' A structure copy would share the two array objects, so Clone allocates fresh two-element
        ''' arrays and copies element by element. Me's arrays must already be allocated, as
        ''' CreateInstance does, and hold no more than two elements each.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim result As typDurationSpec
            result = New typDurationSpec
            result.DurationOfInundation = Me.DurationOfInundation
            result.DurCalcType = Me.DurCalcType
            ReDim result.DurComputeType(1)
            ReDim result.DurUserDefine(1)
            For lngUbound As Integer = 0 To Me.DurComputeType.Length - 1
                result.DurComputeType(lngUbound) = Me.DurComputeType(lngUbound)
            Next lngUbound
            For lngUbound As Integer = 0 To Me.DurUserDefine.Length - 1
                result.DurUserDefine(lngUbound) = Me.DurUserDefine(lngUbound)
            Next lngUbound
            Return result
        End Function
    End Structure

    Public Enum enuPlotPosnSelection
        ppsUseFrequency = 0
        ppsUseDuration = 1
    End Enum
    ''' <summary>
    ''' GetDurationOptionResult handles ppCalifornia (i/n) and ppMedian itself. Only ppWeibull
    ''' through ppDiscrete get a constant from GetPPGenConst; ppCunnane falls through with a
    ''' constant of zero.
    ''' </summary>
    Public Enum enuPlotPosns
        ppCalifornia = -1
        ppWeibull = 0
        ppMedAsym = 1
        ppNormal = 2
        ppGumbel = 3
        ppBeard = 4
        ppDiscrete = 5
        ppCunnane = 6
        ppMedian = 7
    End Enum
    Public Enum enuFreqCalcTypes
        frqMean = -1
        frqPercentile = 0
        frqLookup = 1
    End Enum
    Public Enum enuDurCalcTypes
        '   Average sequence limit
        dtAverageLow = 256
        dtAverageHigh = 257
        '   Sustained duration
        dtSustainedLow = 258
        dtSustainedHigh = 259
    End Enum
    ''' <summary>
    ''' enuStats reuses these values, so a calctype read from XML can be compared with either enum.
    ''' </summary>
    Public Enum enuDurCompTypes
        dcNone = -1
        dcMinimum = 0
        dcmedian = 1
        dcMaximum = 2
        dcUserDefined = 3
        dcMean = 4
    End Enum
    ''' <summary>The statistic of a duration trial, numbered as enuDurCompTypes (the calctype it is read from).</summary>
    Public Enum enuStats
        MINIMUMS = enuDurCompTypes.dcMinimum
        MEDIANS = enuDurCompTypes.dcmedian
        MAXIMUMS = enuDurCompTypes.dcMaximum
        PERCENTAGES = enuDurCompTypes.dcUserDefined
        MEANS = enuDurCompTypes.dcMean
    End Enum
    Public Enum enuRecCalcTypes
        rtRising = +1
        rtFalling = -1
        rtAbsoluteValue = 0
    End Enum
    Public Enum enuArraysFormat
        afDSS = 0
        afXML = 1
        afBoth = 2
    End Enum

    ''' <summary>
    ''' SetMissingWYFromQZIn honours psUseStage only when stage data exists; every other value
    ''' checks flow alone.
    ''' </summary>
    Public Enum enuParmSelections
        psUseStage = 2
        psUseFlow = 1
        psUseNone = 0
    End Enum

#If D15 Then
#Else
    ''' <summary>
    ''' Runs before any method that reads msngQ or msngZ. Each array holds one element per day from
    ''' "starting" to "ending" inclusive, indexed by day number.
    ''' </summary>
    Public Sub ReadFromCache(WorkingFolder As String)

        '-----
        'THIS FUNCTION MUST NOT USE LOOKBACK INTERVALS AND PARAMETER TRANSFORMS
        '-----

        Dim strPathArray As String
        Dim lngStatus As Integer
        Dim strStartTime As String = "", strEndTime As String = ""
        Dim dss0 As New HecDssFile
        Dim strWorkingFolder As String = WorkingFolder & System.IO.Path.DirectorySeparatorChar & "Arrays", strApartFlow As String = "", strApartStage As String = "", strBpartFlow As String = "", strBpartStage As String = "", strCpartStage As String = "", strCpartFlow As String = "", strFpartFlow As String = "", strFpartStage As String = ""

        ' An empty "starting" or "ending" attribute leaves the date at this default. If both are
        ' empty, the arrays get exactly one element.
        Dim datStartDate As Date = #12/31/1899#
        Dim datEndDate As Date = #12/31/1899#

        With meltDSSinfo

            If .GetAttribute("starting") <> "" Then
                datStartDate = Date.Parse(.GetAttribute("starting"), Globalization.CultureInfo.InvariantCulture)
            End If
            If .GetAttribute("ending") <> "" Then
                datEndDate = Date.Parse(.GetAttribute("ending"), Globalization.CultureInfo.InvariantCulture)
            End If

            strApartFlow = If(.GetAttribute("ApartFlow"), "")
            strApartStage = If(.GetAttribute("ApartStage"), "")
            strBpartFlow = If(.GetAttribute("BpartFlow"), "")
            strBpartStage = If(.GetAttribute("BpartStage"), "")
            strCpartStage = If(.GetAttribute("CpartStage"), "")
            ' The stage flag comes from mDataLabel2, not from whether the stage path parts were
            ' found.
            If mDataLabel2 <> "" Then
                mblnHasStageData = True
            End If
            strCpartFlow = If(.GetAttribute("CpartFlow"), "")
            strFpartFlow = If(.GetAttribute("FpartFlow"), "")
            strFpartStage = If(.GetAttribute("FpartStage"), "")

        End With

        Using dss0

            ' The Arrays subfolder is created on first use so that ZOPEN can create or open the
            ' cache file inside it.
            If Not System.IO.Directory.Exists(strWorkingFolder) Then
                System.IO.Directory.CreateDirectory(strWorkingFolder)
            End If

            lngStatus = dss0.ZOPEN(strWorkingFolder + "\EFMCache.dss")

            If lngStatus <> 0 Then Throw New System.Exception("Unable to connect to " + strWorkingFolder + "\EFMCache.dss")

            ' If start and end are ten days apart, the length is 11. The lower bound is
            ' GetDays(start), so msngQ(GetDays(start)) is the first day.
            msngQ = New TimeLineArray(CInt((datEndDate - datStartDate).TotalDays + 1), GetDays(datStartDate))
            msngZ = New TimeLineArray(CInt((datEndDate - datStartDate).TotalDays + 1), GetDays(datStartDate))

            ' The DSS path has the form /A/B/C//1DAY/F/ with an empty D part, so the read is
            ' placed by the start time passed below rather than by the path.
            strPathArray = "/" & strApartFlow & "/" & strBpartFlow & "/" & strCpartFlow & "//1DAY/" & strFpartFlow & "/"
            ' Errors are suppressed and the read results are not checked, so a missing record
            ' leaves the preset array contents in place rather than stopping the load.
            dss0.SuppressErrors = True

            Dim lngResult As Integer =
              dss0.ZRRTSD(strPathArray, datStartDate.AddMinutes(1), msngQ.DataArray, strStartTime, strEndTime, 0, lngStatus)
            strPathArray = "/" & strApartStage & "/" & strBpartStage & "/" & strCpartStage & "//1DAY/" & strFpartStage & "/"
            lngResult = dss0.ZRRTSD(strPathArray, datStartDate.AddMinutes(1), msngZ.DataArray, strStartTime, strEndTime, 0, lngStatus)
        End Using
        dss0.Dispose()
        dss0 = Nothing

    End Sub
#End If

    ''' <summary>
    ''' Linear lookup of sngDep against sngInd, which must be ascending with at least two points.
    ''' Arguments outside the table give -901. For sngInd {0,10,20}, sngDep {0,100,400} and sngArg
    ''' 15, the loop stops at index 2, the weight is (15-10)/(20-10)=0.5, and the result is
    ''' 100+0.5*300=250.
    ''' </summary>
    Private Function InterpRatingCurve(ByRef sngInd() As Double, ByRef sngDep() As Double, ByRef sngArg As Double) As Double
        Dim lngUpperLim As Integer
        Dim lngLowerLim As Integer
        '   Below the lowest argument
        If (sngArg < sngInd(sngInd.GetLowerBound(0))) Then
            Return -901
        End If

        '   Above the highest argument
        If (sngArg > sngInd(UBound(sngInd))) Then
            Return -901
        End If

        Dim dblWeightLower As Double
        ' Finds the first point, after the lowest, whose x is at or above the argument. An
        ' argument equal to the lowest x stops at index 1 with a weight of 0, giving
        ' sngDep(lowest).
        For lngLowerLim = sngInd.GetLowerBound(0) + 1 To sngInd.GetUpperBound(0)
            lngUpperLim = lngLowerLim
            If sngArg <= sngInd(lngLowerLim) Then
                Exit For
            End If
        Next lngLowerLim

        '   Actual look-up is done here
        If sngInd(lngUpperLim) = sngInd(lngUpperLim - 1) Then
            InterpRatingCurve = sngDep(lngUpperLim - 1)
        Else
            dblWeightLower = (sngArg - sngInd(lngUpperLim - 1)) / (sngInd(lngUpperLim) - sngInd(lngUpperLim - 1))
            InterpRatingCurve = sngDep(lngUpperLim - 1) + _
              dblWeightLower * (sngDep(lngUpperLim) - sngDep(lngUpperLim - 1))
        End If
    End Function
    ''' <summary>
    ''' Rounds half upward by shifting, adding 0.5 and flooring. For 1.25 at 1 place: 12.5+0.5=13,
    ''' floor 13, giving 1.3. For -1.25: -12.5+0.5=-12, giving -1.2, so halves always move toward
    ''' positive infinity.
    ''' </summary>
    Public Function RoundIt(aNumberToRound As Double, Optional ByVal aDecimalPlaces As Double = 0) As Double
        RoundIt = 0
        ' Any runtime error in the arithmetic makes the function return 0 through L1.
        On Error GoTo L1
        Dim tmp As Double = 10 ^ aDecimalPlaces
        Dim dblShifted As Double = aNumberToRound * tmp + 0.5#
        RoundIt = Math.Floor(dblShifted) / tmp
L0:
        Exit Function
L1:
        Dim lngErr As Integer = Err.Number 'needed to check value in breakpoint when debugging
        RoundIt = 0
        Resume L0
    End Function
    ''' <summary>
    ''' Returns how many water years are usable as transition values. With missing-data checking on,
    ''' it also records each water year that has missing data in mdictMissingWY, which is shared
    ''' with GetAllMissingWY and persists across calls.
    ''' </summary>
    Public Function SetMissingWYFromQZIn(ByRef oQZin() As QZ, ByVal blnExceedanceIsFreq As Boolean) As Integer
        Dim lngWY As Integer
        Dim sdictWY As New SortedDictionary
        Dim lngWYTotal As Integer = 0
        If mblnCheckMissing Then

            ' Positions run from 1 to the element count and are shifted by one, so oQZin is
            ' expected to start at index 0.
            For lngPosn As Integer = 1 To oQZin.GetUpperBound(0) - oQZin.GetLowerBound(0) + 1
                lngWY = GetWYFromQZ(oQZin(lngPosn - 1))
                If oQZin(lngPosn - 1) IsNot Nothing Then
                    '   Storing the parameters is done in accordance with the user's parameter selection here
                    If mParmSelection <> enuParmSelections.psUseStage OrElse Not mblnHasStageData Then
                        '   If we're supposed to use flow or neither flow nor stage, then make sure
                        If IsMissingDataNumeric(oQZin(lngPosn - 1).Q) Then
                            If Not (mdictMissingWY.Contains(lngWY)) Then
                                mdictMissingWY.Add(lngWY, Nothing)
                            End If
                        End If
                    Else
                        ' Stage rule: with stage selected and present, either a missing Z or a
                        ' missing Q marks the year.
                        If ((mblnHasStageData AndAlso IsMissingDataNumeric(oQZin(lngPosn - 1).Z)) OrElse _
                            IsMissingDataNumeric(oQZin(lngPosn - 1).Q)) Then
                            If Not (mdictMissingWY.Contains(lngWY)) Then
                                mdictMissingWY.Add(lngWY, Nothing)
                            End If
                        End If
                    End If
                    '   Deal with missing stage here
                    If IsMissingDataNumeric(oQZin(lngPosn - 1).Z) Then
                        '   For now, I'm just going to let stage go unless we need a rating curve

                        If mlngFreqUserSetting = enuFreqCalcTypes.frqLookup Then
                            If Not (mdictMissingWY.Contains(lngWY)) Then
                                mdictMissingWY.Add(lngWY, Nothing)
                            End If

                        End If
                    End If
                End If
                ' sdictWY only removes duplicates, so each unmarked water year adds one to the
                ' total however many elements it has.
                If Not (mdictMissingWY.Contains(lngWY)) Then
                    If Not (sdictWY.Contains(lngWY)) Then
                        sdictWY.Add(lngWY, Nothing)
                        lngWYTotal += 1
                    End If
                End If
            Next lngPosn

        Else   '   If Not checking for missing, set available transition values to the number of years in the array
            If Not blnExceedanceIsFreq Then
                ' Counts the water years spanned inclusive, so equal lower and upper bounds give
                ' 1.
                lngWYTotal = mlngWaterYearBounds(1) - mlngWaterYearBounds(0) + 1
            Else
                ' Counts one per element of oQZin, without looking at the data.
                For lngPosn As Integer = 1 To oQZin.GetUpperBound(0) - oQZin.GetLowerBound(0) + 1
                    'TRANSITION VALUES AREN'T CHECKED FOR GOODNESS - JUST COUNTED
                    lngWYTotal += 1
                Next
            End If
        End If

        Return lngWYTotal
    End Function


    ''' <summary>
    ''' The returned element belongs to a private XmlDocument, so a caller must import it before
    ''' adding it to another document.
    ''' </summary>
    Public Function GetDataSetSummaryDump(ByRef SpecType As TimeSeriesSpec.enuTsSpecType, ByRef critName As String,
                                          ByRef lngValidWY As Integer, ByRef TSpec As TimeSeriesSpec) As XmlElement

        Dim dumpXmlElement As XmlElement = Nothing
        Dim xmlDoc As New XmlDocument
        Dim criterionElement As XmlElement
        Dim wyCNElement As XmlElement
        Dim strMissWY As String

        ' On any error the element built so far is returned, which is Nothing if creation itself
        ' failed.
        On Error GoTo L0
        '   Set up basic info
        dumpXmlElement = xmlDoc.CreateElement("DataSet")
        dumpXmlElement.SetAttribute("qzdata", Me.SourceName)
        dumpXmlElement.SetAttribute("starting", Me.DSSInfo.GetAttribute("starting"))
        dumpXmlElement.SetAttribute("ending", Me.DSSInfo.GetAttribute("ending"))
        ' The newline text nodes only lay out the serialized XML and carry no data.
        dumpXmlElement.AppendChild(xmlDoc.CreateTextNode(System.Environment.NewLine))

        criterionElement = xmlDoc.CreateElement("Relationship")
        With criterionElement
            .SetAttribute("name", critName)
            '   Never let valid water years be negative
            .SetAttribute("validwy", Math.Max(lngValidWY, 0))
            strMissWY = GetAllMissingWY()
            .SetAttribute("missingwy", strMissWY)
        End With

        criterionElement.AppendChild(xmlDoc.CreateTextNode(System.Environment.NewLine))
        '   Insert a number of water years element
        Select Case SpecType
            Case EFMEngine.TimeSeriesSpec.enuTsSpecType.tsCritDefined
                wyCNElement = xmlDoc.CreateElement("RelationshipDefWaterYear")
                ' Criterion-defined series report only the lower water year bound.
                wyCNElement.SetAttribute("wy", mlngWaterYearBounds(0))
            Case EFMEngine.TimeSeriesSpec.enuTsSpecType.tsIndividual
                wyCNElement = xmlDoc.CreateElement("IndividualWaterYear")
                wyCNElement.SetAttribute("wy", TSpec.WaterYearIndividual)
            Case EFMEngine.TimeSeriesSpec.enuTsSpecType.tsRange
                wyCNElement = xmlDoc.CreateElement("WaterYearRange")
                wyCNElement.SetAttribute("wystart", TSpec.WaterYearFrom)
                wyCNElement.SetAttribute("wyend", TSpec.WaterYearTo)
            Case Else
                wyCNElement = xmlDoc.CreateElement("WaterYearRange")
                ' The default case reads the water years from msngQ's bounds taken as OLE
                ' Automation dates, so msngQ must already be loaded.
                wyCNElement.SetAttribute("wystart", WaterYear(Date.FromOADate(msngQ.GetLowerBound(0))))
                wyCNElement.SetAttribute("wyend", WaterYear(Date.FromOADate(msngQ.GetUpperBound(0))))
        End Select
        wyCNElement.AppendChild(xmlDoc.CreateTextNode(System.Environment.NewLine))
        ' A deep copy of the water-year element is appended.
        criterionElement.AppendChild(wyCNElement.CloneNode(True))
        criterionElement.AppendChild(xmlDoc.CreateTextNode(System.Environment.NewLine))
        dumpXmlElement.AppendChild(criterionElement)
        dumpXmlElement.AppendChild(xmlDoc.CreateTextNode(System.Environment.NewLine))

        Return dumpXmlElement
L0:
        Return dumpXmlElement
    End Function
#If D15 Then
#Else
    Public Function XMLDump() As XmlElement
        ' Returns the stored element itself, not a copy, so changes made by a caller show up in
        ' later calls.
        Return meltDump
    End Function
#End If

    ''' <summary>
    ''' Calculates the plotting position frequencies for a strictly decreasing duration or stage array
    ''' with one possible exception.
    ''' </summary>
    ''' <param name="sngQ">The array to be evaluated. Must be dimensioned starting with zero.</param>
    ''' <param name="sngFreq">The array containing the result, which will be replaced on return
    ''' from this function.</param>
    ''' <param name="lngRanked">An array containing the ranking of the evaluated array - used
    ''' to calculate the plotting position frequencies.</param>
    ''' <param name="lngN">The number of values in the array to be evaluated.</param>
    Public Sub ComputeEcovaluePP(ByRef sngQ() As Double, ByRef sngFreq() As Double, ByRef lngRanked() As Integer, ByRef lngN As Integer)

        '   Store flows in descending order
        ReDim lngRanked(lngN - 1)
        ' After qsort, lngRanked holds 1-based positions into sngQ, which is why each frequency is
        ' written back at rank minus one. sngFreq must already hold at least lngN elements,
        ' because it is not resized here.
        Call qsort(sngQ, lngRanked)
        ' Only the first user plotting-position setting selects the formula.
        If mlngPPuserSetting(0) = enuPlotPosns.ppMedAsym Then
            '   Calculates plotting positions for arrays with >= 2 duplicate values.
            '   Not to be used with GeoEco_v1_20__Dec_10_02.xls worksheet (verified 5/1/02).
            For lngPosn As Integer = 1 To lngN
                sngFreq(lngRanked(lngPosn - 1) - 1) = 1# - MedianPPFreq(CInt(lngN), lngPosn)
            Next lngPosn
        Else
            '   Standard plotting position calculation
            For lngPosn As Integer = 1 To lngN
                ' Weibull-style 1 - i/(n+1). For n=3, sorted positions 1, 2 and 3 receive 0.75,
                ' 0.5 and 0.25 at their original indexes.
                sngFreq(lngRanked(lngPosn - 1) - 1) = 1.0# - lngPosn / (lngN + 1.0#)
            Next lngPosn
        End If

    End Sub

    Public Shared Function GetDays(ByVal d As Date) As Integer
        ' CInt rounds a fractional day count to the nearest whole day. The result serves as the
        ' TimeLineArray lower bound, making array indexes day numbers.
        Return CInt((d - BaseDate).TotalDays)
    End Function
    Public Shared Function GetDate(ByVal d As System.Windows.Forms.Day) As Date
        Return BaseDate.AddDays(d)
    End Function


    ''' <summary>
    ''' Reads the trial elements under each season of the criterion next to meltDump. For each one
    ''' it reverse-looks-up the expected result value against the trial values, then reduces the
    ''' collected values to one number: their average, or the value at the requested exceedance. The
    ''' return is text, and "-901" means no result.
    ''' </summary>
    Public Function GetDurationOptionResult(ByRef mModelData As modelData, Optional ByVal OverrideType As String = "") As String
        GetDurationOptionResult = -901

        Dim dblQ() As Double
        Dim dblZ() As Double
        Dim durationBranch As XmlNodeList = Me.meltDump.ParentNode.SelectSingleNode("criterion").SelectNodes("season")
        ' No seasons means -901 is returned before any XML is read further.
        If durationBranch.Count = 0 Then
            Exit Function
        End If

        Dim datStart As Date
        Dim datEnd As Date = Nothing
        Call GetTSDates(durationBranch, "value", datStart, datEnd)
        Dim duranalysisEle As XmlElement
        Dim resultEle As XmlElement
        Dim PlotPosn As enuPlotPosns
        Dim sngValue As Double
        Dim lngNumValues As Integer
        Dim lngValue As Double
        Dim sngTemp As Double
        Dim lngCurvePosn As Integer = 0
        ' The duranalysis and result elements are taken from the first season's parent and used
        ' for every season.
        duranalysisEle = durationBranch(0).ParentNode.SelectSingleNode("duranalysis")
        resultEle = durationBranch(0).ParentNode.SelectSingleNode("result")
        PlotPosn = duranalysisEle.GetAttribute("pp")
        Dim sngFlowValues As New List(Of Double)
        ' This constant depends on the model's PlottingPositionMethodFF, while the formula chosen
        ' per trial depends on the XML "pp" attribute. The two may differ.
        Dim sngParameterProbability As Double = 0 ' From Ke 1968 ,Stedinger 1993 and Cunniff 1989
        Select Case mModelData.PlottingPositionMethodFF
            Case enuPlotPosns.ppWeibull To enuPlotPosns.ppDiscrete
                Dim tmpQZ As New QZData
                sngParameterProbability = tmpQZ.GetPPGenConst(mModelData.PlottingPositionMethodFF)

        End Select

        For Each elePostSelectedEl As XmlElement In durationBranch
            Dim durpart As XmlNodeList = elePostSelectedEl.GetElementsByTagName("trial")
            If Not (durpart Is Nothing) Then
                If durpart.Count < 1 Then
                    '   I have a feeling it was going to be bad news if it got past this to
                    '   reference stuff that isn't defined.
                    Continue For
                End If
            Else
                Continue For
            End If


            ' The parent's first child carries the calctype and parmselection attributes for this
            ' season.
            Dim eleComp As XmlElement = elePostSelectedEl.ParentNode.FirstChild
            Dim compType As String
            Dim parmselection As String
            ' An empty override or "Q" defers to the XML attribute, which defaults to "Q". Any
            ' other override is used as given.
            If OverrideType.Length = 0 OrElse OverrideType = "Q" Then
                If String.IsNullOrEmpty(eleComp.GetAttribute("parmselection")) Then
                    parmselection = "Q"
                Else
                    parmselection = eleComp.GetAttribute("parmselection")
                End If
            Else
                parmselection = OverrideType
            End If

            compType = eleComp.GetAttribute("calctype")
            Select Case compType
                ' Only mean and none calctypes are processed, so seasons with any other calctype
                ' add nothing to the result.
                Case enuDurCompTypes.dcMean, enuDurCompTypes.dcNone
                    '   Get max. value from duration analysis run
                    Dim durRun As XmlElement = durpart.Item(durpart.Count - 1)

                    sngValue = 0
                    lngNumValues = durpart.Count
                    Dim sngReversedDataValues() As Double
                    ReDim sngReversedDataValues(durpart.Count - 1)

                    For lngPosn As Integer = 1 To durpart.Count
                        If PlotPosn = enuPlotPosns.ppCalifornia Then
                            sngValue = lngPosn / lngNumValues
                        ElseIf PlotPosn = enuPlotPosns.ppMedian Then
                            sngValue = MedianPPFreq(lngNumValues, lngPosn)
                        Else
                            ' The general form (i-a)/(n+1-2a). With a=0 and n=4, i=1 gives 0.2 and
                            ' i=4 gives 0.8.
                            sngValue = (lngPosn - sngParameterProbability) / (lngNumValues + 1 - 2 * sngParameterProbability)
                        End If
                        sngReversedDataValues(lngPosn - 1) = sngValue
                    Next
                    If parmselection = "Q" Then
                        '   Read flow pool to array
                        ReDim dblQ(durpart.Count - 1)
                        Dim sngTempValue As Double
                        For lngPosn As Integer = 1 To durpart.Count
                            ' Trials are read from last to first, so element 0 is the last trial
                            ' in the document. Unparsable text becomes -901 and takes part in the
                            ' sort.
                            If Not Double.TryParse(durpart.Item(durpart.Count - lngPosn).InnerText, System.Globalization.NumberStyles.Number, getCulture, sngTempValue) Then
                                dblQ(lngPosn - 1) = -901
                            Else
                                dblQ(lngPosn - 1) = sngTempValue
                            End If
                        Next lngPosn
                        '   Compute the reverse lookup value for max. Q
                        If Not IsNothing(duranalysisEle) AndAlso duranalysisEle.HasAttribute("isflowdurationoption") AndAlso Convert.ToBoolean(duranalysisEle.GetAttribute("isflowdurationoption")) Then
                            Dim sngRevQ(0) As Double
                            Dim sngZcurve() As Double
                            Dim sngFcurve() As Double
                            Dim sngOrgQ(lngNumValues - 1) As Double

                            ' Double.Parse throws if result/q is missing or not numeric in
                            ' getCulture.
                            Dim expectedDuration As Double = Double.Parse(resultEle.SelectSingleNode("q").InnerText, Globalization.NumberStyles.Number, Me.getCulture)
                            Dim ReversedRankings() As Integer
                            ReDim sngZcurve(lngNumValues - 1)
                            ReDim sngFcurve(lngNumValues - 1)
                            ReDim ReversedRankings(lngNumValues - 1)

                            ' The rankings are used below as 1-based positions into dblQ.
                            Call qsort(dblQ, ReversedRankings)

                            '   This allows indexing of z corresponding to instantaneous durations.
                            lngCurvePosn = 0
                            For lngDurCount As Integer = dblQ.Length - 1 To 0 Step -1
                                sngZcurve(lngCurvePosn) = (dblQ(ReversedRankings(lngDurCount) - 1))
                                sngFcurve(lngCurvePosn) = (sngReversedDataValues(lngDurCount))
                                lngCurvePosn += 1
                            Next lngDurCount

                            ' sngTemp is read back as the looked-up value. A value of -901 is left
                            ' out of the collected list.
                            Call modMain.ReverseLookupValues(dblQ, ReversedRankings, dblQ.Length, lngValue, sngTemp, PlotPosn, sngParameterProbability, expectedDuration, mHandleOutOfRange0Or100)

                            sngRevQ(0) = sngTemp
                            If sngRevQ(0) <> -901 Then sngFlowValues.Add(sngRevQ(0))
                        End If
                    ElseIf mHandleOutOfRange0Or100 Then
                        '   Read stage pool to array - Z

                        ReDim dblZ(durpart.Count - 1)
                        Dim sngTempValue As Double
                        For lngPosn As Integer = 1 To durpart.Count
                            If Not Double.TryParse(durpart.Item(durpart.Count - lngPosn).InnerText, System.Globalization.NumberStyles.Number, getCulture, sngTempValue) Then
                                dblZ(lngPosn - 1) = -901
                            Else
                                dblZ(lngPosn - 1) = sngTempValue
                            End If
                        Next lngPosn
                        '   Compute the reverse lookup value for max. Z
                        If Not IsNothing(duranalysisEle) AndAlso duranalysisEle.HasAttribute("isflowdurationoption") AndAlso Convert.ToBoolean(duranalysisEle.GetAttribute("isflowdurationoption")) Then
                            Dim sngRevStage(0) As Double
                            Dim sngZcurve() As Double

                            ' As with flow, a missing or non-numeric result/z throws here.
                            Dim zExpected As Double = Double.Parse(resultEle.SelectSingleNode("z").InnerText, Globalization.NumberStyles.Number, Me.getCulture)
                            Dim ReversedRankings() As Integer
                            ReDim ReversedRankings(lngNumValues - 1)
                            ReDim sngZcurve(lngNumValues - 1)

                            Call qsort(dblZ, ReversedRankings)

                            '   This allows indexing of z corresponding to instantaneous durations.
                            lngCurvePosn = 0
                            For lngDurCount As Integer = dblZ.Length - 1 To 0 Step -1
                                sngZcurve(lngCurvePosn) = (dblZ(ReversedRankings(lngDurCount) - 1))
                                lngCurvePosn += 1
                            Next lngDurCount

                            Call modMain.ReverseLookupValues(dblZ, ReversedRankings, dblZ.Length, lngValue, sngTemp, PlotPosn, sngParameterProbability, zExpected, mHandleOutOfRange0Or100)

                            sngRevStage(0) = sngTemp
                            If sngRevStage(0) <> -901 Then sngFlowValues.Add(sngRevStage(0))
                        End If


                    End If
            End Select
        Next

        Dim sngAveQ(0) As Double
        Dim sngAveFreq(0) As Double
        Dim sngFCurveFreq() As Double
        Dim ranks() As Integer
        ReDim sngFCurveFreq(sngFlowValues.Count - 1)
        ReDim ranks(sngFlowValues.Count - 1)
        Dim sngFCurveQ(sngFlowValues.Count - 1) As Double
        Dim lngRankB(sngFlowValues.Count - 1) As Integer
        Dim sngDURWork(sngFlowValues.Count - 1) As Double
        ' ToArray hands qsort a copy, so sngFlowValues keeps its collection order, and ranks index
        ' into it.
        Call qsort(sngFlowValues.ToArray, ranks)
        'instead of an array ordered by ascending Q, we need to reverse it

        lngCurvePosn = 0
        ' Walking the ranks backwards fills sngFCurveQ in the reverse of qsort's order.
        For lngSdx As Integer = sngFlowValues.Count - 1 To 0 Step -1
            sngFCurveQ(lngCurvePosn) = sngFlowValues(ranks(lngSdx) - 1)
            lngCurvePosn += 1
        Next
        lngNumValues = sngFCurveQ.Length
        Call modMain.ComputeSummationPP(sngFlowValues.ToArray, sngFCurveFreq, ranks, lngNumValues)

        ' Frequencies are re-sorted so sngDURWork is ordered for InterpFreq against sngFCurveQ.
        Call qsort(sngFCurveFreq, lngRankB)
        For lngPosn As Integer = 0 To sngFCurveFreq.Length - 1
            sngDURWork(lngPosn) = sngFCurveFreq(lngRankB(lngPosn) - 1)
        Next lngPosn

        ' With no collected values both outputs are -901, and -901 becomes the returned text.
        If sngFCurveQ.Length = 0 Then
            sngAveFreq(0) = -901
            sngAveQ(0) = -901
        Else
            ' An exceedance of -50 requests the plain average of the collected values. The
            ' frequency is then set to -0.5 as a marker, and the reverse lookup's output is not
            ' used for the result.
            If CDbl(duranalysisEle.GetAttribute("flowdurationexceedance")) = -50 Then
                sngAveQ(0) = modMain.AverageOf(sngFCurveQ)
                Call modMain.ReverseLookupValues(sngFlowValues.ToArray, ranks, ranks.Length, lngValue, sngTemp, PlotPosn, sngParameterProbability, sngAveQ(0), mHandleOutOfRange0Or100)
                sngAveFreq(0) = -0.5
            Else
                ' Percent to fraction: an exceedance of 25 interpolates at 0.25.
                sngAveFreq(0) = duranalysisEle.GetAttribute("flowdurationexceedance") / 100
                sngAveQ(0) = modMain.InterpFreq(sngDURWork, sngFCurveQ, sngAveFreq(0))
            End If
        End If


        GetDurationOptionResult = sngAveQ(0)
    End Function


    Public Sub ResetQZs()
        ' Releases both series. GetDataSetSummaryDump's default branch needs msngQ, so
        ' ReadFromCache has to run again before it.
        msngQ = Nothing
        msngZ = Nothing
    End Sub
End Class
''' <summary>
''' A zero-based array addressed through an offset, so index lowerBound maps to data(0). With length
''' 3 and lowerBound 100, valid indexes are 100 to 102, and Value(101) reads data(1).
''' </summary>
Public Class TimeLineArray
    Private data() As Double
    Private lowerBound As Integer
    Public Sub New(ByVal length As Integer, ByVal lowerBound As Integer)
        ReDim data(length - 1)
        Me.lowerBound = lowerBound
    End Sub
    Public Property DataArray() As Double()
        Get
            Return data
        End Get
        Set(ByVal value As Double())
            data = value
        End Set
    End Property
    Default Public Property Value(ByVal index As Integer) As Double
        Get
            Return data(index - lowerBound)
        End Get
        Set(ByVal value As Double)
            data(index - lowerBound) = value
        End Set
    End Property
    ''' <summary>
    ''' The dimension argument is ignored.
    ''' </summary>
    Public ReadOnly Property GetLowerBound(ByVal dimension As Integer) As Integer
        'This assumes single dimensionality!
        Get
            Return lowerBound
        End Get
    End Property
    Public ReadOnly Property GetUpperBound(ByVal dimension As Integer) As Integer
        'This assumes single dimensionality!
        Get
            ' Length plus offset minus one: 3 elements from 100 give 102.
            Return data.Length + lowerBound - 1
        End Get
    End Property
    Public Sub Resize(ByVal newSize As Integer)
        ' Keeps existing values up to newSize. lowerBound is unchanged, so only the upper bound
        ' moves.
        Array.Resize(data, newSize)
    End Sub
    Public Function CopyArray() As Double()
        ' Returns an independent zero-based copy with no offset information.
        Dim result(data.Length - 1) As Double
        Array.Copy(data, result, result.Length)
        Return result
    End Function
    Public Function Clone() As TimeLineArray
        ' Copies the values and the offset, so changes to the clone do not affect this object.
        Dim result As New TimeLineArray(data.Length, lowerBound)
        Array.Copy(data, result.data, data.Length)
        Return result
    End Function
    Public Sub RedimPreserve(ByVal newLength As Integer)
        ' Changes the length through the helper and leaves lowerBound unchanged.
        data = Helpers.Utils.ArraysHelper.RedimPreserve(Of Double())(data, New Integer() {newLength}, New Integer(0) {})
    End Sub
End Class
