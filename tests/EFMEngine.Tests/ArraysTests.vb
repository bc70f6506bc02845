Imports System.Globalization
Imports HecLib

''' <summary>
''' Arrays output of an evaluation: the XML arrays report (Arrays\RUN1_name.xml) and the DSS records
''' (Arrays\Arrays.dss) that clsDom2Dss writes for each analysis code, read back through the stand-in's
''' catalogue and values. The record holds three water years (Oct 2000 to Sep 2003) of daily flow
''' 100 * (water year - 2000) + day of month, so the season 4/1 to 4/5 of water year 2002 holds
''' 201, 202, 203, 204, 205 (and 4/6 holds 206).
''' </summary>
Public Class ArraysTests
    Inherits EngineTest

    ''' <summary>
    ''' Invariant culture keeps the flow file's dates and numbers and the flow-duration value in the
    ''' criterion XML readable in the same form on any machine culture.
    ''' </summary>
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' LoadRecord resets this to Nothing and passes it to Populate; every CloseArrayDump call below
    ''' takes it, so each test must call LoadRecord before it runs a criterion.
    ''' </summary>
    Private Dom2Dss As clsDom2Dss

    <Fact>
    Public Sub PlainFrequencyRunWritesTheReportAndTheRecords()
        Dim qz = LoadRecord()
        ' afBoth asks CloseArrayDump for both outputs, so the asserts below read the XML report
        ' and the DSS records of the same run.
        RunArrays(qz, MakeCriterion("PEAK", dur:=False, roc:=False, exceed:="50"), QZData.enuArraysFormat.afBoth)

        ' Peaks 105, 205, 305; Weibull positions 1/4, 2/4, 3/4, so 50 % is the 2002 peak.
        Dim crit = CriterionElement("PEAK")
        Dim result = DirectCast(crit.SelectSingleNode("result"), XmlElement)
        Assert.Equal("205", result.SelectSingleNode("q").InnerText)
        ' RunArrays sets EcoValue to 12.3456 between CloseArrayDump and PostArrayDump; the report
        ' shows it as 12.3 in ecovalue and unrounded in summation_total.
        Assert.Equal("12.3", result.GetAttribute("ecovalue"))
        Assert.Equal("12.3456", result.GetAttribute("summation_total"))
        ' The rank filter keeps the ranked rows; they come highest flow first, matching the
        ' exceedance positions 1/4, 2/4, 3/4.
        Assert.Equal({"305", "205", "105"}, Texts(crit, "freqanalysis/value[@rank!='']/q"))
        ' The 2002 season 4/1 to 4/5 holds 100 * (2002 - 2000) + day, that is 201 to 205.
        Assert.Equal({"201", "202", "203", "204", "205"}, Texts(crit, "season[@wy='2002']/value"))
        Assert.Equal({"105", "205", "305"}, Texts(crit, "annual/value"))

        ' Pathnames are expected in the order the catalogue lists them.
        Assert.Equal({"/RUN1/PEAK/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", "/RUN1/PEAK/FLOW//1DAY/T2 - SEASONAL RESULTS/",
                      "/RUN1/PEAK/FREQ-FLOW///X2 - STATISTICAL RESULT/", "/RUN1/PEAK/FREQ-FLOW/2001-2003//X1 - FREQUENCY CURVE/"}, Records("PEAK"))
        ' Reading from 3/31 for seven days covers one day on each side of the season; those two
        ' days hold -901, the missing value.
        Assert.Equal(D(-901, 201, 202, 203, 204, 205, -901), Days("/RUN1/PEAK/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", #3/31/2002#, 7))
        ' The season's peak sits on its last day, 4/5; the days around it are missing.
        Assert.Equal(D(-901, 205, -901), Days("/RUN1/PEAK/FLOW//1DAY/T2 - SEASONAL RESULTS/", #4/4/2002#, 3))
        ' Paired gives the three exceedance positions first, then the flows at them from highest
        ' to lowest.
        Assert.Equal(D(0.25, 0.5, 0.75, 305, 205, 105), Paired("/RUN1/PEAK/FREQ-FLOW/2001-2003//X1 - FREQUENCY CURVE/"))
        ' The statistical result is one pair: exceedance 0.5 with flow 205.
        Assert.Equal(D(0.5, 205), Paired("/RUN1/PEAK/FREQ-FLOW///X2 - STATISTICAL RESULT/"))
    End Sub

    <Fact>
    Public Sub RangeLookupReplacesTheStatisticalResultOfAnEarlierRunByRangeAndStatisticalResult()
        ' A plain first run leaves the statistical result at X2, which the range run below must
        ' displace.
        RunArrays(LoadRecord(), MakeCriterion("PEAK", dur:=False, roc:=False, exceed:="50"), QZData.enuArraysFormat.afDSS)
        Assert.Contains("/RUN1/PEAK/FREQ-FLOW///X2 - STATISTICAL RESULT/", Records("PEAK"))

        ' Flows 150 and 250 lie at 0.5 + 55/100 * 0.25 = 0.6375 and 0.25 + 55/100 * 0.25 = 0.3875.
        RunArrays(LoadRecord(), MakeCriterion("PEAK", dur:=False, roc:=False, exceed:="50", range:="min=""150"" max=""250"""), QZData.enuArraysFormat.afDSS)
        ' With a range the X2 slot holds RANGE and the statistical result moves to X3; the earlier
        ' X2 STATISTICAL RESULT is no longer catalogued.
        Assert.Equal({"/RUN1/PEAK/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", "/RUN1/PEAK/FLOW//1DAY/T2 - SEASONAL RESULTS/",
                      "/RUN1/PEAK/FREQ-FLOW///X2 - RANGE/", "/RUN1/PEAK/FREQ-FLOW///X3 - STATISTICAL RESULT/",
                      "/RUN1/PEAK/FREQ-FLOW/2001-2003//X1 - FREQUENCY CURVE/"}, Records("PEAK"))
        ' Ordinates ascend, so 250 (at 0.3875) comes before 150 (at 0.6375).
        Assert.Equal(D(0.3875, 0.6375, 250, 150), Paired("/RUN1/PEAK/FREQ-FLOW///X2 - RANGE/"))
        Assert.Equal(D(0.25, 0), Paired("/RUN1/PEAK/FREQ-FLOW///X3 - STATISTICAL RESULT/"))

        ' Running the plain criterion again brings back the first run's four records and drops
        ' RANGE and X3, so each run replaces the criterion's earlier records.
        RunArrays(LoadRecord(), MakeCriterion("PEAK", dur:=False, roc:=False, exceed:="50"), QZData.enuArraysFormat.afDSS)
        Assert.Equal({"/RUN1/PEAK/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", "/RUN1/PEAK/FLOW//1DAY/T2 - SEASONAL RESULTS/",
                      "/RUN1/PEAK/FREQ-FLOW///X2 - STATISTICAL RESULT/", "/RUN1/PEAK/FREQ-FLOW/2001-2003//X1 - FREQUENCY CURVE/"}, Records("PEAK"))
    End Sub

    ''' <summary>
    ''' Each case checks that both bounds appear exactly once among the three peaks: min 130, max
    ''' 230 gives 305 230 205 130 105, and max 400, above every peak, comes first.
    ''' </summary>
    <Theory>
    <InlineData("min=""180"" max=""400""", "400 305 205 180 105")>
    <InlineData("min=""130"" max=""230""", "305 230 205 130 105")>
    <InlineData("min=""130"" max=""280""", "305 280 205 130 105")>
    Public Sub RangeLookupRowsSitAmongThePeaksOnce(range As String, rows As String)
        ' Peaks 105, 205, 305; each bound's row goes in front of the first peak it reaches, 400 above them all.
        RunArrays(LoadRecord(), MakeCriterion("PEAK", dur:=False, roc:=False, exceed:="50", range:=range), QZData.enuArraysFormat.afXML)
        ' The q elements are read without a rank filter, so bound rows and peak rows come out
        ' together.
        Assert.Equal(rows, String.Join(" ", Texts(CriterionElement("PEAK"), "freqanalysis/value/q")))
    End Sub

    <Fact>
    Public Sub DurationRunWritesTrialsAndTheDurationCurveToDssAlone()
        Dim qz = LoadRecord()
        ' Average low over 2 days, 50 % duration: 15 trials (forward 2-day means), 8th of 16 positions.
        RunArrays(qz, MakeCriterion("AVG", dur:=True, roc:=False, exceed:="50", isFrequency:=False, durType:=256), QZData.enuArraysFormat.afDSS)

        ' afDSS writes only records, so the run leaves no XML report for the criterion.
        Assert.False(File.Exists(Path.Combine(WorkFolder, "Arrays", "RUN1_AVG.xml")))
        ' A duration run names the curve DUR-FLOW and DURATION CURVE, and its trials T2 - MEANS.
        Assert.Equal({"/RUN1/AVG/DUR-FLOW///X2 - STATISTICAL RESULT/", "/RUN1/AVG/DUR-FLOW/2001-2003//X1 - DURATION CURVE/",
                      "/RUN1/AVG/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", "/RUN1/AVG/FLOW//1DAY/T2 - MEANS/"}, Records("AVG"))
        ' The extracts run to 4/6, one day past the season, because the 2-day window starting 4/5
        ' needs 4/6.
        Assert.Equal(D(201, 202, 203, 204, 205, 206), Days("/RUN1/AVG/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", #4/1/2002#, 6))
        ' Each day's trial is the mean of it and the next day: (201 + 202) / 2 = 201.5 on 4/1, up
        ' to (205 + 206) / 2 = 205.5 on 4/5; 4/6 starts no window.
        Assert.Equal(D(201.5, 202.5, 203.5, 204.5, 205.5, -901), Days("/RUN1/AVG/FLOW//1DAY/T2 - MEANS/", #4/1/2002#, 6))
        Dim curve = Paired("/RUN1/AVG/DUR-FLOW/2001-2003//X1 - DURATION CURVE/")
        ' 15 trials give 15 ordinates followed by 15 flows.
        Assert.Equal(30, curve.Length)
        ' Ordinates are i / 16; the first, 1/16, pairs with curve(15), the highest trial 305.5.
        Assert.Equal({1 / 16, 305.5}, {curve(0), curve(15)})
        Assert.Equal({15 / 16, 101.5}, {curve(14), curve(29)})
        ' Trials from highest: 305.5 to 301.5, then 205.5, 204.5, 203.5, so the 8th, at 8/16 =
        ' 0.5, is 203.5.
        Assert.Equal(D(0.5, 203.5), Paired("/RUN1/AVG/DUR-FLOW///X2 - STATISTICAL RESULT/"))
    End Sub

    <Fact>
    Public Sub SustainedDurationTrialsAreNamedByTheirStatistic()
        Dim qz = LoadRecord()
        ' Sustained high: each trial is the minimum of its 2-day window (calctype 0), the result their maximum.
        RunArrays(qz, MakeCriterion("SUST", dur:=True, roc:=False, exceed:="", durType:=259, year:="2002"), QZData.enuArraysFormat.afDSS)

        ' durType 259 names the trials MINIMUMS; a single water year and no exceedance leave no
        ' FREQ records.
        Assert.Equal({"/RUN1/SUST/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", "/RUN1/SUST/FLOW//1DAY/T2 - MINIMUMS/",
                      "/RUN1/SUST/FLOW//1DAY/T3 - SEASONAL RESULTS/"}, Records("SUST"))
        ' Each trial is the smaller day of its window: min(201, 202) = 201 on 4/1, up to min(205,
        ' 206) = 205.
        Assert.Equal(D(201, 202, 203, 204, 205), Days("/RUN1/SUST/FLOW//1DAY/T2 - MINIMUMS/", #4/1/2002#, 5))
        ' The result is the largest trial, 205, set on the season's last day.
        Assert.Equal(D(-901, 205, -901), Days("/RUN1/SUST/FLOW//1DAY/T3 - SEASONAL RESULTS/", #4/4/2002#, 3))
    End Sub

    ''' <summary>
    ''' All four combinations of duration and rate of change must report annual values under 2001 to
    ''' 2003 only.
    ''' </summary>
    <Theory>
    <InlineData(False, False)>
    <InlineData(True, False)>
    <InlineData(False, True)>
    <InlineData(True, True)>
    Public Sub AnnualValuesOfARangeStartingBeforeTheRecordCarryTheirOwnWaterYears(dur As Boolean, roc As Boolean)
        ' Water years 2000 to 2003: the 2000 season lies before the record, so 2001 to 2003 are calculated.
        RunArrays(LoadRecord(), MakeCriterion("WY", dur, roc, exceed:="50", durType:=256, yearFrom:="2000", yearTo:="2003"), QZData.enuArraysFormat.afXML)
        Assert.Equal({"2001", "2002", "2003"}, Texts(CriterionElement("WY"), "annual/value/@wy"))
    End Sub

    <Fact>
    Public Sub RateOfChangeRunWritesExtractsDifferencesAndResults()
        Dim qz = LoadRecord()
        RunArrays(qz, MakeCriterion("RISE", dur:=False, roc:=True, exceed:="", year:="2002"), QZData.enuArraysFormat.afBoth)

        Dim crit = CriterionElement("RISE")
        ' calctype 1 comes from the RateOfChange Type that MakeCriterion writes.
        Assert.Equal("1", DirectCast(crit.SelectSingleNode("options"), XmlElement).GetAttribute("calctype"))
        Assert.Equal({"-1"}, Texts(crit, "season/delta"))
        Assert.Equal({"/RUN1/RISE/FLOW-DIF//1DAY/T2 - DIFFERENCE/", "/RUN1/RISE/FLOW//1DAY/T1 - SEASONAL EXTRACTS/",
                      "/RUN1/RISE/FLOW//1DAY/T3 - SEASONAL RESULTS/"}, Records("RISE"))
        ' Eight days from 3/31 show extracts 201 to 206 on 4/1 to 4/6, one day past the season,
        ' with missing values on each side.
        Assert.Equal(D(-901, 201, 202, 203, 204, 205, 206, -901), Days("/RUN1/RISE/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", #3/31/2002#, 8))
        ' The difference record holds -1 on 4/5 only, the same value as the season's delta
        ' element.
        Assert.Equal(D(-901, -1, -901), Days("/RUN1/RISE/FLOW-DIF//1DAY/T2 - DIFFERENCE/", #4/4/2002#, 3))
        Assert.Equal(D(-901, 0, -901), Days("/RUN1/RISE/FLOW//1DAY/T3 - SEASONAL RESULTS/", #4/4/2002#, 3))
    End Sub

    <Fact>
    Public Sub RerunOfAFrequencyRateOfChangePurgesTheEarlierDifferences()
        Dim qz = LoadRecord()
        RunArrays(qz, MakeCriterion("RISE", dur:=False, roc:=True, exceed:="50"), QZData.enuArraysFormat.afDSS)
        ' A run over all water years writes a difference on 4/5 of each of 2001, 2002 and 2003.
        Assert.Equal(D(-1, -1, -1), {#4/5/2001#, #4/5/2002#, #4/5/2003#}.Select(Function(day) Days("/RUN1/RISE/FLOW-DIF//1DAY/T2 - DIFFERENCE/", day, 1)(0)))

        ' A later run of the same criterion over water years 2002 to 2003 only.
        qz = LoadRecord()
        ' A fresh LoadRecord before the narrower rerun gives a new clsDom2Dss for it.
        RunArrays(qz, MakeCriterion("RISE", dur:=False, roc:=True, exceed:="50", yearFrom:="2002", yearTo:="2003"), QZData.enuArraysFormat.afDSS)
        Assert.Equal({"/RUN1/RISE/FLOW-DIF//1DAY/T2 - DIFFERENCE/", "/RUN1/RISE/FLOW//1DAY/T1 - SEASONAL EXTRACTS/",
                      "/RUN1/RISE/FLOW//1DAY/T3 - SEASONAL RESULTS/", "/RUN1/RISE/FREQ-FLOW///X2 - STATISTICAL RESULT/",
                      "/RUN1/RISE/FREQ-FLOW/2002-2003//X1 - FREQUENCY CURVE/"}, Records("RISE"))
        ' 2001's difference now reads missing, so the rerun removed the values the earlier run
        ' wrote rather than keeping them beside its own.
        Assert.Equal(D(-901, -1, -1), {#4/5/2001#, #4/5/2002#, #4/5/2003#}.Select(Function(day) Days("/RUN1/RISE/FLOW-DIF//1DAY/T2 - DIFFERENCE/", day, 1)(0)))
        ' The 2001 extract is purged in the same way.
        Assert.Equal(-901.0, Days("/RUN1/RISE/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", #4/1/2001#, 1)(0))
    End Sub

    <Fact>
    Public Sub DurationAndChangeRunGoesToArraysAndToTheOutputDss()
        Dim outputDss = Path.Combine(WorkFolder, "out.dss")
        ' The output DSS path goes both to Populate through LoadRecord and to CloseArrayDump
        ' through RunArrays.
        Dim qz = LoadRecord(outputDss)
        RunArrays(qz, MakeCriterion("BOTH", dur:=True, roc:=True, exceed:="50", durType:=256, rocDays:=1), QZData.enuArraysFormat.afBoth, outputDss)

        Dim expected = {"/RUN1/BOTH/FLOW-DIF//1DAY/T3 - DIFFERENCE/", "/RUN1/BOTH/FLOW//1DAY/T1 - SEASONAL EXTRACTS/",
                        "/RUN1/BOTH/FLOW//1DAY/T2 - MEDIANS/", "/RUN1/BOTH/FLOW//1DAY/T4 - SEASONAL RESULTS/",
                        "/RUN1/BOTH/FREQ-FLOW///X2 - STATISTICAL RESULT/", "/RUN1/BOTH/FREQ-FLOW/2001-2003//X1 - FREQUENCY CURVE/"}
        ' The Arrays file and the output DSS file must catalogue the same six pathnames.
        Assert.Equal(expected, Records("BOTH"))
        Assert.Equal(expected, Records("BOTH", outputDss))
        ' Trials are 2-day means; options calctype is the rise type (1), so they are named MEDIANS.
        ' Each season keeps its first trial (mean of 4/1 and 4/2); 50 % of 101.5, 201.5, 301.5 is 201.5.
        Assert.Equal(D(-901, 201.5, -901), Days("/RUN1/BOTH/FLOW//1DAY/T4 - SEASONAL RESULTS/", #3/31/2002#, 3, outputDss))
        Assert.Equal(D(0.25, 0.5, 0.75, 301.5, 201.5, 101.5), Paired("/RUN1/BOTH/FREQ-FLOW/2001-2003//X1 - FREQUENCY CURVE/", outputDss))
        ' Read from Arrays.dss, while the curve above is read from the output file, showing both
        ' hold the result.
        Assert.Equal(D(0.5, 201.5), Paired("/RUN1/BOTH/FREQ-FLOW///X2 - STATISTICAL RESULT/"))
    End Sub

    <Fact>
    Public Sub XmlFormatWritesTheReportAndNoRecords()
        Dim qz = LoadRecord()
        ' An empty exceed writes ExceedanceFreqPct Checked="false", so the result is a seasonal
        ' statistic, not a frequency value.
        RunArrays(qz, MakeCriterion("MEAN", dur:=False, roc:=False, exceed:=""), QZData.enuArraysFormat.afXML)

        ' Mean of the 15 season days: (103 + 203 + 303) / 3.
        Dim result = DirectCast(CriterionElement("MEAN").SelectSingleNode("result"), XmlElement)
        ' (103 + 203 + 303) / 3 = 203.
        Assert.Equal("203", result.SelectSingleNode("q").InnerText)
        Assert.Equal("12.3", result.GetAttribute("ecovalue"))
        ' With afXML no pathname under /RUN1/MEAN/ is catalogued in Arrays.dss.
        Assert.Empty(Records("MEAN"))
    End Sub

    <Fact>
    Public Sub DisabledOutputSelectionsAreLeftOut()
        Dim selections As New OutputSelections With {.Enabled = True}
        ' Turning off seasonal extracts drops T1, and turning off exceedance curves drops X1, as
        ' the assert below shows.
        selections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalExtract).Enabled = False
        selections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled = False
        Dim qz = LoadRecord(selections:=selections)
        RunArrays(qz, MakeCriterion("PEAK", dur:=False, roc:=False, exceed:="50"), QZData.enuArraysFormat.afDSS)

        Assert.Equal({"/RUN1/PEAK/FLOW//1DAY/T2 - SEASONAL RESULTS/", "/RUN1/PEAK/FREQ-FLOW///X2 - STATISTICAL RESULT/"}, Records("PEAK"))
    End Sub

    <Fact>
    Public Sub FlowDurationOptionWritesOrderedTrialsPositionsAndTheDurationOfTheLookupFlow()
        Dim qz = LoadRecord()
        ' Lookup flow 203.5 at 50 %: only in 2002 do the trials (201.5 .. 205.5) span it, at position 3/6.
        Dim crit = MakeCriterion("FDO", dur:=True, roc:=False, exceed:="50", isFrequency:=False, durType:=256, flowDuration:=50)
        ' The steps of RunArrays are done by hand so that GetDurationOptionResult can be read
        ' between Evaluate and CloseArrayDump.
        qz.StartArrayDump(False, WorkFolder, crit.CriterionName, "")
        crit.Evaluate(qz, "")
        Assert.Equal("0.5", qz.GetDurationOptionResult(New ModelData))
        qz.CloseArrayDump(WorkFolder, crit.AnalysisCode, QZData.enuArraysFormat.afDSS, "", Dom2Dss)

        Assert.Equal({"/RUN1/FDO/FLOW//1DAY/T1 - SEASONAL EXTRACTS/", "/RUN1/FDO/FLOW//1DAY/T2 - MEANS/", "/RUN1/FDO/FLOW//1DAY/T3 - ORDERED/",
                      "/RUN1/FDO/FLOW//1DAY/T4 - PLOTTING POSITION/", "/RUN1/FDO/FLOW//1DAY/T5 - SEASONAL RESULTS/",
                      "/RUN1/FDO/FREQ-FLOW-DUR///X2 - STATISTICAL RESULT/", "/RUN1/FDO/FREQ-FLOW-DUR/2001-2003//X1 - FREQUENCY CURVE/"}, Records("FDO"))
        ' The ORDERED record holds the 2002 trials sorted from highest to lowest.
        Assert.Equal(D(205.5, 204.5, 203.5, 202.5, 201.5), Days("/RUN1/FDO/FLOW//1DAY/T3 - ORDERED/", #4/1/2002#, 5))
        ' Positions are i / 6 for five trials; rounding to six places lets the repeating decimals
        ' compare.
        Assert.Equal(D(0.166667, 0.333333, 0.5, 0.666667, 0.833333), Days("/RUN1/FDO/FLOW//1DAY/T4 - PLOTTING POSITION/", #4/1/2002#, 5).Select(Function(v) Math.Round(v, 6)))
        ' Only 2002's day 4/1 holds the result 0.5; 2001 and 2003 read missing.
        Assert.Equal(D(-901, 0.5, -901), {#4/1/2001#, #4/1/2002#, #4/1/2003#}.Select(Function(day) Days("/RUN1/FDO/FLOW//1DAY/T5 - SEASONAL RESULTS/", day, 1)(0)))
        Assert.Equal(D(0.5, 0.5), Paired("/RUN1/FDO/FREQ-FLOW-DUR///X2 - STATISTICAL RESULT/"))
    End Sub

    ' ---- The calling program's steps ----

    ''' <summary>
    ''' The daily flow record from a date,flow text file, set up as a project file's FileLocations sets
    ''' it up, and loaded; Populate leaves the clsDom2Dss that CloseArrayDump takes.
    ''' </summary>
    Private Function LoadRecord(Optional outputDss As String = "", Optional selections As OutputSelections = Nothing) As QZData
        Dim dataFile = Path.Combine(WorkFolder, "flow.txt")
        ' Each test has its own work folder, but runs within one test reuse the file written on
        ' the first call.
        If Not File.Exists(dataFile) Then ' (a later run reads the same file)
            Using w As New StreamWriter(dataFile)
                Dim d = #10/1/2000#
                Do While d <= #9/30/2003#
                    ' The water year starts in October: 10/3/2001 is water year 2002 and holds
                    ' 203, and 4/5/2002 holds 205.
                    w.WriteLine(d.ToString("M/d/yyyy", Inv) & "," & (100 * (If(d.Month >= 10, d.Year + 1, d.Year) - 2000) + d.Day).ToString(Inv))
                    d = d.AddDays(1)
                Loop
            End Using
        End If
        Dim doc As New XmlDocument
        ' DSSinfo covers exactly the span written above, 10/1/2000 to 9/30/2003.
        doc.LoadXml("<FileLocations active=""true"" reference=""false"" ID=""1""><Identifier>RUN1</Identifier><TimeSeriesRecordFile>" &
                    dataFile & "</TimeSeriesRecordFile><DSSinfo starting=""10/1/2000"" ending=""9/30/2003""/></FileLocations>")
        Dom2Dss = Nothing
        Dim qz As New QZData
        qz.ReadSpecsFrom(doc.DocumentElement)
        ' When no selections are given, a new OutputSelections is passed.
        qz.OutputSelections(If(selections, New OutputSelections))
        qz.ProjectName = "arrays"
        qz.Populate(WorkFolder, outputDss, Dom2Dss)
        Return qz
    End Function

    ''' <summary>A criterion element as a project file holds it; season 4/1 to 4/5, 2-day duration, 2-day rise of 0.5.</summary>
    Private Shared Function MakeCriterion(name As String, dur As Boolean, roc As Boolean, exceed As String, Optional isFrequency As Boolean = True,
                                          Optional durType As Integer = -1, Optional year As String = "", Optional yearFrom As String = "",
                                          Optional yearTo As String = "", Optional flowDuration As Double = -901, Optional rocDays As Integer = 2,
                                          Optional range As String = "") As Criterion
        ' A single year wins over a range: Type 2 for one year, 1 for a range, 0 for all years.
        Dim specType = If(year <> "", 2, If(yearFrom <> "", 1, 0))
        ' The default -901 means no flow-duration option; any other value switches it on.
        Dim fdo = (flowDuration <> -901).ToString.ToLower
        ' Lookup is on for a flow-duration option or a range; LookupType below is 2 with a range
        ' and 0 otherwise.
        Dim lookup = (flowDuration <> -901 OrElse range <> "").ToString.ToLower
        Dim doc As New XmlDocument
        ' Booleans are lowered because Boolean.ToString gives "True" and "False"; LookupValue
        ' 203.5 is the lookup flow the flow-duration test relies on.
        doc.LoadXml($"<Criterion ID=""1"" Name=""{name}"" active=""true""><Description/><StatisticalQueries>" &
            "<Seasonal Checked=""true""><From>04/01</From><To>04/05</To></Seasonal>" &
            $"<DurationOfInundation Checked=""{dur.ToString.ToLower}""><Days>2</Days><Type>{durType}</Type></DurationOfInundation>" &
            $"<RateOfChange Checked=""{roc.ToString.ToLower}""><Param>Q</Param><Type>1</Type><Value>0.5</Value><Days>{rocDays}</Days></RateOfChange>" &
            $"<TimeSeriesSpecs Type=""{specType}"" Lookup=""{lookup}"" LookupType=""{If(range = "", 0, 2)}"" IsFlowLookup=""true"" IsFlowDurationOption=""{fdo}"">" &
            $"<WaterYearRange><WaterYearFrom>{yearFrom}</WaterYearFrom><WaterYearTo>{yearTo}</WaterYearTo></WaterYearRange><WaterYearIndividual>{year}</WaterYearIndividual>" &
            $"<ExceedanceFreqPct Checked=""{(exceed <> "").ToString.ToLower}"" IsFrequency=""{isFrequency.ToString.ToLower}"">{exceed}</ExceedanceFreqPct>" &
            $"<PriorCritID>-1</PriorCritID><LookupValue>203.5</LookupValue><LookupRange {range}/><FlowDurationOptionValue>{flowDuration.ToString(Inv)}</FlowDurationOptionValue>" &
            "</TimeSeriesSpecs></StatisticalQueries><Options><EcoHealthOption>-1</EcoHealthOption><HypoCurve/><Confidence>1</Confidence>" &
            "<HypoCurves/><IndexesSelected/><EcoValueSummation/></Options></Criterion>")
        Dim crit As New Criterion
        crit.SetFromXML(doc.DocumentElement)
        Return crit
    End Function

    ''' <summary>What the calling program does around Criterion.Evaluate for one criterion and record.</summary>
    Private Sub RunArrays(qz As QZData, crit As Criterion, format As QZData.enuArraysFormat, Optional outputDss As String = "")
        ' StartArrayDump must come before Evaluate so the evaluation's arrays are collected, and
        ' CloseArrayDump writes them in the chosen format.
        qz.StartArrayDump(False, WorkFolder, crit.CriterionName, "")
        crit.Evaluate(qz, "")
        qz.CloseArrayDump(WorkFolder, crit.AnalysisCode, format, outputDss, Dom2Dss)
        ' EcoValue is set before PostArrayDump, which finishes the report under the criterion
        ' name.
        qz.EcoValue = 12.3456
        qz.PostArrayDump(WorkFolder, crit.CriterionName)
    End Sub

    ' ---- Reading the output back ----

    Private Function CriterionElement(name As String) As XmlElement
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(WorkFolder, "Arrays", "RUN1_" & name & ".xml"))
        ' The criterion element is chosen by name and by the record identifier RUN1 set in
        ' LoadRecord.
        Return DirectCast(doc.DocumentElement.SelectSingleNode("criterion[@name='" & name & "'][@qzdata='RUN1']"), XmlElement)
    End Function

    ''' <summary>
    ''' Integer literals passed here widen to Double, so the expected arrays compare element by
    ''' element with the Double arrays read back.
    ''' </summary>
    Private Shared Function D(ParamArray values As Double()) As Double()
        Return values
    End Function

    Private Shared Function Texts(elt As XmlElement, xpath As String) As String()
        ' Text is trimmed before comparison.
        Return elt.SelectNodes(xpath).Cast(Of XmlNode).Select(Function(n) n.InnerText.Trim).ToArray
    End Function

    Private Function OpenDss(dssFile As String) As HecDssFile
        Dim dss As New HecDssFile
        ' Nothing selects Arrays\Arrays.dss; any open status other than 0 fails the test.
        Assert.Equal(0, dss.ZOPEN(If(dssFile, Path.Combine(WorkFolder, "Arrays", "Arrays.dss"))))
        Return dss
    End Function

    ''' <summary>The catalogued pathnames of one criterion.</summary>
    Private Function Records(critName As String, Optional dssFile As String = Nothing) As String()
        ' The catalogue file is rewritten on every call.
        Dim cat = Path.Combine(WorkFolder, "test.dsc")
        Using dss = OpenDss(dssFile)
            dss.MakeCat(cat)
        End Using
        ' The first ten lines and the first eight characters of each later line are skipped,
        ' leaving pathnames that are then filtered to the criterion.
        Return File.ReadAllLines(cat).Skip(10).Select(Function(l) l.Substring(8)).Where(Function(p) p.StartsWith("/RUN1/" & critName & "/")).ToArray
    End Function

    ''' <summary>The daily values from firstDay on (stamped, as the library stamps them, at the end of the day).</summary>
    Private Function Days(pathname As String, firstDay As Date, count As Integer, Optional dssFile As String = Nothing) As Double()
        Dim values(count - 1) As Double, units = "", type = "", status = 0
        Using dss = OpenDss(dssFile)
            ' Because of the end-of-day stamp, asking from firstDay + 1 makes values(0) the flow
            ' of firstDay itself.
            dss.ZRRTSD(pathname, firstDay.AddDays(1), values, units, type, 0, status)
        End Using
        ' A nonzero status, such as for a pathname that is not in the file, fails the test.
        Assert.Equal(0, status)
        Return values
    End Function

    ''' <summary>The ordinates, then the values, of a paired-data record.</summary>
    Private Function Paired(pathname As String, Optional dssFile As String = Nothing) As Double()
        Dim n = 0, curves = 0, horiz = 0, u1 = "", t1 = "", u2 = "", t2 = "", values As Double() = Nothing, labels As String() = Nothing, flag = 0, status = 0
        Using dss = OpenDss(dssFile)
            dss.ZRPDD(pathname, n, curves, horiz, u1, t1, u2, t2, values, labels, flag, status)
        End Using
        Assert.Equal(0, status)
        ' The values array can be longer than the data; n ordinates plus n values per curve are
        ' kept (3 + 3 = 6 for one curve), rounded to six places so positions like 0.3875 compare
        ' exactly.
        Return values.Take(n * (curves + 1)).Select(Function(v) Math.Round(v, 6)).ToArray
    End Function
End Class
