Imports System.Globalization
Imports HecLib

''' <summary>
''' Loading a record's daily flow and stage with QZData.Populate, from a text file or a DSS file,
''' set up from a FileLocations element as a project file gives it.
''' </summary>
Public Class LoadTests
    Inherits EngineTest

    ''' <summary>
    ''' Used both to write the dates and numbers of the text files and to parse identifiers, so
    ''' results do not depend on the machine's culture.
    ''' </summary>
    Private Shared ReadOnly US As CultureInfo = CultureInfo.GetCultureInfo("en-US")
    ' Water years 2001 to 2003: 1 Oct 2000 to 30 Sep 2003, 1095 days.
    Private Shared ReadOnly FirstDay As New Date(2000, 10, 1)
    Private Const DayCount As Integer = 1095

    ''' <summary>Flow of day k after 1 Oct 2000: 100 + k.</summary>
    Private Shared Function Flow(k As Integer) As Double
        Return 100 + k
    End Function

    ''' <summary>Stage of day k after 1 Oct 2000: 1 + k / 8 (exact in Single).</summary>
    Private Shared Function Stage(k As Integer) As Double
        Return 1 + k / 8
    End Function

    ''' <summary>Writes the three water years as text: date, flow and (when withStage) stage.</summary>
    Private Function WriteText(name As String, separator As String, withStage As Boolean) As String
        Dim lines As New List(Of String)
        For k = 0 To DayCount - 1
            ' Dates are written M/d/yyyy in en-US, and the separator is put between date, flow and
            ' stage.
            Dim line = FirstDay.AddDays(k).ToString("M/d/yyyy", US) & separator & Flow(k).ToString(US)
            If withStage Then line &= separator & Stage(k).ToString(US)
            lines.Add(line)
        Next
        Dim file = Path.Combine(WorkFolder, name)
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ''' <summary>A record read by ReadSpecsFrom from a FileLocations element, as ModelData.ReadFrom does.</summary>
    Private Shared Function Record(file As String, dssInfo As String, Optional checkMissing As Boolean = False,
                                   Optional missing As String() = Nothing) As QZData
        Dim doc As New XmlDocument
        ' The dssInfo text is spliced in as raw attributes, so callers must quote each value
        ' themselves.
        doc.LoadXml("<FileLocations active=""true"" reference=""false"" ID=""1"" is_hdf_import=""false"">" &
                    "<Identifier>GAUGE</Identifier><TimeSeriesRecordFile>" & file & "</TimeSeriesRecordFile>" &
                    "<DSSinfo " & dssInfo & "/></FileLocations>")
        Dim qz As New QZData
        qz.ReadSpecsFrom(doc.DocumentElement)
        ' A default OutputSelections is given so that Populate has selections to work with.
        qz.OutputSelections(New OutputSelections)
        ' Also writes the input into Arrays/Arrays.dss under the work folder, which several tests
        ' read back.
        qz.WriteInputToArraysOutput = True
        qz.CheckMissing = checkMissing
        Dim ids As New EFMEngine.SortedDictionary
        ' Each identifier is kept as its text with its en-US parsed value; Nothing gives an empty
        ' set.
        For Each id In If(missing, {})
            ids.Add(id, Double.Parse(id, US))
        Next
        qz.MissingDataIdentifiers = ids
        Return qz
    End Function

    ''' <summary>count daily values from day first of a record of a DSS file (-901 where none).</summary>
    Private Shared Function ReadDaily(dssFile As String, pathname As String, first As Date, count As Integer) As Double()
        ' values(count - 1) makes an array of count elements, one per day read.
        Dim values(count - 1) As Double
        Using dss As New HecDssFile
            ' ZOPEN returns 0 when the file opens; anything else fails the test at once.
            Assert.Equal(0, dss.ZOPEN(dssFile))
            Dim units = "", type = "", status = 0
            dss.ZRRTSD(pathname, first.AddMinutes(1), values, units, type, 0, status)
            Assert.Equal(0, status)
        End Using
        Return values
    End Function

    ''' <summary>The pathnames MakeCat lists for a DSS file.</summary>
    Private Function Catalogue(dssFile As String) As String()
        Dim dsc = Path.Combine(WorkFolder, "cat.dsc")
        Using dss As New HecDssFile
            Assert.Equal(0, dss.ZOPEN(dssFile))
            dss.MakeCat(dsc)
        End Using
        ' MakeCat writes ten header lines, and each listed line starts with an eight-character
        ' column, so both are cut to leave the pathnames.
        Return IO.File.ReadAllLines(dsc).Skip(10).Select(Function(l) l.Substring(8)).ToArray()
    End Function

    ''' <summary>The expected window: the day before first, the days first..last from fn, the day after.</summary>
    Private Shared Function Framed(first As Date, last As Date, fn As Func(Of Integer, Double)) As Double()
        ' k0 is the day index of first and n counts first to last inclusive: first 1 Oct 2001
        ' gives k0 365, last 30 Sep 2002 gives n 365, so the result holds 367 values, -901, flows
        ' 465 to 829, -901.
        Dim k0 = CInt((first - FirstDay).TotalDays)
        Dim n = CInt((last - first).TotalDays) + 1
        Return {-901.0}.Concat(Enumerable.Range(k0, n).Select(fn)).Concat({-901.0}).ToArray()
    End Function

    <Fact>
    Public Sub TextRecordLoadsTheChosenWaterYearIntoArraysAndOutputDss()
        Dim text = WriteText("flows.txt", ",", True)
        Dim output = Path.Combine(WorkFolder, "out.dss")
        ' The range is one water year inside the three-year record; starting and ending carry a
        ' time of day here.
        Dim qz = Record(text, "starting=""10/01/2001 00:00:00"" ending=""09/30/2002 00:00:00""")

        qz.Populate(WorkFolder, output)

        Assert.True(qz.HasStageData)
        ' Both the arrays file and the output file must hold the same two series.
        Dim arrays = Path.Combine(WorkFolder, "Arrays", "Arrays.dss")
        For Each dss In {arrays, output}
            ' The catalogue lists pathnames upper-cased, while the reads below give the B and F
            ' parts in mixed case and still find them.
            Assert.Equal({"/GAUGE/FLOWS.TXT/FLOW//1DAY/TEXT INPUT/", "/GAUGE/FLOWS.TXT/STAGE//1DAY/TEXT INPUT/"}, Catalogue(dss))
            ' 367 days from the day before the range: one day outside at each end, which must be
            ' empty.
            Dim q = ReadDaily(dss, "/GAUGE/flows.txt/FLOW//1DAY/Text Input/", #9/30/2001#, 367)
            Dim z = ReadDaily(dss, "/GAUGE/flows.txt/STAGE//1DAY/Text Input/", #9/30/2001#, 367)
            ' 1 Oct 2001 is day 365: flow 465, stage 46.625; 30 Sep 2002 is day 729: flow 829, stage 92.125.
            Assert.Equal({-901.0, 465, 466}, q.Take(3))
            Assert.Equal({829.0, -901}, q.Skip(365))
            Assert.Equal({-901.0, 46.625}, z.Take(2))
            Assert.Equal({92.125, -901}, z.Skip(365))
            Assert.Equal(Framed(#10/1/2001#, #9/30/2002#, AddressOf Flow), q)
            Assert.Equal(Framed(#10/1/2001#, #9/30/2002#, AddressOf Stage), z)
        Next
    End Sub

    <Theory>
    <InlineData(vbTab, False)>
    <InlineData(vbTab, True)>
    <InlineData(" ", False)>
    <InlineData(" ", True)>
    <InlineData(",", False)>
    Public Sub TextRecordOfEachLayoutLoadsFlowAndStageWhenGiven(separator As String, withStage As Boolean)
        Dim text = WriteText("flows.txt", separator, withStage)
        Dim output = Path.Combine(WorkFolder, "out.dss")
        ' These dates carry no time, unlike the first test.
        Dim qz = Record(text, "starting=""10/01/2002"" ending=""09/30/2003""")

        qz.Populate(WorkFolder, output)

        Assert.Equal(withStage, qz.HasStageData)
        Dim paths = Catalogue(output)
        ' Flow alone gives one pathname; with stage a second is written.
        Assert.Equal(If(withStage, 2, 1), paths.Length)
        ' paths(0) is the flow series, as FLOW is listed before STAGE.
        Assert.Equal("/GAUGE/FLOWS.TXT/FLOW//1DAY/TEXT INPUT/", paths(0))
        ' The last water year: 1 Oct 2002 is day 730 (flow 830), 30 Sep 2003 day 1094 (flow 1194).
        Dim q = ReadDaily(output, paths(0), #9/30/2002#, 367)
        Assert.Equal({-901.0, 830}, q.Take(2))
        Assert.Equal({1194.0, -901}, q.Skip(365))
        Assert.Equal(Framed(#10/1/2002#, #9/30/2003#, AddressOf Flow), q)
        If withStage Then Assert.Equal(Framed(#10/1/2002#, #9/30/2003#, AddressOf Stage), ReadDaily(output, paths(1), #9/30/2002#, 367))
    End Sub

    <Fact>
    Public Sub TextRecordMarksMissingValuesAsMissing()
        ' Day 0 flow -999 (an identifier), day 1 flow "M" (not a number), day 2 stage -902 (always
        ' missing), day 3 stage -999.0 (matches the identifier -999 as a number).
        Dim lines = {"10/1/2000,-999,1.5", "10/2/2000,M,2.5", "10/3/2000,12.25,-902", "10/4/2000,13,-999.0", "10/5/2000,14,5"}
        Dim text = Path.Combine(WorkFolder, "gaps.csv")
        IO.File.WriteAllLines(text, lines)
        Dim output = Path.Combine(WorkFolder, "out.dss")
        ' checkMissing is on and -999 is the only identifier, so -902 has to be treated as missing
        ' without being listed.
        Dim qz = Record(text, "starting=""10/01/2000"" ending=""10/05/2000""", True, {"-999"})

        qz.Populate(WorkFolder, output)

        Assert.Equal({-901.0, -901, 12.25, 13, 14}, ReadDaily(output, "/GAUGE/GAPS.CSV/FLOW//1DAY/TEXT INPUT/", #10/1/2000#, 5))
        Assert.Equal({1.5, 2.5, -901, -901, 5}, ReadDaily(output, "/GAUGE/GAPS.CSV/STAGE//1DAY/TEXT INPUT/", #10/1/2000#, 5))
    End Sub

    <Theory>
    <InlineData("09/30/2000", "09/30/2001")>
    <InlineData("10/01/2002", "10/01/2003")>
    Public Sub TextRecordRefusesARangeOutsideTheRecord(starting As String, ending As String)
        Dim text = WriteText("flows.txt", ",", False)
        Dim qz = Record(text, "starting=""" & starting & """ ending=""" & ending & """")

        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() qz.Populate(WorkFolder, Path.Combine(WorkFolder, "out.dss")))

        Assert.Equal(DefaultText("01226"), ex.Message)
        ' The refusal comes before the output DSS file is made.
        Assert.False(IO.File.Exists(Path.Combine(WorkFolder, "out.dss")))
    End Sub

    ''' <summary>Writes a daily series of the three water years into a DSS file through the stand-in.</summary>
    Private Shared Sub WriteDaily(dssFile As String, pathname As String, fn As Func(Of Integer, Double))
        Using dss As New HecDssFile
            Assert.Equal(0, dss.ZOPEN(dssFile))
            Dim status = -1
            ' Values are stored as Single, which is why Flow and Stage are chosen to be exact in
            ' Single.
            dss.ZSRTS(pathname, FirstDay.AddMinutes(1), Enumerable.Range(0, DayCount).Select(Function(k) CSng(fn(k))).ToArray(), "CFS", "PER-AVER", 0, status)
            Assert.Equal(0, status)
        End Using
    End Sub

    <Fact>
    Public Sub DssRecordLoadsFlowAndStageSeriesByTheirParts()
        Dim input = Path.Combine(WorkFolder, "input.dss")
        WriteDaily(input, "/RIVER/AT GAUGE/FLOW//1DAY/OBS/", AddressOf Flow)
        WriteDaily(input, "/LAKE/AT DAM/ELEV//1DAY/SIM/", AddressOf Stage)
        Dim output = Path.Combine(WorkFolder, "out.dss")
        ' Flow and stage have their own A, B, C and F parts; RatingCurve 0 reads stage as a
        ' series, not from a curve.
        Dim qz = Record(input, "ApartFlow=""RIVER"" BpartFlow=""AT GAUGE"" CpartFlow=""FLOW"" FpartFlow=""OBS"" " &
                        "ApartStage=""LAKE"" BpartStage=""AT DAM"" CpartStage=""ELEV"" FpartStage=""SIM"" RatingCurve=""0"" " &
                        "starting=""10/01/2001 00:00:00"" ending=""09/30/2002 00:00:00""")

        qz.Populate(WorkFolder, output)

        Assert.True(qz.HasStageData)
        Assert.Equal({"/LAKE/AT DAM/ELEV//1DAY/SIM/", "/RIVER/AT GAUGE/FLOW//1DAY/OBS/"}, Catalogue(output))
        Assert.Equal(Framed(#10/1/2001#, #9/30/2002#, AddressOf Flow), ReadDaily(output, "/RIVER/AT GAUGE/FLOW//1DAY/OBS/", #9/30/2001#, 367))
        Assert.Equal(Framed(#10/1/2001#, #9/30/2002#, AddressOf Stage), ReadDaily(output, "/LAKE/AT DAM/ELEV//1DAY/SIM/", #9/30/2001#, 367))
        Dim arrays = Path.Combine(WorkFolder, "Arrays", "Arrays.dss")
        ' The flow series is also written into Arrays.dss under the same pathname.
        Assert.Equal(Framed(#10/1/2001#, #9/30/2002#, AddressOf Flow), ReadDaily(arrays, "/RIVER/AT GAUGE/FLOW//1DAY/OBS/", #9/30/2001#, 367))
    End Sub

    <Fact>
    Public Sub DssRecordLoadedAgainPurgesTheStageSeriesItWroteUnderTheStageParts()
        Dim input = Path.Combine(WorkFolder, "input.dss")
        WriteDaily(input, "/MILL CREEK/AT WEIR/FLOW//1DAY/GAGED/", AddressOf Flow)
        WriteDaily(input, "/MILLPOND/POOL/ELEV//1DAY/COMPUTED/", AddressOf Stage)
        Dim output = Path.Combine(WorkFolder, "out.dss")
        Dim parts = "ApartFlow=""MILL CREEK"" BpartFlow=""AT WEIR"" CpartFlow=""FLOW"" FpartFlow=""GAGED"" " &
                    "ApartStage=""MILLPOND"" BpartStage=""POOL"" CpartStage=""ELEV"" FpartStage=""COMPUTED"" RatingCurve=""0"" "
        ' The first load covers two water years, days 0 to 729.
        Record(input, parts & "starting=""10/01/2000"" ending=""09/30/2002""").Populate(WorkFolder, output)

        Record(input, parts & "starting=""10/01/2001"" ending=""09/30/2002""").Populate(WorkFolder, output)

        ' After the second load, which covers only the second water year, the first water year's
        ' 365 days of stage are empty and day 365 holds Stage(365) = 46.625, so the earlier stage
        ' series was purged before writing.
        Assert.Equal(Enumerable.Repeat(-901.0, 365).Concat({Stage(365)}), ReadDaily(output, "/MILLPOND/POOL/ELEV//1DAY/COMPUTED/", FirstDay, 366))
    End Sub

    <Fact>
    Public Sub DssRecordTakesStageFromTheRatingCurve()
        Dim input = Path.Combine(WorkFolder, "input.dss")
        WriteDaily(input, "/RIVER/AT GAUGE/FLOW//1DAY/OBS/", AddressOf Flow)
        ' Flow 0, 200, 600, 800 gives stage 2, 4, 8, 9.
        Using dss As New HecDssFile
            Assert.Equal(0, dss.ZOPEN(input))
            Dim status = -1
            ' Four points: the first four values are flows 0, 200, 600, 800 and the last four
            ' their stages 2, 4, 8, 9.
            dss.ZSPD("/RIVER/AT GAUGE/FLOW-STAGE/RATING/CURVE/OBS/", 4, 1, 0, "CFS", "UNT", "FEET", "UNT",
                     {0.0F, 200, 600, 800, 2, 4, 8, 9}, {"rating"}, 0, status)
            Assert.Equal(0, status)
        End Using
        Dim output = Path.Combine(WorkFolder, "out.dss")
        Dim qz = Record(input, "ApartFlow=""RIVER"" BpartFlow=""AT GAUGE"" CpartFlow=""FLOW"" FpartFlow=""OBS"" " &
                        "ApartStage=""RIVER"" BpartStage=""AT GAUGE"" CpartStage=""FLOW-STAGE"" DpartStage=""RATING"" EpartStage=""CURVE"" " &
                        "FpartStage=""OBS"" RatingCurve=""1"" starting=""10/01/2000"" ending=""09/30/2003""")

        qz.Populate(WorkFolder, output)

        Assert.True(qz.HasStageData)
        ' Stage on 15 Oct of each water year: day 14 (flow 114), 379 (flow 479), 744 (flow 844).
        Dim oct15 As New MonthDay
        oct15.Init(10, 15, MonthDay.enuAsocWY.prevYr)
        ' Bounds are cleared and a season of one day is set, so QueryPlainDays gives one day per
        ' water year.
        qz.ClearBounds()
        qz.SetSeasonBounds(oct15, oct15.Clone())
        Dim days = qz.QueryPlainDays(False)
        Assert.Equal({#10/15/2000#, #10/15/2001#, #10/15/2002#}, days.Select(Function(d) d.CalendarDate))
        Assert.Equal({114.0, 479, 844}, days.Select(Function(d) d.Q))
        ' 2 + 114 / 100 = 3.14; 4 + 279 / 100 = 6.79; 844 lies above the curve: missing.
        Assert.Equal({3.14, 6.79, -901}, days.Select(Function(d) Math.Round(d.Z, 9)))
        ' Only flow is written out.
        Assert.Equal({"/RIVER/AT GAUGE/FLOW//1DAY/OBS/"}, Catalogue(output))
    End Sub

    <Fact>
    Public Sub DssRecordThatIsMissingOrNoDssFileIsRefused()
        Dim missing = Path.Combine(WorkFolder, "none.dss")
        Dim qz = Record(missing, "ApartFlow=""RIVER"" CpartFlow=""FLOW"" starting=""10/01/2000"" ending=""09/30/2001""")
        ' An empty output name is passed; the record is refused before any output would be
        ' written.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() qz.Populate(WorkFolder, ""))
        ' The message joins text 01229, the path and text 01230 with " -- " between them.
        Assert.Equal(DefaultText("01229") & " " & missing & " -- " & DefaultText("01230"), ex.Message)

        Dim notDss = Path.Combine(WorkFolder, "text.dss")
        ' A text line in a file named .dss, which must be refused as not a DSS file.
        IO.File.WriteAllText(notDss, "10/1/2000,1" & vbLf)
        qz = Record(notDss, "ApartFlow=""RIVER"" CpartFlow=""FLOW"" starting=""10/01/2000"" ending=""09/30/2001""")
        ex = Assert.ThrowsAny(Of Exception)(Sub() qz.Populate(WorkFolder, ""))
        Assert.Equal(DefaultText("01227") & " " & notDss, ex.Message)
    End Sub

    <Fact>
    Public Sub TextRecordWrittenToOutputDssLoadsAgainFromIt()
        Dim text = WriteText("flows.txt", ",", True)
        Dim first = Path.Combine(WorkFolder, "first.dss")
        Record(text, "starting=""10/01/2000"" ending=""09/30/2003""").Populate(WorkFolder, first)
        Dim written = Catalogue(first)
        Assert.Equal({"/GAUGE/FLOWS.TXT/FLOW//1DAY/TEXT INPUT/", "/GAUGE/FLOWS.TXT/STAGE//1DAY/TEXT INPUT/"}, written)

        Dim second = Path.Combine(WorkFolder, "second.dss")
        ' The parts match the pathnames just written, so the text record's output is read back as
        ' a DSS record.
        Dim again = Record(first, "ApartFlow=""GAUGE"" BpartFlow=""FLOWS.TXT"" CpartFlow=""FLOW"" FpartFlow=""TEXT INPUT"" " &
                           "ApartStage=""GAUGE"" BpartStage=""FLOWS.TXT"" CpartStage=""STAGE"" FpartStage=""TEXT INPUT"" RatingCurve=""0"" " &
                           "starting=""10/01/2000"" ending=""09/30/2003""")
        again.Populate(WorkFolder, second)

        Assert.Equal(written, Catalogue(second))
        ' DayCount + 2 values cover all three water years with one empty day at each end: 1097 in
        ' all.
        Assert.Equal(Framed(FirstDay, #9/30/2003#, AddressOf Flow), ReadDaily(second, written(0), #9/30/2000#, DayCount + 2))
        Assert.Equal(Framed(FirstDay, #9/30/2003#, AddressOf Stage), ReadDaily(second, written(1), #9/30/2000#, DayCount + 2))
    End Sub

    <Fact>
    Public Sub TextRecordFileIsFreeAfterALoadThatEndsOrFails()
        Dim text = WriteText("flows.txt", ",", False)
        Record(text, "starting=""10/01/2000"" ending=""09/30/2003""").Populate(WorkFolder, "")
        ' Opening with FileShare.None succeeds only if no handle to the file is left open, here
        ' after a load that ends normally.
        Using IO.File.Open(text, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
        ' A flow that is no number stops the read.
        IO.File.WriteAllLines(text, {"10/1/2000,1", "10/2/2000,x"})
        ' The non-numeric flow "x" surfaces as a FormatException out of Populate.
        Assert.ThrowsAny(Of FormatException)(Sub() Record(text, "starting=""10/01/2000"" ending=""10/02/2000""").Populate(WorkFolder, ""))
        ' The same open checks that the failed load also let go of the file.
        Using IO.File.Open(text, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    <Fact>
    Public Sub TextRecordOfACenturyLoadsItsLastYear()
        ' Water years 1901 to 2000: 36525 days, more than the 30000 the reader starts with.
        Dim start As New Date(1900, 10, 1)
        Dim text = Path.Combine(WorkFolder, "century.txt")
        IO.File.WriteAllLines(text, Enumerable.Range(0, 36525).Select(Function(k) start.AddDays(k).ToString("M/d/yyyy", US) & "," & (k Mod 1000).ToString(US)))
        Dim output = Path.Combine(WorkFolder, "out.dss")

        Record(text, "starting=""10/01/1999"" ending=""09/30/2000""").Populate(WorkFolder, output)

        ' 1 Oct 1999 is day 36159 (flow 159), 30 Sep 2000 day 36524 (flow 524); 2000 is a leap year.
        Dim q = ReadDaily(output, "/GAUGE/CENTURY.TXT/FLOW//1DAY/TEXT INPUT/", #9/30/1999#, 368)
        Assert.Equal({-901.0, 159, 160}, q.Take(3))
        ' Skip(365) leaves the last three values: days 36523 and 36524, then the empty day after
        ' the range.
        Assert.Equal({523.0, 524, -901}, q.Skip(365))
    End Sub

    <Fact>
    Public Sub DssRecordOfAProjectMarksItsMissingValuesAsMissing()
        ' Flow -999 on 3 Oct 2000 and stage -999 on 5 Oct; the project names -999.0 as missing.
        Dim input = Path.Combine(WorkFolder, "input.dss")
        WriteDaily(input, "/RIVER/AT GAUGE/FLOW//1DAY/OBS/", Function(k) If(k = 2, -999, Flow(k)))
        WriteDaily(input, "/RIVER/AT GAUGE/STAGE//1DAY/OBS/", Function(k) If(k = 4, -999, Stage(k)))
        Dim projectFile = Path.Combine(WorkFolder, "project.xml")
        IO.File.WriteAllText(projectFile,
            "<EFMModel><Version VersionID=""1.0""/><Title>T</Title><Author>A</Author><Description>D</Description>" &
            "<FileLocations active=""true"" reference=""true"" ID=""1"" is_hdf_import=""false""><Identifier>RIVER</Identifier>" &
            "<TimeSeriesRecordFile>" & input & "</TimeSeriesRecordFile>" &
            "<DSSinfo Apart=""RIVER"" Bpart=""AT GAUGE"" Fpart=""OBS"" CpartFlow=""FLOW"" CpartStage=""STAGE"" RatingCurve=""0"" " &
            "starting=""10/01/2000"" ending=""10/06/2000""/></FileLocations>" &
            "<Settings UseSI=""0"" CheckMissing=""true"" plotpositionFF=""0"" plotpositionFD=""0"" workingfolder=""" & WorkFolder & """>" &
            "<MissingDataIdentifiers><Value>-999.0</Value></MissingDataIdentifiers></Settings></EFMModel>")
        Dim project As New ModelData
        project.ReadFrom(projectFile)
        ' The one record read from the FileLocations element of the project file.
        Dim qz = project(1)
        ' The project's missing-data settings are copied onto the record, since Populate reads
        ' them from the record.
        qz.CheckMissing = project.CheckMissing
        qz.MissingDataIdentifiers = project.MissingDataIdentifiers
        qz.OutputSelections(project.OutputSelections)
        Dim output = Path.Combine(WorkFolder, "out.dss")

        ' WorkingFolder comes from the workingfolder attribute of Settings, which here is the work
        ' folder.
        qz.Populate(project.WorkingFolder, output)

        ' Day 2 held -999, which matches the project's identifier -999.0 as a number and is
        ' written as -901.
        Assert.Equal({100.0, 101, -901, 103, 104, 105}, ReadDaily(output, "/RIVER/AT GAUGE/FLOW//1DAY/OBS/", FirstDay, 6))
        Assert.Equal({1.0, 1.125, 1.25, 1.375, -901, 1.625}, ReadDaily(output, "/RIVER/AT GAUGE/STAGE//1DAY/OBS/", FirstDay, 6))
    End Sub

    <Fact>
    Public Sub TextRecordLoadedAgainReplacesItsEarlierSeries()
        Dim text = WriteText("flows.txt", ",", True)
        Dim output = Path.Combine(WorkFolder, "out.dss")
        Dim arrays = Path.Combine(WorkFolder, "Arrays", "Arrays.dss")
        Record(text, "starting=""10/01/2000"" ending=""09/30/2003""").Populate(WorkFolder, output)
        ' The second load gets a catalogue of Arrays.dss made beforehand.
        Dim dom2dss As New clsDom2Dss
        Using dss As New HecDssFile
            Assert.Equal(0, dss.ZOPEN(arrays))
            dom2dss.HecDssFile = dss
            dom2dss.FillDSSCatRS(arrays)
        End Using

        ' The catalogue is passed in for the second load, which covers only the middle water year.
        Record(text, "starting=""10/01/2001"" ending=""09/30/2002""").Populate(WorkFolder, output, dom2dss)

        For Each dss In {arrays, output}
            ' The day before the range had a value after the first load; expecting -901 there
            ' shows the earlier series was replaced, not overwritten in part.
            Assert.Equal(Framed(#10/1/2001#, #9/30/2002#, AddressOf Flow), ReadDaily(dss, "/GAUGE/FLOWS.TXT/FLOW//1DAY/TEXT INPUT/", #9/30/2001#, 367))
            Assert.Equal(Framed(#10/1/2001#, #9/30/2002#, AddressOf Stage), ReadDaily(dss, "/GAUGE/FLOWS.TXT/STAGE//1DAY/TEXT INPUT/", #9/30/2001#, 367))
        Next
    End Sub

    <Fact>
    Public Sub CloneOfARecordHasMissingWaterYearsAndIdentifiersOfItsOwn()
        Dim qz = Record(WriteText("flows.txt", ",", False), "starting=""10/01/2000"" ending=""09/30/2003""", True)
        ' One missing water year is marked on the original before cloning.
        qz.mdictMissingWY.Add(2001, Nothing)
        qz.MissingDataIdentifiers = New Hashtable From {{"-999", "-999"}}

        Dim copy = CType(qz.Clone(), QZData)
        ' Clearing the copy's dictionary must leave the original's entry for 2001 in place.
        copy.mdictMissingWY.Clear()

        Assert.Equal({2001}, qz.mdictMissingWY.Keys.Cast(Of Integer))
    End Sub

    <Fact>
    Public Sub DssRecordWithNoRatingCurveSettingReadsTheStageSeries()
        ' Shared A, B and F parts and no RatingCurve: no curve is found, so stage is the series.
        Dim input = Path.Combine(WorkFolder, "input.dss")
        WriteDaily(input, "/RIVER/AT GAUGE/FLOW//1DAY/OBS/", AddressOf Flow)
        WriteDaily(input, "/RIVER/AT GAUGE/STAGE//1DAY/OBS/", AddressOf Stage)
        Dim output = Path.Combine(WorkFolder, "out.dss")
        ' No RatingCurve attribute is given at all.
        Dim qz = Record(input, "Apart=""RIVER"" Bpart=""AT GAUGE"" Fpart=""OBS"" CpartFlow=""FLOW"" CpartStage=""STAGE"" " &
                        "starting=""10/01/2001"" ending=""09/30/2002""")

        qz.Populate(WorkFolder, output)

        Assert.Equal(Framed(#10/1/2001#, #9/30/2002#, AddressOf Stage), ReadDaily(output, "/RIVER/AT GAUGE/STAGE//1DAY/OBS/", #9/30/2001#, 367))
    End Sub
End Class
