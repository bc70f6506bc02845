Imports System.Globalization

''' <summary>
''' Criterion.Evaluate against records loaded from small text files (date,flow[,stage]). Numbers
''' are worked out by hand from the record formulas given in each test.
''' </summary>
Public Class EvaluateTests
    Inherits EngineTest

    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>Writes a daily record from first to last and loads it as the calling program does.</summary>
    Private Function Load(first As Date, last As Date, flow As Func(Of Date, Double), Optional stage As Func(Of Date, Double) = Nothing,
                          Optional name As String = "rec.txt", Optional dump As Boolean = True, Optional checkMissing As Boolean = False) As QZData
        Dim file = Path.Combine(WorkFolder, name)
        Dim lines As New List(Of String)
        Dim d = first
        While d <= last
            lines.Add(d.ToString("M/d/yyyy", Inv) & "," & flow(d).ToString(Inv) & If(stage Is Nothing, "", "," & stage(d).ToString(Inv)))
            d = d.AddDays(1)
        End While
        IO.File.WriteAllLines(file, lines)
        Dim doc As New XmlDocument
        doc.LoadXml($"<FileLocations active=""true"" ID=""1""><Identifier>REC</Identifier><TimeSeriesRecordFile>{file}</TimeSeriesRecordFile>" &
                    $"<DSSinfo starting=""{first.ToString("M/d/yyyy", Inv)}"" ending=""{last.ToString("M/d/yyyy", Inv)}"" /></FileLocations>")
        Dim data As New QZData
        data.ReadSpecsFrom(doc.DocumentElement)
        data.OutputSelections(New OutputSelections)
        data.CheckMissing = checkMissing
        data.MissingDataIdentifiers = New SortedDictionary
        data.SetPPGenConst()
        data.SetPlotPostionOptions(QZData.enuPlotPosns.ppWeibull, QZData.enuPlotPosns.ppWeibull)
        data.Populate(WorkFolder, "")
        If stage IsNot Nothing Then
            Using dss As New HecLib.HecDssFile
                dss.ZOPEN(Path.Combine(WorkFolder, "Arrays", "Arrays.dss"))
                data.ComputeRatingCurve(dss, "")
            End Using
        End If
        If dump Then data.StartArrayDump(False, WorkFolder, "C1", "")
        Return data
    End Function

    ''' <summary>
    ''' A criterion as read from a project file (the layout Criterion.AsXML writes). No season, query,
    ''' exceedance or lookup unless given; lookup and lookupBody are TimeSeriesSpecs attributes and children.
    ''' </summary>
    Private Shared Function Crit(Optional spanType As Integer = 0, Optional yearFrom As String = "", Optional yearTo As String = "", Optional yearOne As String = "",
                                 Optional exceed As String = Nothing, Optional isFreq As Boolean = True,
                                 Optional seasonFrom As String = "", Optional seasonTo As String = "",
                                 Optional duration As String = "", Optional change As String = "",
                                 Optional lookup As String = "", Optional lookupBody As String = "") As Criterion
        Dim x = "<Criterion ID=""1"" Name=""C1"" active=""true""><Description/><StatisticalQueries>" &
            $"<Seasonal Checked=""{(seasonFrom <> "").ToString.ToLower}""><From>{seasonFrom}</From><To>{seasonTo}</To></Seasonal>" &
            If(duration = "", "<DurationOfInundation Checked=""false""><Days>0</Days><ComputeType><Type>2</Type><UserDefinedValue>0</UserDefinedValue></ComputeType>" &
                "<ComputeTypeValues><Type>2</Type><UserDefinedValue>0</UserDefinedValue></ComputeTypeValues></DurationOfInundation>",
                "<DurationOfInundation Checked=""true"">" & duration & "</DurationOfInundation>") &
            If(change = "", "<RateOfChange Checked=""false""><Param>Q</Param><Type>1</Type><Value>0</Value><Days>1</Days></RateOfChange>",
                "<RateOfChange Checked=""true"">" & change & "</RateOfChange>") &
            $"<TimeSeriesSpecs Type=""{spanType}"" {lookup}><WaterYearRange><WaterYearFrom>{yearFrom}</WaterYearFrom><WaterYearTo>{yearTo}</WaterYearTo></WaterYearRange>" &
            $"<WaterYearIndividual>{yearOne}</WaterYearIndividual><ExceedanceFreqPct Checked=""{(exceed IsNot Nothing).ToString.ToLower}"" IsFrequency=""{isFreq.ToString.ToLower}"">{exceed}</ExceedanceFreqPct>" &
            "<PriorCritID>-1</PriorCritID>" & lookupBody & "</TimeSeriesSpecs></StatisticalQueries>" &
            "<Options><EcoHealthOption>1</EcoHealthOption><HypoCurve/><Confidence>1</Confidence><IndexesSelected/></Options></Criterion>"
        Dim doc As New XmlDocument
        doc.LoadXml(x)
        Dim c As New Criterion
        c.SetFromXML(doc.DocumentElement)
        Return c
    End Function

    ''' <summary>WY 2001-2003: flow = day of the water year (1..365), plus 1000 per year after 2001.</summary>
    Private Function ThreeYears(Optional stageBase As Double = Double.NaN, Optional name As String = "rec.txt", Optional dump As Boolean = True) As QZData
        Dim f As Func(Of Date, Double) = Function(d) DayOfWY(d) + 1000 * (WY(d) - 2001)
        Return Load(#10/1/2000#, #9/30/2003#, f, If(Double.IsNaN(stageBase), Nothing, Function(d) stageBase + f(d) / 10), name, dump)
    End Function

    ''' <summary>The error number and message Evaluate raises.</summary>
    Private Shared Function Raised(c As Criterion, data As QZData) As Tuple(Of Integer, String)
        Try
            c.Evaluate(data, "")
        Catch ex As Exception
            Return Tuple.Create(Err.Number, ex.Message)
        End Try
        Return Tuple.Create(0, "")
    End Function

    Private Shared Function WY(d As Date) As Integer
        Return If(d.Month >= 10, d.Year + 1, d.Year)
    End Function

    Private Shared Function DayOfWY(d As Date) As Integer
        Return CInt((d - New Date(WY(d) - 1, 9, 30)).TotalDays)
    End Function

    ''' <summary>WY 2002 (with WY 2001 and 2003 around it): 0 except 1..7 March 2002 = 5, 1, 9, 3, 7, 2, 8.</summary>
    Private Function MarchWeek(Optional stage As Boolean = False) As QZData
        Dim week = {5.0, 1, 9, 3, 7, 2, 8}
        Dim f As Func(Of Date, Double) = Function(d) If(d >= #3/1/2002# AndAlso d <= #3/7/2002#, week((d - #3/1/2002#).Days), 0)
        Return Load(#10/1/2000#, #9/30/2003#, f, If(stage, Function(d) f(d) / 10 + 100, Nothing))
    End Function

    ''' <summary>A DurationOfInundation body: days, then the statistic in each window and the one over the windows.</summary>
    Private Shared Function Dur(days As Integer, inWindow As Integer, overWindows As Integer, Optional pctIn As Double = 0, Optional pctOver As Double = 0) As String
        Return $"<Days>{days}</Days><ComputeType><Type>{inWindow}</Type><UserDefinedValue>{pctIn}</UserDefinedValue></ComputeType>" &
               $"<ComputeTypeValues><Type>{overWindows}</Type><UserDefinedValue>{pctOver}</UserDefinedValue></ComputeTypeValues>"
    End Function

    Private Shared ReadOnly DurMeanMax As String = Dur(3, 4, 2)

    Private Shared Function Change(param As String, type As Integer, value As Double, days As Integer) As String
        Return $"<Param>{param}</Param><Type>{type}</Type><Value>{value.ToString(Inv)}</Value><Days>{days}</Days>"
    End Function

    <Fact>
    Public Sub PlainMeanOfOneWaterYear()
        Dim c = Crit(spanType:=2, yearOne:="2002")
        Dim r = c.Evaluate(ThreeYears(), "")
        Assert.Equal("QPEN", c.AnalysisCode)
        ' mean of 1001..1365
        Assert.Equal(1183.0, r.Single.Q)
        Dim dump = c.GetSummaryDataDump
        Assert.Equal("1", dump.SelectSingleNode("Relationship/@validwy").Value)
        Assert.Equal("2002", dump.SelectSingleNode("Relationship/IndividualWaterYear/@wy").Value)
    End Sub

    <Fact>
    Public Sub PlainPeakAtExceedanceFrequency()
        ' annual peaks 365, 1365, 2365; 40 % exceedance, Weibull: rank 4 * 0.6 = 2.4 from the smallest
        Dim c = Crit(exceed:="40")
        Dim r = c.Evaluate(ThreeYears(), "")
        Assert.Equal("QPEF", c.AnalysisCode)
        Assert.Equal(1765.0, r.Single.Q, 6)
    End Sub

    <Fact>
    Public Sub DurationOfOneSeason()
        ' 3-day windows from 1..5 March 2002: means 5, 13/3, 19/3, 4, 17/3; the largest is 19/3
        Dim c = Crit(spanType:=2, yearOne:="2002", seasonFrom:="03/01", seasonTo:="03/05", duration:=DurMeanMax)
        Dim r = c.Evaluate(MarchWeek(), "")
        Assert.Equal("QDEN", c.AnalysisCode)
        Assert.Equal(19 / 3, r.Single.Q, 9)
    End Sub

    <Fact>
    Public Sub DurationDaysAtExceedanceDuration()
        ' 3-day means dated 1..5 March: 5, 13/3, 19/3, 4, 17/3; 40 % of the time exceeded, Weibull:
        ' rank 6 * 0.6 = 3.6 between 5 and 17/3
        Dim c = Crit(spanType:=2, yearOne:="2002", exceed:="40", isFreq:=False, seasonFrom:="03/01", seasonTo:="03/05",
                     duration:="<Days>3</Days><Type>257</Type>")
        Dim r = c.Evaluate(MarchWeek(), "")
        Assert.Equal("QDED", c.AnalysisCode)
        Assert.Equal(5 + 0.6 * (17 / 3 - 5), r.Single.Q, 9)
    End Sub

    <Fact>
    Public Sub RateOfChangeInOneSeason()
        ' 2-day falls Q(d) - Q(d+1) from 5 March back: 5, -4, 6 (3 March): the result is the day after, 4 March
        Dim c = Crit(spanType:=2, yearOne:="2002", seasonFrom:="03/01", seasonTo:="03/05",
                     change:="<Param>Q</Param><Type>-1</Type><Value>5.5</Value><Days>2</Days>")
        Dim r = c.Evaluate(MarchWeek(), "")
        Assert.Equal("QCENPQ", c.AnalysisCode)
        Assert.Equal(3.0, r.Single.Q)
    End Sub

    <Fact>
    Public Sub DurationAndChangeInOneSeason()
        Dim c = Crit(spanType:=2, yearOne:="2002", seasonFrom:="03/01", seasonTo:="03/05", duration:=DurMeanMax,
                     change:=Change("Q", 1, 1.8, 2))
        Dim r = c.Evaluate(MarchWeek(), "")
        Assert.Equal("QBENPQ", c.AnalysisCode)
        ' 3-day means starting 1..6 March: 5, 13/3, 19/3, 4, 17/3, 10/3; going back from 5 March the
        ' first rise over 1.8 is 2 March to 3 March, so the result is the mean starting 3 March
        Assert.Equal(19 / 3, r.Single.Q, 9)
    End Sub

    <Theory>
    <InlineData(1, 0, 4, 0, 5.0)>
    <InlineData(0, 0, 1, 0, 2.0)>
    <InlineData(3, 40, 2, 0, 7.8)>
    <InlineData(4, 0, 3, 40, 5.4)>
    Public Sub DurationStatistics(inWindow As Integer, pctIn As Double, overWindows As Integer, pctOver As Double, expected As Double)
        ' windows 1..5 March: (5,1,9) (1,9,3) (9,3,7) (3,7,2) (7,2,8); 40 % exceeded, Weibull, of 3
        ' values is rank 2.4 from the smallest, of 5 values rank 3.6
        Dim c = Crit(spanType:=2, yearOne:="2002", seasonFrom:="03/01", seasonTo:="03/05", duration:=Dur(3, inWindow, overWindows, pctIn, pctOver))
        Assert.Equal(expected, c.Evaluate(MarchWeek(), "").Single.Q, 9)
    End Sub

    <Fact>
    Public Sub PercentOverWindowsLeavesOutAMissingWindow()
        ' 1-day maxima 1..5 March 2002: 5, 1, -901, 3, 7; without the -901, 30 % exceeded, Weibull:
        ' rank 5 * 0.7 = 3.5 of 1, 3, 5, 7
        Dim week = {5.0, 1, -901, 3, 7}
        Dim data = Load(#10/1/2000#, #9/30/2003#, Function(d) If(d >= #3/1/2002# AndAlso d <= #3/5/2002#, week((d - #3/1/2002#).Days), 0))
        Dim c = Crit(spanType:=2, yearOne:="2002", seasonFrom:="03/01", seasonTo:="03/05", duration:=Dur(1, 2, 3, 0, 30))
        Assert.Equal(6.0, c.Evaluate(data, "").Single.Q, 9)
    End Sub

    <Theory>
    <InlineData(QZData.enuDurCalcTypes.dtSustainedHigh, 3.0)>
    <InlineData(QZData.enuDurCalcTypes.dtSustainedLow, 7.0)>
    <InlineData(QZData.enuDurCalcTypes.dtAverageHigh, 19 / 3)>
    <InlineData(QZData.enuDurCalcTypes.dtAverageLow, 4.0)>
    Public Sub DurationCalcTypesOfTheProjectFile(type As QZData.enuDurCalcTypes, expected As Double)
        ' the same windows as DurationStatistics: largest minimum, smallest maximum, largest and smallest mean
        Dim c = Crit(spanType:=2, yearOne:="2002", seasonFrom:="03/01", seasonTo:="03/05", duration:=$"<Days>3</Days><Type>{CInt(type)}</Type>")
        Assert.Equal(expected, c.Evaluate(MarchWeek(), "").Single.Q, 9)
    End Sub

    <Theory>
    <InlineData(-1, 6.5, 5.0)>
    <InlineData(1, 5.5, 9.0)>
    <InlineData(0, 5.5, 3.0)>
    <InlineData(0, 6.5, 9.0)>
    Public Sub RateOfChangeTypes(type As Integer, threshold As Double, expected As Double)
        ' Q(d) - Q(d+1) from 5 March back to 1 March: 5, -4, 6, -8, 4; none found gives 1 March
        Dim c = Crit(spanType:=2, yearOne:="2002", seasonFrom:="03/01", seasonTo:="03/05", change:=Change("Q", type, threshold, 2))
        Assert.Equal(expected, c.Evaluate(MarchWeek(), "").Single.Q)
    End Sub

    <Fact>
    Public Sub RateOfChangeOverTheWholeRecord()
        ' September of each water year: rises of 1 a day, so no fall over 0.5 and each year gives its
        ' first day, 1 September: 336, 1336; WY 2003 lacks 1 October 2003 for its last window.
        ' 50 % exceeded, Weibull: rank 1.5 of 2
        Dim c = Crit(exceed:="50", seasonFrom:="09/01", seasonTo:="09/30", change:=Change("Q", -1, 0.5, 2))
        Dim r = c.Evaluate(ThreeYears(), "")
        Assert.Equal("QCEFPQ", c.AnalysisCode)
        Assert.Equal(836.0, r.Single.Q, 9)
        Assert.Equal("2003", c.GetSummaryDataDump.SelectSingleNode("Relationship/@missingwy").Value)
    End Sub

    <Theory>
    <InlineData(QZData.enuPlotPosns.ppWeibull, 2.4)>
    <InlineData(QZData.enuPlotPosns.ppMedAsym, 2.34)>
    <InlineData(QZData.enuPlotPosns.ppNormal, 2.325)>
    <InlineData(QZData.enuPlotPosns.ppGumbel, 2.312)>
    <InlineData(QZData.enuPlotPosns.ppBeard, 2.3)>
    <InlineData(QZData.enuPlotPosns.ppDiscrete, 2.2)>
    <InlineData(QZData.enuPlotPosns.ppCalifornia, 2.8)>
    <InlineData(QZData.enuPlotPosns.ppMedian, 0)>
    Public Sub ExceedanceFrequencyPlottingPositions(pp As QZData.enuPlotPosns, rank As Double)
        ' peaks 365, 1365, 2365 at 40 %: rank b + (4 - 2b) * 0.6 from the smallest, California 1 + 3 * 0.6
        If pp = QZData.enuPlotPosns.ppMedian Then
            Dim d = 0.5 ^ (1 / 3)
            rank = (2 * 0.6 + 4 * d - 3) / (2 * d - 1)
        End If
        Dim data = ThreeYears()
        data.SetPlotPostionOptions(pp, QZData.enuPlotPosns.ppWeibull)
        Dim r = Crit(exceed:="40").Evaluate(data, "")
        Assert.Equal(365 + (rank - 1) * 1000, r.Single.Q, 6)
    End Sub

    <Fact>
    Public Sub ExceedanceMeanOption()
        ' -50 % asks for the mean of the peaks 365, 1365, 2365
        Dim c = Crit(exceed:="-50")
        Assert.Equal(1365.0, c.Evaluate(ThreeYears(), "").Single.Q, 9)
    End Sub

    <Fact>
    Public Sub PlainAtExceedanceDuration()
        ' daily flows of WY 2002, 1001..1365; 40 % of the time exceeded, Weibull duration: rank 366 * 0.6 = 219.6
        Dim data = ThreeYears()
        data.SetPlotPostionOptions(QZData.enuPlotPosns.ppDiscrete, QZData.enuPlotPosns.ppWeibull)
        Dim c = Crit(spanType:=2, yearOne:="2002", exceed:="40", isFreq:=False)
        Dim r = c.Evaluate(data, "")
        Assert.Equal("QPED", c.AnalysisCode)
        Assert.Equal(1219.6, r.Single.Q, 6)
    End Sub

    <Theory>
    <InlineData("", "", 0, "", "", 0, 1183.0, "", "2001")>
    <InlineData("", "", 1, "2002", "2003", 0, 1683.0, "", "2002")>
    <InlineData("", "", 3, "", "", 2003, 2183.0, "", "2003")>
    <InlineData("03/01", "06/30", 1, "2001", "2002", 0, 712.5, "", "2001")>
    <InlineData("09/15", "10/15", 0, "", "", 0, 72680 / 62, "2003", "2001")>
    <InlineData("03/01", "03/01", 0, "", "", 0, 1152.0, "", "2001")>
    <InlineData("10/05", "12/01", 0, "", "", 0, 1033.5, "", "2001")>
    <InlineData("11/01", "03/31", 0, "", "", 0, 1107.0, "", "2001")>
    <InlineData("12/01", "11/01", 0, "", "", 0, 530864 / 672, "2003", "2001")>
    <InlineData("06/01", "02/01", 0, "", "", 0, 583798 / 492, "2003", "2001")>
    <InlineData("11/01", "11/01", 0, "", "", 0, 1032.0, "", "2001")>
    Public Sub PlainMeanOverSeasonAndSpan(seasonFrom As String, seasonTo As String, spanType As Integer, yearFrom As String, yearTo As String,
                                          prior As Integer, expected As Double, missing As String, firstYear As String)
        ' day-weighted season means, k = WY - 2001: whole water year 183 + 1000 k; 1 March..30 June 212.5 + 1000 k; 15 September..
        ' 15 October (20840 + 31000 k) / 31; 1 March 152 + 1000 k; 5 October..1 December 33.5 + 1000 k;
        ' 1 November..31 March 107 + 1000 k; 1 December..1 November (97432 + 336000 k) / 336;
        ' 1 June..1 February (168899 + 246000 k) / 246; 1 November 32 + 1000 k. Seasons reaching
        ' past 30 September 2003 leave WY 2003 missing.
        Dim c = Crit(spanType:=spanType, yearFrom:=yearFrom, yearTo:=yearTo, seasonFrom:=seasonFrom, seasonTo:=seasonTo)
        c.PriorCritResultWaterYear = prior
        Dim r = c.Evaluate(ThreeYears(), "")
        Assert.Equal(expected, r.Single.Q, 9)
        Dim dump = c.GetSummaryDataDump
        Assert.Equal(missing, dump.SelectSingleNode("Relationship/@missingwy").Value)
        Assert.Equal(firstYear, dump.SelectSingleNode("Relationship/*[1]/@*[1]").Value)
    End Sub

    <Theory>
    <InlineData(0, "1865", "", 0.375, Double.NaN)>
    <InlineData(1, "", "<LookupValues><LookupValue ID=""1"" Value=""865"" /></LookupValues>", 0.625, Double.NaN)>
    <InlineData(2, "", "<LookupRange min=""865"" max=""1865"" />", 0.625, 0.375)>
    <InlineData(3, "", "<LookupRanges><LookupRange ID=""1"" min=""365"" max=""2365"" /></LookupRanges>", 0.75, 0.25)>
    Public Sub FlowLookups(type As Integer, value As String, body As String, freq As Double, freq2 As Double)
        ' peaks 365, 1365, 2365 exceeded (Weibull) 3/4, 2/4, 1/4 of the years; record ID 1
        Dim c = Crit(exceed:="", lookup:=$"Lookup=""true"" LookupType=""{type}""", lookupBody:=$"<LookupValue>{value}</LookupValue>" & body)
        Dim r = c.Evaluate(ThreeYears(), "")
        Assert.Equal("QPEF", c.AnalysisCode)
        Assert.Equal(freq, r(0).Freq, 9)
        If Not Double.IsNaN(freq2) Then Assert.Equal(freq2, r(1).Freq, 9)
        Assert.Equal(If(Double.IsNaN(freq2), 1, 2), r.Count)
    End Sub

    <Theory>
    <InlineData(0, "286.5", "", 0.375, Double.NaN)>
    <InlineData(2, "", "<LookupRange min=""186.5"" max=""286.5"" />", 0.625, 0.375)>
    Public Sub StageLookups(type As Integer, value As String, body As String, freq As Double, freq2 As Double)
        ' peak stages 100 + Q / 10: 136.5, 236.5, 336.5
        Dim c = Crit(exceed:="", lookup:=$"Lookup=""true"" LookupType=""{type}"" IsFlowLookup=""false""", lookupBody:=$"<LookupValue>{value}</LookupValue>" & body)
        Dim r = c.Evaluate(ThreeYears(100), "")
        Assert.Equal("QPEFPZ", c.AnalysisCode)
        Assert.Equal(freq, r(0).Freq, 9)
        Assert.Equal((r(0).Z - 100) * 10, r(0).Q, 6)
        If Not Double.IsNaN(freq2) Then Assert.Equal(freq2, r(1).Freq, 9)
    End Sub

    <Theory>
    <InlineData(True, "1565", "2", 2002)>
    <InlineData(True, "1965", "1", 2003)>
    <InlineData(False, "256.5", "2", 2002)>
    <InlineData(False, "296.5", "1", 2003)>
    Public Sub LookupTakesRankAndDateOfTheNearerPeak(flow As Boolean, value As String, rank As String, year As Integer)
        ' peaks 365, 1365, 2365 on 30 September, stages 136.5, 236.5, 336.5: ranks 3, 2, 1
        Dim c = Crit(exceed:="", lookup:=$"Lookup=""true"" IsFlowLookup=""{flow.ToString.ToLower}""", lookupBody:=$"<LookupValue>{value}</LookupValue>")
        Dim r = c.Evaluate(ThreeYears(100), "").Single
        Assert.Equal(rank, r.AsXML2("value", True).GetAttribute("rank"))
        Assert.Equal(New Date(year, 9, 30), r.CalendarDate.Date)
    End Sub

    <Theory>
    <InlineData(120, 3)>
    <InlineData(180, 2)>
    Public Sub ReverseLookupValuesTakesTheRankOfTheNearerValue(value As Double, rank As Integer)
        ' 100, 200, 300 are ranked 3, 2, 1 from the largest
        Dim r = 0, freq = 0.0
        modMain.ReverseLookupValues({300.0, 100, 200}, {2, 3, 1}, 3, r, freq, QZData.enuPlotPosns.ppWeibull, 0, value, False)
        Assert.Equal(rank, r)
    End Sub

    <Theory>
    <InlineData(True, 3000, False, 0.0, "01238")>
    <InlineData(True, 100, False, 1.0, "01239")>
    <InlineData(True, 3000, True, 0.0, "0")>
    <InlineData(True, 100, True, 1.0, "100")>
    <InlineData(False, 400, False, 0.0, "01238")>
    <InlineData(False, 10, False, 1.0, "01239")>
    Public Sub LookupOutOfRange(flow As Boolean, value As Double, handle As Boolean, freq As Double, text As String)
        ' peaks 365, 1365, 2365, stages 136.5, 236.5, 336.5: above all never exceeded, below all always
        Dim data = ThreeYears(100)
        Dim c = Crit(exceed:="", lookup:=$"Lookup=""true"" IsFlowLookup=""{flow.ToString.ToLower}"" HandleOutOfRange0Or100=""{handle.ToString.ToLower}""",
                     lookupBody:=$"<LookupValue>{value}</LookupValue>")
        Assert.Equal(freq, c.Evaluate(data, "").Single.Freq)
        Assert.True(data.blnReverseLookupErr)
        Assert.Equal(If(handle, text, DefaultText(text)), data.strReverseLookupErr)
    End Sub

    <Fact>
    Public Sub InRangeLookupAfterAnOutOfRangeOneReportsNoLookupError()
        Dim data = ThreeYears()
        Crit(exceed:="", lookup:="Lookup=""true""", lookupBody:="<LookupValue>3000</LookupValue>").Evaluate(data, "")
        Assert.True(data.blnReverseLookupErr)

        Dim r = Crit(exceed:="", lookup:="Lookup=""true""", lookupBody:="<LookupValue>1865</LookupValue>").Evaluate(data, "")
        Assert.Equal(0.375, r.Single.Freq, 9)
        Assert.Equal((False, "", -901.0), (data.blnReverseLookupErr, data.strReverseLookupErr, data.sngReverseLookupErr))
    End Sub

    <Fact>
    Public Sub ExceedanceTakesStageFromTheRatingCurveInArraysDss()
        ' peak 1765 at 40 % (see ExceedanceFrequencyPlottingPositions); stage 100 + Q / 10
        Dim r = Crit(exceed:="40").Evaluate(ThreeYears(100), "")
        Assert.Equal(276.5, r.Single.Z, 4)
        ' a second record of the same name and dates, with other stages, reads the stored curve back
        r = Crit(exceed:="40").Evaluate(ThreeYears(500, "rec2.txt"), "")
        Assert.Equal(276.5, r.Single.Z, 4)
    End Sub

    <Fact>
    Public Sub RateOfChangeOfStage()
        ' stage 100 + Q / 10 falls 0.5, -0.4, 0.6 from 5 March back: 4 March, Q 3, stage 100.3
        Dim c = Crit(spanType:=2, yearOne:="2002", seasonFrom:="03/01", seasonTo:="03/05", change:=Change("Z", -1, 0.55, 2))
        Dim r = c.Evaluate(MarchWeek(True), "")
        Assert.Equal("QCENPZ", c.AnalysisCode)
        Assert.Equal(100.3, r.Single.Z, 9)
        Assert.Equal(3.0, r.Single.Q, 4)
    End Sub

    <Theory>
    <InlineData(3, "", "", "", 700, "01198")>
    <InlineData(2, "", "", "", 705, "01199")>
    <InlineData(2, "2010", "duration", "", 710, "01201")>
    <InlineData(0, "", "", "abc", 713, "01200")>
    Public Sub EvaluateErrors(spanType As Integer, yearOne As String, query As String, exceed As String, number As Integer, text As String)
        Dim c = Crit(spanType:=spanType, yearOne:=yearOne, duration:=If(query = "", "", DurMeanMax), exceed:=If(exceed = "", Nothing, exceed))
        Assert.Equal(Tuple.Create(number, DefaultText(text)), Raised(c, ThreeYears()))
    End Sub

    <Theory>
    <InlineData(0, "")>
    <InlineData(1, "")>
    <InlineData(2, "max=""1""")>
    <InlineData(3, "")>
    Public Sub LookupWithoutItsValueRaises715(type As Integer, range As String)
        Dim c = Crit(exceed:="", lookup:=$"Lookup=""true"" LookupType=""{type}""", lookupBody:=$"<LookupValue></LookupValue><LookupRange {range} />")
        Assert.Equal(Tuple.Create(715, "n/a"), Raised(c, ThreeYears()))
    End Sub

    <Theory>
    <InlineData(2, False, True, True, "", "01204")>
    <InlineData(2, True, False, True, "", "01205")>
    <InlineData(3, False, False, True, "", "01205")>
    <InlineData(0, False, True, False, "", "01206")>
    <InlineData(1, False, True, Nothing, "", "01207")>
    <InlineData(0, True, False, Nothing, "", "01207")>
    <InlineData(2, True, False, False, "03/01", "01205")>
    <InlineData(2, False, False, False, "03/01", "01205")>
    Public Sub InvalidCombinationsRaise930(spanType As Integer, duration As Boolean, roc As Boolean, isFreq As Boolean?, oneDay As String, text As String)
        Dim c = Crit(spanType:=spanType, yearOne:="2002", yearFrom:="2001", yearTo:="2002", exceed:=If(isFreq.HasValue, "50", Nothing), isFreq:=isFreq.GetValueOrDefault,
                     seasonFrom:=oneDay, seasonTo:=oneDay, duration:=If(duration, DurMeanMax, ""), change:=If(roc, Change("Q", -1, 1, 2), ""))
        c.PriorCritResultWaterYear = 2002
        Assert.Equal(Tuple.Create(930, DefaultText(text)), Raised(c, ThreeYears()))
    End Sub
    <Theory>
    <InlineData(QZData.enuPlotPosns.ppWeibull, "10", "01238")>
    <InlineData(QZData.enuPlotPosns.ppWeibull, "0", "01238")>
    <InlineData(QZData.enuPlotPosns.ppCalifornia, "0", "01238")>
    <InlineData(QZData.enuPlotPosns.ppWeibull, "90", "01239")>
    <InlineData(QZData.enuPlotPosns.ppCalifornia, "30", "01238")>
    <InlineData(QZData.enuPlotPosns.ppMedian, "10", "01238")>
    <InlineData(QZData.enuPlotPosns.ppMedian, "90", "01239")>
    Public Sub ExceedanceBeyondTheRecordRaises7108(pp As QZData.enuPlotPosns, exceed As String, text As String)
        ' 3 peaks: the wanted rank falls outside 1..3
        Dim data = ThreeYears()
        data.SetPlotPostionOptions(pp, QZData.enuPlotPosns.ppWeibull)
        Assert.Equal(Tuple.Create(7108, DefaultText(text)), Raised(Crit(exceed:=exceed), data))
    End Sub
    <Fact>
    Public Sub MedianExceedanceBelowTwoPeaksRaises7108()
        ' WY 2001-2002: 2 peaks; 90 % under the median position is rank 0.53, below rank 1
        Dim data = ThreeYears()
        data.SetPlotPostionOptions(QZData.enuPlotPosns.ppMedian, QZData.enuPlotPosns.ppWeibull)
        Assert.Equal(Tuple.Create(7108, DefaultText("01239")), Raised(Crit(spanType:=1, yearFrom:="2001", yearTo:="2002", exceed:="90"), data))
    End Sub
    <Fact>
    Public Sub MeanLeavesOutAWaterYearWithMissingData()
        ' WY 2001 mean 183; WY 2002 holds a -901 on 1 March 2002
        Dim c = Crit(spanType:=1, yearFrom:="2001", yearTo:="2002")
        Dim r = c.Evaluate(Load(#10/1/2000#, #9/30/2003#, Function(d) If(d = #3/1/2002#, -901, DayOfWY(d) + 1000 * (WY(d) - 2001)), checkMissing:=True), "")
        Assert.Equal(183.0, r.Single.Q, 9)
        Assert.Equal("2002", c.GetSummaryDataDump.SelectSingleNode("Relationship/@missingwy").Value)
    End Sub

    ''' <summary>
    ''' A 366-day duration is a full year: 365 days when the year after the season start is not a
    ''' leap year. Season 1 September to 1 October, windows of 365 days starting 1 September + k
    ''' (k = 0..30); in WY 2002 their means are (766795 + 1000 k) / 365, in WY 2001 (401795 + 1000 k) / 365.
    ''' </summary>
    <Fact>
    Public Sub FullYearDurationEndingWithTheRecord()
        ' 50 % of the time exceeded among 31 windows, Weibull: rank 16, k = 15
        Dim c = Crit(spanType:=2, yearOne:="2002", exceed:="50", isFreq:=False, seasonFrom:="09/01", seasonTo:="10/01", duration:="<Days>366</Days><Type>256</Type>")
        Assert.Equal(781795 / 365, c.Evaluate(ThreeYears(), "").Single.Q, 9)
        ' mean of the window means per year: k = 15; WY 2003 runs past the record; 50 % of two years
        c = Crit(exceed:="50", seasonFrom:="09/01", seasonTo:="10/01", duration:=Dur(366, 4, 4))
        Assert.Equal((416795 + 781795) / 730, c.Evaluate(ThreeYears(name:="rec2.txt"), "").Single.Q, 9)
        Assert.Equal("2003", c.GetSummaryDataDump.SelectSingleNode("Relationship/@missingwy").Value)
    End Sub
    <Fact>
    Public Sub DurationAndChangeOverTheWholeRecord()
        ' 3-day means from 1..29 September rise 1 a day, so no fall over 0.5: each year gives the mean
        ' starting 1 September, 337 and 1337; in WY 2003 the window from 29 September runs past the
        ' record. 50 % exceeded, Weibull: rank 1.5 of 2
        Dim c = Crit(exceed:="50", seasonFrom:="09/01", seasonTo:="09/28", duration:=Dur(3, 4, 2), change:=Change("Q", -1, 0.5, 2))
        Dim r = c.Evaluate(ThreeYears(), "")
        Assert.Equal("QBEFPQ", c.AnalysisCode)
        Assert.Equal(837.0, r.Single.Q, 9)
        Assert.Equal("2003", c.GetSummaryDataDump.SelectSingleNode("Relationship/@missingwy").Value)
    End Sub
    <Theory>
    <InlineData("02/01", 29, 1137.5)>
    <InlineData("10/01", 366, 1183.0)>
    <InlineData("04/01", 366, 613795 / 365)>
    Public Sub OneDaySeasonDurationFitsTheMonthOrYear(day As String, days As Integer, expected As Double)
        ' 29 days from 1 February is February itself: 28 days in 2002, flows 1124..1151; 366 days
        ' from 1 October 2001 is WY 2002, 365 days, flows 1001..1365; from 1 April 2002 365 days,
        ' flows 1183..1365 and 2001..2182
        Dim c = Crit(spanType:=2, yearOne:="2002", seasonFrom:=day, seasonTo:=day, duration:=Dur(days, 4, 2))
        Assert.Equal(expected, c.Evaluate(ThreeYears(), "").Single.Q, 9)
        ' the same as a duration curve of the one year
        c = Crit(spanType:=1, yearFrom:="2002", yearTo:="2002", exceed:="50", isFreq:=False, seasonFrom:=day, seasonTo:=day, duration:=$"<Days>{days}</Days><Type>256</Type>")
        Assert.Equal(expected, c.Evaluate(ThreeYears(name:="rec2.txt"), "").Single.Q, 9)
    End Sub
    <Theory>
    <InlineData(2, "dur", "", Nothing, 710, "01201")>
    <InlineData(2, "", "roc", Nothing, 710, "01201")>
    <InlineData(2, "dur", "roc", Nothing, 710, "01201")>
    <InlineData(1, "", "", "50", 5, "01232")>
    Public Sub NoSeasonOnRecordFindsNothing(spanType As Integer, dur As String, roc As String, exceed As String, number As Integer, text As String)
        ' water year 2010, or 2010 to 2012, lies after the record; the array dump is on
        Dim c = Crit(spanType:=spanType, yearOne:="2010", yearFrom:="2010", yearTo:="2012", exceed:=exceed, seasonFrom:="03/01", seasonTo:="03/05",
                     duration:=If(dur = "", "", DurMeanMax), change:=If(roc = "", "", Change("Q", -1, 0.5, 2)))
        Assert.Equal(Tuple.Create(number, DefaultText(text)), Raised(c, ThreeYears()))
    End Sub
    <Theory>
    <InlineData("", "", 152.0)>
    <InlineData("dur", "", 153.0)>
    <InlineData("", "roc", 151.0)>
    <InlineData("dur", "roc", 152.0)>
    Public Sub SeasonEndingOnItsStartDayInANonLeapYearIsLeftOut(dur As String, roc As String, expected As Double)
        ' flow = day of the water year, WY 2003 to 2005; 28 to 29 February is one day in 2003 and 2005,
        ' so only 2004 counts (-50 % asks for the mean over the years): peak 152 (29 February), largest
        ' 3-day mean 153, no fall over 0.5 from 28 February (151), or the 3-day mean starting 28 February (152)
        Dim c = Crit(exceed:="-50", seasonFrom:="02/28", seasonTo:="02/29", duration:=If(dur = "", "", DurMeanMax),
                     change:=If(roc = "", "", Change("Q", -1, 0.5, 2)))
        Assert.Equal(expected, c.Evaluate(Load(#10/1/2002#, #9/30/2005#, Function(d) DayOfWY(d)), "").Single.Q, 9)
    End Sub
    <Fact>
    Public Sub DurationAndChangeLeavesOutAYearMissingTheSeasonsFirstDay()
        ' 3-day means from 1..6 March rise 1 a day, so no rise over 1.8: each year gives the mean
        ' starting 1 March, 153 + 1000 k; 1 March 2002 is missing, so WY 2002 is left out of the mean
        Dim c = Crit(exceed:="-50", seasonFrom:="03/01", seasonTo:="03/05", duration:=DurMeanMax, change:=Change("Q", 1, 1.8, 2))
        Dim r = c.Evaluate(Load(#10/1/2000#, #9/30/2003#, Function(d) If(d = #3/1/2002#, -901, DayOfWY(d) + 1000 * (WY(d) - 2001)), checkMissing:=True), "")
        Assert.Equal(1153.0, r.Single.Q, 9)
        Assert.Equal("2002", c.GetSummaryDataDump.SelectSingleNode("Relationship/@missingwy").Value)
    End Sub
    <Fact>
    Public Sub PlainDaysKeepEachDailyValue()
        ' every day of WY 2001 to 2003, flow = day of the water year + 1000 per year after 2001
        Dim data = ThreeYears(dump:=False)
        data.ClearBounds()
        Dim r = data.QueryPlainDays(True)
        Assert.Equal(3 * 365, r.Length)
        Assert.Equal({1.0, 2, 3, 4}, r.Take(4).Select(Function(q) q.Q))
    End Sub
    <Fact>
    Public Sub PlainDaysOfAOneDaySeasonWithTheArrayDump()
        ' 1 March of each water year: 152 + 1000 k
        Dim data = ThreeYears()
        data.ClearBounds()
        Dim day As New MonthDay
        day.SetMonthDay("03/01")
        data.SetSeasonBounds(day, day.Clone)
        Assert.Equal({152.0, 1152, 2152}, data.QueryPlainDays(True).Select(Function(q) q.Q))
    End Sub
    <Theory>
    <InlineData(False, "01239")>
    <InlineData(True, "62.5")>
    Public Sub RangeLookupPartlyOutOfRange(handle As Boolean, text As String)
        ' 100 lies below every peak (100 %), 1865 is exceeded 37.5 % of the years: spread 62.5
        Dim data = ThreeYears()
        Dim c = Crit(exceed:="", lookup:=$"Lookup=""true"" LookupType=""2"" HandleOutOfRange0Or100=""{handle.ToString.ToLower}""",
                     lookupBody:="<LookupRange min=""100"" max=""1865"" />")
        Dim r = c.Evaluate(data, "")
        Assert.Equal({1.0, 0.375}, r.Select(Function(q) q.Freq))
        Assert.Equal(62.5, data.sngReverseLookupErr, 9)
        Assert.Equal(If(handle, text, DefaultText(text)), data.strReverseLookupErr)
    End Sub
    <Theory>
    <InlineData("40", 1.2, 100.12)>
    <InlineData("-50", 1.0, 100.1)>
    Public Sub StageChangeOverTheWholeRecord(exceed As String, q As Double, z As Double)
        ' per year, stage 100 + Q / 10 from 1..5 March: 100, 100.3 (see RateOfChangeOfStage), 100;
        ' 40 %, Weibull: rank 2.4; or the mean. Flow comes back through the rating curve.
        Dim c = Crit(exceed:=exceed, seasonFrom:="03/01", seasonTo:="03/05", change:=Change("Z", -1, 0.55, 2))
        Dim r = c.Evaluate(MarchWeek(True), "")
        Assert.Equal("QCEFPZ", c.AnalysisCode)
        Assert.Equal(z, r.Single.Z, 6)
        Assert.Equal(q, r.Single.Q, 4)
    End Sub
End Class
