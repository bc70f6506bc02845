Imports System.Globalization

''' <summary>
''' Eco values and summations: a reference record and a scenario, each of three water years
''' (2001-2003), run through one criterion as the calling program does; then their arrays
''' (Arrays\ID_Spring.xml, criterion element) are turned into eco values and sums, read back from
''' Arrays.dss. The criterion: season 1 Mar - 3 Mar, 1-day sustained high duration, response curve
''' (flow 0, 0) - (flow 100, 1). In the season the reference flows are 20, 30, 40 every year, so
''' each year's value is 40 on 3 Mar; the scenario's are 40 + 10k, 30 + 10k, 20 + 10k in water year
''' 2000 + k, so its values are 50, 60, 70 on 1 Mar. The arrays are read from the arrays
''' document saved in Arrays, or, where the format writes none, kept from QZData.XMLDump.
''' </summary>
Public Class EcoValueTests
    Inherits EngineTest

    ''' <summary>
    ''' Placeholder {0} sets both the duration and the exceedance Checked flags, so
    ''' exceedance:=False also leaves the duration unchecked; {1} takes the eco health option as its
    ''' integer and {2} adds any record curves inside HypoCurves.
    ''' </summary>
    Private Const CritXml As String =
"<Criterion ID=""1"" Name=""Spring"" active=""true""><Description/>
<StatisticalQueries>
 <Seasonal Checked=""true""><From>03/01</From><To>03/03</To></Seasonal>
 <DurationOfInundation Checked=""{0}""><Days>1</Days><Type>259</Type></DurationOfInundation>
 <RateOfChange Checked=""false""><Param>Q</Param><Type>0</Type><Value>0</Value><Days>0</Days></RateOfChange>
 <TimeSeriesSpecs Type=""0""><WaterYearRange><WaterYearFrom/><WaterYearTo/></WaterYearRange><WaterYearIndividual/>
  <ExceedanceFreqPct Checked=""{0}"" IsFrequency=""true"">50</ExceedanceFreqPct><PriorCritID>0</PriorCritID></TimeSeriesSpecs>
</StatisticalQueries>
<Options WriteCompArray=""true""><EcoHealthOption>{1}</EcoHealthOption><HypoCurve><item flow=""0"" value=""0""/><item flow=""100"" value=""1""/></HypoCurve>
 <Confidence>1</Confidence><HypoCurves>{2}</HypoCurves><IndexesSelected/><EcoValueSummation type=""0""/></Options>
</Criterion>"

    ''' <summary>
    ''' Dates and numbers are written and parsed with the invariant culture, so record files and
    ''' attribute values read the same on any machine.
    ''' </summary>
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' Replaced by each NewProject call, so every test calls NewProject before RunRecord or any
    ''' criterion method.
    ''' </summary>
    Private Project As ModelData
    ''' <summary>
    ''' The one criterion of Project, set from CritXml; the later calls read its curve, option and
    ''' arrays flags from here.
    ''' </summary>
    Private Crit As Criterion
    ''' <summary>Each record's criterion element as it stands before CloseArrayDump (any arrays format).</summary>
    Private ReadOnly Dumps As New Dictionary(Of String, XmlElement)

    ''' <summary>
    ''' A project with the one criterion; exceedance off makes it a plain query (the mean of each
    ''' season's mean) without frequency analysis; lookup makes it a frequency lookup of flow 55,
    ''' its curve then given by flowfreq; change makes it a rate of change instead of a duration:
    ''' each day's rise to the next, none over 100.
    ''' </summary>
    Private Sub NewProject(Optional format As QZData.enuArraysFormat = QZData.enuArraysFormat.afBoth, Optional exceedance As Boolean = True,
                           Optional option_ As Criterion.enuEcoHealthDelta = Criterion.enuEcoHealthDelta.ecoHealthUseCurve, Optional curves As String = "",
                           Optional lookup As Boolean = False, Optional change As Boolean = False)
        ' ArraysFormat decides whether CloseArrayDump leaves an XML document under Arrays, DSS
        ' records in Arrays.dss, or both; the afDSS tests read Dumps instead of Arrays for that
        ' reason.
        Project = New ModelData With {.WorkingFolder = WorkFolder, .ArraysFormat = format}
        Crit = Project.AddNewCriterion()
        Dim doc As New XmlDocument
        ' Boolean.ToString gives "True"/"False", lowered here to the "true"/"false" the criterion
        ' XML uses.
        Dim text = String.Format(CritXml, exceedance.ToString.ToLower, CInt(option_), curves)
        ' Adds the lookup attributes and a lookup value of 55, and renames every curve item's flow
        ' attribute to flowfreq, including items of any curves passed in.
        If lookup Then text = text.Replace("<TimeSeriesSpecs Type=""0"">", "<TimeSeriesSpecs Type=""0"" Lookup=""true"" LookupType=""0"" IsFlowLookup=""true"">").
            Replace("<PriorCritID>0</PriorCritID>", "<PriorCritID>0</PriorCritID><LookupValue>55</LookupValue>").Replace("item flow=", "item flowfreq=")
        ' The search text matches only when exceedance is True, since {0} has by then set the
        ' duration's Checked flag; the rate of change is then checked with type 1, value 100 and 2
        ' days.
        If change Then text = text.Replace("<DurationOfInundation Checked=""true"">", "<DurationOfInundation Checked=""false"">").
            Replace("<RateOfChange Checked=""false""><Param>Q</Param><Type>0</Type><Value>0</Value><Days>0</Days>", "<RateOfChange Checked=""true""><Param>Q</Param><Type>1</Type><Value>100</Value><Days>2</Days>")
        doc.LoadXml(text)
        ' SetFromXML takes the whole criterion element; OutputSelections is then shared with the
        ' project so later changes to Project.OutputSelections reach the criterion.
        Crit.SetFromXML(doc.DocumentElement)
        Crit.OutputSelections = Project.OutputSelections
    End Sub

    ''' <summary>
    ''' 1, 2, 3 Mar give 20, 30, 40 in every year, and every other day 5, which the response curve
    ''' takes to 0.05.
    ''' </summary>
    Private Shared Function RefFlow(d As Date) As Double
        Return If(d.Month = 3 AndAlso d.Day <= 3, 10 + 10 * d.Day, 5)
    End Function

    ''' <summary>
    ''' In water year 2000 + k the March days fall in calendar year 2000 + k, so 1 Mar 2002 gives 50
    ''' - 10 + 20 = 60, then 50 and 40 on 2 and 3 Mar.
    ''' </summary>
    Private Shared Function ScenFlow(d As Date) As Double
        Return If(d.Month = 3 AndAlso d.Day <= 3, 50 - 10 * d.Day + 10 * (d.Year - 2000), 5)
    End Function

    ''' <summary>
    ''' One record through the criterion as the calling program runs it, the record's eco value
    ''' set from the result before PostArrayDump; gives the record.
    ''' </summary>
    Private Function RunRecord(id As String, tsid As Integer, isRef As Boolean, flow As Func(Of Date, Double)) As QZData
        ' A file of its own each run: Populate leaves the record file open.
        Dim file = Path.Combine(WorkFolder, id & Dumps.Count & ".txt")
        ' Day by day from 1 Oct 2000 to 30 Sep 2003, 1095 lines of "M/d/yyyy,flow"; a flow
        ' function returning -901 puts that value on its day.
        Dim lines As New List(Of String)
        Dim d = #10/1/2000#
        While d <= #9/30/2003#
            lines.Add(d.ToString("M/d/yyyy", Inv) & "," & flow(d).ToString(Inv))
            d = d.AddDays(1)
        End While
        ' Overwrites any file of that name; the name carries Dumps.Count, so REF, SCEN and a
        ' second SCEN run in one test go to REF0, SCEN1 and SCEN2.
        IO.File.WriteAllLines(file, lines)
        Dim doc As New XmlDocument
        ' The record's identifier, ID and file go into a FileLocations element, with the reference
        ' flag lowered to "true"/"false" and the DSS range matching the written dates.
        doc.LoadXml($"<FileLocations active=""true"" reference=""{isRef.ToString.ToLower}"" ID=""{tsid}""><Identifier>{id}</Identifier>" &
                    $"<TimeSeriesRecordFile>{file}</TimeSeriesRecordFile><DSSinfo starting=""10/1/2000"" ending=""9/30/2003""/></FileLocations>")
        Dim qz As New QZData
        qz.ReadSpecsFrom(doc.DocumentElement)
        ' The record takes the project's output selections before Populate, as the criterion did
        ' in NewProject.
        qz.OutputSelections(Project.OutputSelections)
        qz.CheckMissing = True
        ' Missing-value checking is on, with an empty identifier table for each run.
        qz.MissingDataIdentifiers = New Hashtable
        qz.Populate(Project.WorkingFolder, "")
        ' The array dump is started before Evaluate so the evaluation's arrays are collected for
        ' this criterion.
        qz.StartArrayDump(False, Project.WorkingFolder, Crit.CriterionName, "")
        Dim results = Crit.Evaluate(qz, "")
        ' The first result's Q goes through the criterion's curve for this record; RunRecord
        ' passes False for the lookup argument of GetEcoValue.
        qz.EcoValue = Crit.GetEcoValue(results(0).Q, qz, False)
        ' Kept before CloseArrayDump because an afDSS project writes no XML document to read back;
        ' a second run with the same id replaces the entry.
        Dumps(id) = qz.XMLDump()
        ' Writes the arrays in the project's format: the XML document that Arrays reads and the
        ' records in Arrays.dss.
        qz.CloseArrayDump(Project.WorkingFolder, Crit.AnalysisCode, Project.ArraysFormat, "", Nothing)
        qz.PostArrayDump(Project.WorkingFolder, Crit.CriterionName)
        Return qz
    End Function

    ''' <summary>The criterion element of a record's arrays document.</summary>
    Private Function Arrays(qz As QZData) As XmlElement
        Dim doc As New XmlDocument
        ' The file name is the record's identifier with the criterion name, so only formats that
        ' write XML give a file here.
        doc.Load(Path.Combine(WorkFolder, "Arrays", qz.TSIdentifier & "_Spring.xml"))
        Return CType(doc.DocumentElement.SelectSingleNode("criterion"), XmlElement)
    End Function

    Private Function DssFile() As String
        Return Path.Combine(WorkFolder, "Arrays", "Arrays.dss")
    End Function

    ''' <summary>n daily values of a record from day first on (-901 where none).</summary>
    Private Function Days(pathname As String, first As Date, n As Integer) As Double()
        ' One value per day for n days; ZOPEN must return 0 and the read's status must be 0, or
        ' the test fails before any value is compared.
        Dim values(n - 1) As Double, units = "", type = "", status As Integer
        Using dss As New HecLib.HecDssFile
            Assert.Equal(0, dss.ZOPEN(DssFile))
            dss.ZRRTSD(pathname, first.AddMinutes(1), values, units, type, 0, status)
        End Using
        Assert.Equal(0, status)
        ' Rounded to four places so sums such as 0.6 + 0.5 and thirds such as 0.6667 compare
        ' exactly.
        Return values.Select(Function(v) Math.Round(v, 4)).ToArray
    End Function

    ''' <summary>A paired-data record: its ordinates, then its one curve.</summary>
    Private Function Paired(pathname As String) As Double()
        ' ZRPDD fills values with the n ordinates followed by the curve's n values; Take(2 * n)
        ' keeps both and drops the rest.
        Dim n, curves, horiz, plan, status As Integer, u1 = "", t1 = "", u2 = "", t2 = ""
        Dim values As Double() = Nothing, labels As String() = Nothing
        Using dss As New HecLib.HecDssFile
            dss.ZOPEN(DssFile)
            dss.ZRPDD(pathname, n, curves, horiz, u1, t1, u2, t2, values, labels, plan, status)
        End Using
        Assert.Equal(0, status)
        Return values.Take(2 * n).Select(Function(v) Math.Round(v, 4)).ToArray
    End Function

    ''' <summary>The pathnames in Arrays.dss, from its catalogue.</summary>
    Private Function Catalogue() As String()
        ' MakeCat writes the catalogue to cat.dsc beside the arrays; each call overwrites it, so
        ' it shows the DSS file as it stands.
        Dim cat = Path.Combine(WorkFolder, "cat.dsc")
        Using dss As New HecLib.HecDssFile
            dss.ZOPEN(DssFile)
            dss.MakeCat(cat)
        End Using
        ' The first ten lines and the first eight characters of each remaining line are dropped,
        ' leaving the pathname of each record.
        Return IO.File.ReadAllLines(cat).Skip(10).Select(Function(l) l.Substring(8)).ToArray
    End Function

    <Fact>
    Public Sub EcoValuesOfEachSeasonAreComparedWithTheReferenceAndWrittenToArraysDss()
        NewProject()
        ' The reference runs first so its arrays exist before the scenario is compared with them.
        Dim ref = RunRecord("REF", 1, True, AddressOf RefFlow)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        Dim eltRef = Arrays(ref), eltScen = Arrays(scen)
        ' The reference is computed alone (Nothing) before the scenario is computed against its
        ' element.
        Crit.ComputeTSEcoValue(eltRef, Nothing, ref, Project)
        Crit.ComputeTSEcoValue(eltScen, eltRef, scen, Project)

        ' Scenario 50, 60, 70 on 1 Mar (day 60) against 40 on 3 Mar: eco values 0.5, 0.6, 0.7
        ' against 0.4, so +25, +50, +75 percent, 2 days earlier.
        Dim seasons = eltScen.SelectNodes("season").Cast(Of XmlElement).ToList
        Assert.Equal({"0.5", "0.6", "0.7"}, seasons.Select(Function(s) s.GetAttribute("ecovalue")))
        Assert.Equal({25.0, 50.0, 75.0}, seasons.Select(Function(s) Math.Round(Double.Parse(s.GetAttribute("percent"), Inv), 6)))
        ' Each scenario value falls on 1 Mar and the reference's on 3 Mar, so the shift is 1 - 3 =
        ' -2.
        Assert.Equal({"-2", "-2", "-2"}, seasons.Select(Function(s) s.GetAttribute("timeshift")))
        Assert.Equal({"60", "60", "60"}, seasons.Select(Function(s) s.GetAttribute("days")))
        Dim refSeason = CType(eltRef.SelectSingleNode("season"), XmlElement)
        ' The reference season has its eco value 0.4 and day 62, but no percent or shift, since it
        ' has nothing to compare with.
        Assert.Equal({"0.4", "-901", "-901", "62"}, {refSeason.GetAttribute("ecovalue"), refSeason.GetAttribute("percent"), refSeason.GetAttribute("timeshift"), refSeason.GetAttribute("days")})

        ' Each value is stored on the day of its season's value; 1 Mar 2001 is the first day read.
        Dim n = 365 * 2 + 1
        Dim scenEco = Days("/SCEN/SPRING/ECOVALUE//1DAY/E - ECOVALUE/", #3/1/2001#, n)
        Assert.Equal({0.5, 0.6, 0.7}, {scenEco(0), scenEco(365), scenEco(730)})
        ' Only the three season days hold a value; every other day reads -901.
        Assert.Equal(3, scenEco.Count(Function(v) v <> -901))
        Dim shift = Days("/SCEN/SPRING/ECOVALUE SHIFT//1DAY/E - ECOVALUE SHIFT/", #3/1/2001#, n)
        Assert.Equal({25.0, 50.0, 75.0}, {shift(0), shift(365), shift(730)})
        Assert.Equal(-2.0, Days("/SCEN/SPRING/DATE SHIFT//1DAY/E - DATE SHIFT/", #3/1/2002#, 1)(0))
        Assert.Equal(60.0, Days("/SCEN/SPRING/DATE//1DAY/E - DATE/", #3/1/2003#, 1)(0))
        ' The reference's records are on 3 Mar, its season's day, not 1 Mar.
        Assert.Equal({0.4, 62.0}, {Days("/REF/SPRING/ECOVALUE//1DAY/E - ECOVALUE/", #3/3/2002#, 1)(0), Days("/REF/SPRING/DATE//1DAY/E - DATE/", #3/3/2002#, 1)(0)})

        ' Frequency curves: Weibull positions 1/4, 2/4, 3/4 for the values in falling order.
        Assert.Equal({0.25, 0.5, 0.75, 0.7, 0.6, 0.5}, Paired("/SCEN/SPRING/FREQ-ECOVALUE/2001-2003//EX - ECOVALUE/"))
        Assert.Equal({0.25, 0.5, 0.75, 75, 50, 25}, Paired("/SCEN/SPRING/FREQ-ECOVALUE SHIFT/2001-2003//EX - ECOVALUE SHIFT/"))
        Dim cat = Catalogue()
        Assert.Contains("/SCEN/SPRING/FREQ-DATE/2001-2003//EX - DATE/", cat)
        Assert.Contains("/SCEN/SPRING/FREQ-DATE SHIFT/2001-2003//EX - DATE SHIFT/", cat)
        ' A reference record gets ECOVALUE and DATE records but no shift records.
        Assert.DoesNotContain("/REF/SPRING/ECOVALUE SHIFT//1DAY/E - ECOVALUE SHIFT/", cat)
    End Sub

    <Fact>
    Public Sub SummaryEcoValueIsComparedWithTheReference()
        ' With exceedance off the criterion is a plain query, so the arrays carry a result element
        ' rather than seasons.
        NewProject(exceedance:=False)
        Dim ref = RunRecord("REF", 1, True, AddressOf RefFlow)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        Dim eltRef = Arrays(ref), eltScen = Arrays(scen)
        ' A plain query writes no frequency analysis into the arrays.
        Assert.Null(eltScen.SelectSingleNode("freqanalysis"))
        Crit.ComputeTSEcoValue(eltRef, Nothing, ref, Project)
        Crit.ComputeTSEcoValue(eltScen, eltRef, scen, Project)

        ' Mean of the season means: 30 and (40 + 50 + 60) / 3 = 50, eco values 0.3 and 0.5, so
        ' +66.67 percent, stored on the first day of the first season.
        Dim result = CType(eltScen.SelectSingleNode("result"), XmlElement)
        Assert.Equal("0.5", result.GetAttribute("ecovalue"))
        Assert.Equal(66.666667, Math.Round(Double.Parse(result.GetAttribute("percent"), Inv), 6))
        ' The summary value is written on one day only; the next day is -901.
        Assert.Equal({0.5, -901}, Days("/SCEN/SPRING/ECOVALUE//1DAY/E - ECOVALUE/", #3/1/2001#, 2))
        Assert.Equal({66.6667, -901}, Days("/SCEN/SPRING/ECOVALUE SHIFT//1DAY/E - ECOVALUE SHIFT/", #3/1/2001#, 2))
        ' Reference mean of season means is (20 + 30 + 40) / 3 = 30, through the curve 0.3.
        Assert.Equal({0.3, -901}, Days("/REF/SPRING/ECOVALUE//1DAY/E - ECOVALUE/", #3/1/2001#, 2))
        ' A plain query writes no frequency curves of eco values, and the reference again gets no
        ' shift record.
        Assert.DoesNotContain(Catalogue(), Function(p) p.StartsWith("/REF/SPRING/ECOVALUE SHIFT/") OrElse p.Contains("FREQ-ECOVALUE"))
    End Sub

    <Fact>
    Public Sub SeasonsAreSummedAsEcoValuesAndAgainstTheReference()
        ' DSS only, so the arrays are taken from Dumps rather than an XML document.
        NewProject(QZData.enuArraysFormat.afDSS)
        Dim ref = RunRecord("REF", 1, True, AddressOf RefFlow)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        ' Each record's seasonal series is built first and then passed to ComputeTSSummation; the
        ' reference's is computed before the scenario's.
        Dim refSeasons = Crit.GetSummationSeasonalSeries(Dumps("REF"), Nothing, ref, Project)
        Crit.ComputeTSSummation(Dumps("REF"), Nothing, ref, Project, refSeasons)
        Dim seasons = Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Dumps("REF"), scen, Project)
        Crit.ComputeTSSummation(Dumps("SCEN"), Dumps("REF"), scen, Project, seasons)

        ' Each day's trial through the curve: 0.5 0.4 0.3 | 0.6 0.5 0.4 | 0.7 0.6 0.5, seasons 1.2,
        ' 1.5, 1.8, total 4.5; less the reference's 0.2 0.3 0.4 each year: 0.3 0.1 -0.1 | 0.4 0.2 0
        ' | 0.5 0.3 0.1, seasons 0.3, 0.6, 0.9, total 1.8.
        Assert.Equal({2001, 2002, 2003}, seasons.Keys)
        ' Each water year maps to its season's days in order, keyed by date.
        Assert.Equal({#3/1/2002#, #3/2/2002#, #3/3/2002#}, seasons(2002).Keys)
        ' Flows 60, 50, 40 through the curve (0, 0)-(100, 1).
        Assert.Equal({0.6, 0.5, 0.4}, seasons(2002).Values.Select(Function(v) Math.Round(v, 6)))
        ' ComputeTSSummation writes the total onto the dump element as well as into the record's
        ' SummationTotal.
        Assert.Equal("4.5", Dumps("SCEN").GetAttribute("summation_total"))
        Assert.Equal(4.5, scen.SummationTotal, 6)
        ' The reference's 0.2 + 0.3 + 0.4 each year, three years: 2.7.
        Assert.Equal(2.7, ref.SummationTotal, 6)
        Const S As String = "/SCEN/SPRING/SUMMATION//1DAY/"
        Assert.Equal({0.6, 0.5, 0.4}, Days(S & "E - SERIES/", #3/1/2002#, 3))
        ' The running tally goes on across seasons: 1.2 from 2001, then + 0.6 = 1.8, + 0.5 = 2.3,
        ' + 0.4 = 2.7.
        Assert.Equal({1.8, 2.3, 2.7}, Days(S & "E - TALLY/", #3/1/2002#, 3))
        ' The seasonal tally starts again at each season: 0.6, 1.1, 1.5.
        Assert.Equal({0.6, 1.1, 1.5}, Days(S & "E - TALLY SEASONAL/", #3/1/2002#, 3))
        ' Tally results sit on each season's last day, 3 Mar: 1.2, 1.2 + 1.5 = 2.7, 2.7 + 1.8 =
        ' 4.5.
        Assert.Equal({1.2, 2.7, 4.5}, Days(S & "E - TALLY RESULTS/", #3/3/2001#, 731).Where(Function(v) v <> -901))
        Assert.Equal({1.2, 1.5, 1.8}, Days(S & "E - TALLY SEASONAL RESULTS/", #3/3/2001#, 731).Where(Function(v) v <> -901))
        Assert.Equal({4.5}, Days(S & "E - TOTAL/", #3/3/2003#, 1))
        ' Season totals in falling order against positions 1/4, 2/4, 3/4.
        Assert.Equal({0.25, 0.5, 0.75, 1.8, 1.5, 1.2}, Paired("/SCEN/SPRING/FREQ-SUMMATION/2001-2003//EX - TALLY SEASONAL RESULTS/"))
        Const T As String = "/SCEN/SPRING/SUMMATION SHIFT//1DAY/"
        ' 2001 scenario less reference: 0.5 - 0.2, 0.4 - 0.3, 0.3 - 0.4.
        Assert.Equal({0.3, 0.1, -0.1}, Days(T & "E - SERIES/", #3/1/2001#, 3))
        ' Carries 2001's 0.3: 0.3 + 0.4 = 0.7, + 0.2 = 0.9, + 0 = 0.9.
        Assert.Equal({0.7, 0.9, 0.9}, Days(T & "E - TALLY/", #3/1/2002#, 3))
        Assert.Equal({1.8}, Days(T & "E - TOTAL/", #3/3/2003#, 1))
        Assert.Equal({0.25, 0.5, 0.75, 0.9, 0.6, 0.3}, Paired("/SCEN/SPRING/FREQ-SUMMATION SHIFT/2001-2003//EX - TALLY SEASONAL RESULTS/"))
        ' The reference's summation has nothing to compare with, so no shift records for it.
        Assert.DoesNotContain(Catalogue(), Function(p) p.StartsWith("/REF/SPRING/SUMMATION SHIFT/"))
    End Sub

    ''' <summary>Record 2 has a falling curve of its own; record 3 one given by flowfreq.</summary>
    Private Const OwnCurves As String =
        "<HypoCurve ID=""2""><item flow=""0"" value=""1""/><item flow=""100"" value=""0""/></HypoCurve>" &
        "<HypoCurve ID=""3""><item flowfreq=""0"" value=""0""/><item flowfreq=""100"" value=""2""/></HypoCurve>"

    <Fact>
    Public Sub ResponseCurveTurnsValuesIntoEcoValues()
        NewProject(curves:=OwnCurves)
        Dim rec1 As New QZData With {.TSID = 1}, rec2 As New QZData With {.TSID = 2}, rec3 As New QZData With {.TSID = 3}
        ' The criterion's curve for a record without one; a record's own curve for the others,
        ' its flowfreq read as a percent in a frequency lookup.
        Assert.Equal(0.25, Crit.GetEcoValue(25, rec1, False), 9)
        ' Record 2's falling curve: 1 - 25 / 100 = 0.75.
        Assert.Equal(0.75, Crit.GetEcoValue(25, rec2, False), 9)
        ' Record 3's curve runs 0 to 2 over 0 to 100, so 25 gives 0.5.
        Assert.Equal(0.5, Crit.GetEcoValue(25, rec3, False), 9)
        ' As a lookup the frequency 0.25 is read as 25 percent on flowfreq, again 0.5.
        Assert.Equal(0.5, Crit.GetEcoValue(0.25, rec3, True), 9)
        ' A value on the curve's last point takes the last segment.
        Assert.Equal(1.0, Crit.GetEcoValue(100, rec1, False), 9)
        Dim curves As New HypoCurves
        ' The criterion's curve goes under key -901 and each record curve under its ID.
        curves.SetFromOptions(Crit.HypoCurve, Crit.HypoCurves)
        Assert.Equal({-901, 2, 3}, curves.bm.Keys)
        ' Record 3's second point: flowfreq 100, value 2.
        Assert.Equal({100.0, 2.0}, {curves.bm(3)(1).FlowFreq.Value, curves.bm(3)(1).Value.Value})

        ' Without the curve: degrade negates, enhance and no change pass the value on.
        For Each opt In {(Criterion.enuEcoHealthDelta.ecoHealthDegrade, -25.0), (Criterion.enuEcoHealthDelta.ecoHealthEnhance, 25.0), (Criterion.enuEcoHealthDelta.ecoHealthNoChange, 25.0)}
            ' NewProject replaces Crit, so each option is tried on a fresh criterion with the same
            ' record curves.
            NewProject(option_:=opt.Item1, curves:=OwnCurves)
            ' Degrade gives -25, enhance and no change give 25: record 2's own falling curve,
            ' which would give 0.75, plays no part.
            Assert.Equal(opt.Item2, Crit.GetEcoValue(25, rec2, False))
        Next
    End Sub

    <Fact>
    Public Sub ValuesOffTheCurveAndCurvesOfOnePointAreRefused()
        NewProject()
        Dim rec As New QZData With {.TSID = 1}
        ' 100.5 lies past the curve's last flow of 100, so GetEcoValue throws with the message
        ' DefaultText gives for that code.
        Assert.StartsWith(DefaultText("01209"), Assert.ThrowsAny(Of Exception)(Function() Crit.GetEcoValue(100.5, rec, False)).Message)
        Dim pct As Double
        ' Under the curve option a reference of -1 is off the curve and throws.
        Assert.StartsWith(DefaultText("01203"), Assert.ThrowsAny(Of Exception)(Function() Crit.EcoHealthResult(50, -1, rec, pct, False)).Message)
        NewProject(curves:="<HypoCurve ID=""1""><item flow=""0"" value=""0""/></HypoCurve>")
        ' A curve of one point for record 1 has no segment to interpolate on, so even a value on
        ' that point throws.
        Assert.StartsWith(DefaultText("01208"), Assert.ThrowsAny(Of Exception)(Function() Crit.GetEcoValue(0, rec, False)).Message)
    End Sub

    <Fact>
    Public Sub ScenarioIsComparedWithTheReferenceUnderEachOption()
        ' Each tuple is option, result, reference, expected outcome and expected percent.
        Dim rec As New QZData With {.TSID = 1}
        Dim pct As Double
        ' Result 120 against reference 100 is 20 percent off; on the curve 60 against 80 is 0.6
        ' against 0.8, 25 percent less.
        For Each c In {(Criterion.enuEcoHealthDelta.ecoHealthDegrade, 120.0, 100.0, Criterion.enuEcoHealthDelta.ecoHealthDegrade, 20.0),
                       (Criterion.enuEcoHealthDelta.ecoHealthDegrade, 100.0, 120.0, Criterion.enuEcoHealthDelta.ecoHealthEnhance, 16.666667),
                       (Criterion.enuEcoHealthDelta.ecoHealthEnhance, 120.0, 100.0, Criterion.enuEcoHealthDelta.ecoHealthEnhance, 20.0),
                       (Criterion.enuEcoHealthDelta.ecoHealthEnhance, 100.0, 100.0, Criterion.enuEcoHealthDelta.ecoHealthNoChange, 0.0),
                       (Criterion.enuEcoHealthDelta.ecoHealthNoChange, 120.0, 100.0, Criterion.enuEcoHealthDelta.ecoHealthNoChange, 20.0),
                       (Criterion.enuEcoHealthDelta.ecoHealthUseCurve, 60.0, 80.0, Criterion.enuEcoHealthDelta.ecoHealthDegrade, 25.0),
                       (Criterion.enuEcoHealthDelta.ecoHealthUseCurve, 80.0, 60.0, Criterion.enuEcoHealthDelta.ecoHealthEnhance, 33.333333),
                       (Criterion.enuEcoHealthDelta.ecoHealthUseCurve, 100.0, 50.0, Criterion.enuEcoHealthDelta.ecoHealthEnhance, 100.0),
                       (Criterion.enuEcoHealthDelta.ecoHealthUseCurve, 50.0, 100.0, Criterion.enuEcoHealthDelta.ecoHealthDegrade, 50.0)}
            NewProject(option_:=c.Item1)
            ' Reset before each call so the assertion shows EcoHealthResult wrote the percent.
            pct = -1
            ' Worked cases: under degrade, 100 against 120 gives |100 - 120| / 120 = 16.67 percent
            ' and reports enhance; under enhance, equal values report no change at 0 percent; the
            ' no-change option reports no change even at 20 percent; under the curve, 100 against
            ' 50 is 1.0 against 0.5, 100 percent more.
            Assert.Equal(c.Item4, Crit.EcoHealthResult(c.Item2, c.Item3, rec, pct, False))
            Assert.Equal(c.Item5, pct, 6)
        Next
        ' Eco values already worked out: a reference of 0 gives no percent.
        Assert.Equal(Criterion.enuEcoHealthDelta.ecoHealthDegrade, Crit.ComputeEcoHealthIndexFromEcovalue(0.3, 0.5, pct))
        Assert.Equal(40.0, pct, 9)
        ' A reference of 0 reports enhance with percent 0 rather than dividing by it.
        Assert.Equal(Criterion.enuEcoHealthDelta.ecoHealthEnhance, Crit.ComputeEcoHealthIndexFromEcovalue(0.5, 0, pct))
        Assert.Equal(0.0, pct)
    End Sub

    <Fact>
    Public Sub SummationTotalsAreWrittenUnderTheGivenIdentifier()
        NewProject(QZData.enuArraysFormat.afDSS)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        Dim seasons = Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Nothing, scen, Project)
        ' Summing the given seasons under "Group" returns the total and writes records whose
        ' pathname part is the identifier in capitals.
        Assert.Equal(4.5, Crit.ComputeTSSummationTotals("Group", Project, seasons, False), 6)
        Assert.Equal({1.2, 2.7, 4.5}, Days("/GROUP/SPRING/SUMMATION//1DAY/E - TALLY RESULTS/", #3/3/2001#, 731).Where(Function(v) v <> -901))
        Assert.Equal({4.5}, Days("/GROUP/SPRING/SUMMATION//1DAY/E - TOTAL/", #3/3/2003#, 1))
        ' Frequency curve of the season totals 1.8, 1.5, 1.2, the same as the record's own.
        Assert.Equal({0.25, 0.5, 0.75, 1.8, 1.5, 1.2}, Paired("/GROUP/SPRING/FREQ-SUMMATION/2001-2003//EX - TALLY SEASONAL RESULTS/"))
    End Sub

    <Fact>
    Public Sub PairedDataFactorScalesTheSeasonValues()
        NewProject(QZData.enuArraysFormat.afDSS)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        scen.IsUsePairedDataSet = True
        ' A factor of 2 doubles each day's value: 0.6, 0.5, 0.4 become 1.2, 1.0, 0.8.
        scen.ValuePairedDataSet = 2
        Dim seasons = Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Nothing, scen, Project)
        Assert.Equal({1.2, 1.0, 0.8}, seasons(2002).Values.Select(Function(v) Math.Round(v, 6)))
        Crit.ComputeTSSummation(Dumps("SCEN"), Nothing, scen, Project, seasons)
        ' Twice the unscaled 4.5.
        Assert.Equal(9.0, scen.SummationTotal, 6)
        ' -901 as the factor leaves the values unscaled.
        scen.ValuePairedDataSet = -901
        Assert.Equal({0.6, 0.5, 0.4}, Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Nothing, scen, Project)(2002).Values.Select(Function(v) Math.Round(v, 6)))
    End Sub

    ''' <summary>
    ''' SUMMATION records need WriteCompArray and an arrays format with DSS (afDSS or afBoth),
    ''' and are not written for a paired data set
    ''' that reports its totals only; the total is worked out all the same.
    ''' </summary>
    <Theory>
    <InlineData(QZData.enuArraysFormat.afDSS, True, False, True)>
    <InlineData(QZData.enuArraysFormat.afBoth, True, False, True)>
    <InlineData(QZData.enuArraysFormat.afXML, True, False, False)>
    <InlineData(QZData.enuArraysFormat.afBoth, False, False, False)>
    <InlineData(QZData.enuArraysFormat.afBoth, True, True, False)>
    Public Sub SummationRecordsNeedWriteCompArrayAndDssFormat(format As QZData.enuArraysFormat, writeCompArray As Boolean, totalsOnly As Boolean, written As Boolean)
        NewProject(format)
        ' Options(0) takes each case's writeCompArray value after NewProject has set it true from
        ' the XML.
        Crit.Options(0) = writeCompArray
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        scen.IsOutputTotalsPairedDataSet = totalsOnly
        Crit.ComputeTSSummation(Dumps("SCEN"), Nothing, scen, Project, Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Nothing, scen, Project))
        ' The total is the same whether or not records are written.
        Assert.Equal(4.5, scen.SummationTotal, 6)
        ' Seven records: SERIES, TALLY, TALLY SEASONAL, TALLY RESULTS, TALLY SEASONAL RESULTS,
        ' TOTAL and the frequency curve.
        Assert.Equal(If(written, 7, 0), Catalogue().Count(Function(p) p.Contains("SUMMATION")))
    End Sub

    <Fact>
    Public Sub DeleteSummationsRemovesTheRecordsOfOneRecordAndCriterion()
        NewProject(QZData.enuArraysFormat.afDSS)
        ' Deleting before any run leaves Arrays.dss uncreated.
        Crit.DeleteSummations(Nothing, New QZData With {.TSIdentifier = "SCEN"}, Project)
        Assert.False(IO.File.Exists(DssFile))
        Dim ref = RunRecord("REF", 1, True, AddressOf RefFlow)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        Crit.ComputeTSSummation(Dumps("REF"), Nothing, ref, Project, Crit.GetSummationSeasonalSeries(Dumps("REF"), Nothing, ref, Project))
        Crit.ComputeTSSummation(Dumps("SCEN"), Dumps("REF"), scen, Project, Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Dumps("REF"), scen, Project))
        ' The scenario's seven summation records and seven shift records.
        Assert.Equal(14, Catalogue().Count(Function(p) p.StartsWith("/SCEN/SPRING/") AndAlso p.Contains("SUMMATION")))
        ' Deletes only the given record's summation and shift records for this criterion.
        Crit.DeleteSummations(Dumps("REF"), scen, Project)
        Dim cat = Catalogue()
        Assert.DoesNotContain(cat, Function(p) p.StartsWith("/SCEN/") AndAlso p.Contains("SUMMATION"))
        Assert.Equal(7, cat.Count(Function(p) p.StartsWith("/REF/SPRING/") AndAlso p.Contains("SUMMATION")))
        ' Records of the record that are not summations stay.
        Assert.Contains("/SCEN/SPRING/FREQ-FLOW/2001-2003//X1 - FREQUENCY CURVE/", cat)
    End Sub

    <Fact>
    Public Sub SeasonWithMissingDataHasNoEcoValue()
        NewProject()
        Dim ref = RunRecord("REF", 1, True, AddressOf RefFlow)
        Dim eltRef = Arrays(ref)
        Crit.ComputeTSEcoValue(eltRef, Nothing, ref, Project)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        Crit.ComputeTSEcoValue(Arrays(scen), eltRef, scen, Project)
        ' Rerun of the scenario with 2 Mar 2002 missing; its new file name keeps the first run's
        ' file apart.
        scen = RunRecord("SCEN", 2, False, Function(d) If(d = #3/2/2002#, -901, ScenFlow(d)))
        Dim eltScen = Arrays(scen)
        ' Computed against the same reference after the scenario's first run had written all three
        ' seasons.
        Crit.ComputeTSEcoValue(eltScen, eltRef, scen, Project)

        ' On the second run water year 2002 lacks a day, so its season has no value: no eco value,
        ' percent or shift (-901); it stays out of the frequency curves, and the first run's
        ' records of it are gone.
        Dim season = CType(eltScen.SelectSingleNode("season[@wy='2002']"), XmlElement)
        ' The missing day leaves the season's result value empty.
        Assert.Equal("", season.SelectSingleNode("result/val1").InnerText)
        Assert.Equal({"-901", "-901", "-901"}, {season.GetAttribute("ecovalue"), season.GetAttribute("percent"), season.GetAttribute("timeshift")})
        Assert.Equal({0.5, 0.7}, Days("/SCEN/SPRING/ECOVALUE//1DAY/E - ECOVALUE/", #3/1/2001#, 731).Where(Function(v) v <> -901))
        Assert.Equal({25.0, 75.0}, Days("/SCEN/SPRING/ECOVALUE SHIFT//1DAY/E - ECOVALUE SHIFT/", #3/1/2001#, 731).Where(Function(v) v <> -901))
        ' Two values left give positions 1/3 and 2/3 by i / (n + 1), with 0.7 and 0.5 falling.
        Assert.Equal({0.3333, 0.6667, 0.7, 0.5}, Paired("/SCEN/SPRING/FREQ-ECOVALUE/2001-2003//EX - ECOVALUE/"))
        Assert.Equal({0.3333, 0.6667, 75, 25}, Paired("/SCEN/SPRING/FREQ-ECOVALUE SHIFT/2001-2003//EX - ECOVALUE SHIFT/"))
    End Sub

    <Fact>
    Public Sub FrequencyLookupTakesEachYearsFrequencyThroughTheCurve()
        NewProject(lookup:=True)
        Dim ref = RunRecord("REF", 1, True, AddressOf RefFlow)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        Dim eltRef = Arrays(ref), eltScen = Arrays(scen)
        ' Lookup mode shows in the arrays' frequency analysis element.
        Assert.Equal("true", eltScen.SelectSingleNode("freqanalysis/@lookup").Value)
        Crit.ComputeTSEcoValue(eltRef, Nothing, ref, Project)
        Crit.ComputeTSEcoValue(eltScen, eltRef, scen, Project)

        ' The years' frequencies, not their values, go through the curve (flowfreq in percent): the
        ' scenario's 50, 60, 70 rank at 0.75, 0.5, 0.25, the reference's equal 40s at the same.
        Assert.Equal({"0.75", "0.5", "0.25"}, eltScen.SelectNodes("season/@ecovalue").Cast(Of XmlNode).Select(Function(a) a.Value))
        ' The reference's equal values rank at the same frequencies, so each scenario eco value
        ' equals the reference's and the percent is 0.
        Assert.Equal({"0", "0", "0"}, eltScen.SelectNodes("season/@percent").Cast(Of XmlNode).Select(Function(a) a.Value))
        ' Positions 1/4, 2/4, 3/4 against the eco values 0.75, 0.5, 0.25.
        Assert.Equal({0.25, 0.5, 0.75, 0.75, 0.5, 0.25}, Paired("/SCEN/SPRING/FREQ-ECOVALUE/2001-2003//EX - ECOVALUE/"))
    End Sub

    <Fact>
    Public Sub PlainQueryHasNothingToSum()
        NewProject(exceedance:=False)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        Dim seasons = Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Nothing, scen, Project)
        ' A plain query gives no seasonal series.
        Assert.Null(seasons)
        ' ComputeTSSummation takes Nothing for the series without throwing and writes no records.
        Crit.ComputeTSSummation(Dumps("SCEN"), Nothing, scen, Project, seasons)
        ' The total of no series is -901.
        Assert.Equal(-901.0, Crit.ComputeTSSummationTotals("Group", Project, seasons, False))
        Assert.DoesNotContain(Catalogue(), Function(p) p.Contains("SUMMATION"))
    End Sub

    <Fact>
    Public Sub OutputSelectionsLeaveOutEcoValuesAndSummations()
        NewProject()
        ' Selections apply only once enabled; eco values and summations are then switched off.
        Project.OutputSelections.Enabled = True
        Project.OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherEcovalues).Enabled = False
        Project.OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled = False
        Dim ref = RunRecord("REF", 1, True, AddressOf RefFlow)
        Dim scen = RunRecord("SCEN", 2, False, AddressOf ScenFlow)
        Crit.ComputeTSEcoValue(Dumps("REF"), Nothing, ref, Project)
        Crit.ComputeTSEcoValue(Dumps("SCEN"), Dumps("REF"), scen, Project)
        Crit.ComputeTSSummation(Dumps("SCEN"), Dumps("REF"), scen, Project, Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Dumps("REF"), scen, Project))
        Dim cat = Catalogue()
        ' No eco value or summation records are written, while the DATE records still are.
        Assert.DoesNotContain(cat, Function(p) p.Contains("ECOVALUE") OrElse p.Contains("SUMMATION"))
        Assert.Equal(6, cat.Count(Function(p) p.Contains("DATE")))
        ' The total is worked out even though no summation record is written.
        Assert.Equal(4.5, scen.SummationTotal, 6)
    End Sub
    <Fact>
    Public Sub MissingLastDayOfASeasonLeavesTheRunningTotalWhole()
        NewProject(QZData.enuArraysFormat.afDSS)
        Dim ref = RunRecord("REF", 1, True, AddressOf RefFlow)
        ' 3 Mar 2002, the season's last day, is missing.
        Dim scen = RunRecord("SCEN", 2, False, Function(d) If(d = #3/3/2002#, -901, ScenFlow(d)))
        Dim seasons = Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Dumps("REF"), scen, Project)
        ' Only the missing day's value is -901; the other two keep 0.6 and 0.5.
        Assert.Equal({0.6, 0.5, -901}, seasons(2002).Values.Select(Function(v) Math.Round(v, 6)))
        Crit.ComputeTSSummation(Dumps("SCEN"), Dumps("REF"), scen, Project, seasons)

        ' 1.2 + (0.6 + 0.5) + 1.8 = 4.1; against the reference 0.3 + (0.4 + 0.2) + 0.9 = 1.8. The
        ' season without its last day has no season total.
        Assert.Equal(4.1, scen.SummationTotal, 6)
        Const S As String = "/SCEN/SPRING/SUMMATION//1DAY/"
        ' The tally carries 2002's two days: 1.2 + 1.1 = 2.3, then + 0.7 = 3.0, + 0.6 = 3.6, + 0.5
        ' = 4.1.
        Assert.Equal({3.0, 3.6, 4.1}, Days(S & "E - TALLY/", #3/1/2003#, 3))
        ' Water year 2002 has no season-end value, so only 1.2 and 4.1 are left.
        Assert.Equal({1.2, 4.1}, Days(S & "E - TALLY RESULTS/", #3/3/2001#, 731).Where(Function(v) v <> -901))
        Assert.Equal({4.1}, Days(S & "E - TOTAL/", #3/3/2003#, 1))
        Assert.Equal({1.8}, Days("/SCEN/SPRING/SUMMATION SHIFT//1DAY/E - TOTAL/", #3/3/2003#, 1))
        ' Two season totals left: 1.8 and 1.2 at 1/3 and 2/3.
        Assert.Equal({0.3333, 0.6667, 1.8, 1.2}, Paired("/SCEN/SPRING/FREQ-SUMMATION/2001-2003//EX - TALLY SEASONAL RESULTS/"))
        Assert.Equal(4.1, Crit.ComputeTSSummationTotals("Group", Project, seasons, False), 6)
    End Sub

    <Fact>
    Public Sub SeasonWithoutValuesIsLeftOutOfTheSummation()
        ' Rate of change instead of duration, DSS only.
        NewProject(QZData.enuArraysFormat.afDSS, change:=True)
        ' 2 Mar 2002 missing leaves water year 2002 without a season value.
        Dim scen = RunRecord("SCEN", 2, False, Function(d) If(d = #3/2/2002#, -901, ScenFlow(d)))
        Dim seasons = Crit.GetSummationSeasonalSeries(Dumps("SCEN"), Nothing, scen, Project)
        Crit.ComputeTSSummation(Dumps("SCEN"), Nothing, scen, Project, seasons)

        ' Rises 25, 10, 10 in 2001 and 45, 10, 10 in 2003; water year 2002 lacks a day, so its
        ' season has none and is left out: 0.45 + 0.65 = 1.1.
        Assert.Empty(seasons(2002))
        Assert.Equal(1.1, scen.SummationTotal, 6)
        ' 0.25 + 0.1 + 0.1 = 0.45 in 2001, then 0.45 + 0.1 + 0.1 = 0.65 in 2003, so the results
        ' read 0.45 and 1.1.
        Assert.Equal({0.45, 1.1}, Days("/SCEN/SPRING/SUMMATION//1DAY/E - TALLY RESULTS/", #3/3/2001#, 731).Where(Function(v) v <> -901))
        ' The group total skips the empty season as the record's own total does.
        Assert.Equal(1.1, Crit.ComputeTSSummationTotals("Group", Project, seasons, False), 6)
    End Sub
End Class
