Imports System.Reflection
Imports System.Windows.Forms
Imports H5Assist
Imports HecLib

''' <summary>
''' Time-series records imported from HDF5 model output. Data/hdf5/run1.h5 holds /Results/Dates (49 hourly
''' date strings, 01/01/2020 00:00 to 01/03/2020 00:00), /Results/Flow (Double, 49 steps x 2 locations:
''' location c at step i is 10(c+1)+i, except -99 at step 30 of location 1), /Results/Stage (Single, c+i/4),
''' /Results/Counts64 and /Counts32 (2 x 3, row r column c is 10r+c+1). run2.h5 carries the run on from
''' 01/03/2020 00:00 (the shared step) to 01/05/2020 00:00: Dates and Flow, with 0.5 added.
''' </summary>
Public Class Hdf5Tests
    Inherits EngineTest

    ''' <summary>
    ''' Built from the program's start-up folder, so the data files must sit under Data\hdf5 beside
    ''' the running assembly; ProjectLocation writes this path into the XML, which is why it has to
    ''' be a shared field.
    ''' </summary>
    Private Shared ReadOnly Run1 As String = Path.Combine(Application.StartupPath, "Data", "hdf5", "run1.h5")
    Private Shared ReadOnly Run2 As String = Path.Combine(Application.StartupPath, "Data", "hdf5", "run2.h5")

    ''' <summary>A FileLocations element as a project file stores an HDF5 import of run1.h5.</summary>
    Private Shared Function ProjectLocation(Optional tsType As Integer = 1, Optional useDaily As Integer = 0) As XmlElement
        ' The optional ts_type and use_daily land in TimeSeriesValues; the other settings are
        ' fixed. use_transition_for_time_link="true" reads back as TransitionType.Last, and Start
        ' and End carry row numbers with enabled="false", so the values are stored but not applied
        ' until a test switches them on.
        Dim doc As New XmlDocument
        doc.LoadXml(
$"<FileLocations active=""true"" reference=""false"" ID=""5"" is_hdf_import=""true""><Identifier>A1</Identifier><TimeSeriesRecordFile>x</TimeSeriesRecordFile>
<HDF5Import><Input use_time_link_multiple_hdf_files=""false"">
 <FlowRegimeInputFiles use_transition_for_time_link=""true"" use_skip_first=""false"" number_time_steps=""1""><FlowRegimeInputFile pathname=""{Run1}""/><FlowRegimeInputFile pathname=""{Run2}""/></FlowRegimeInputFiles>
 <DateAndTime use_table_in_hdf=""true""><HDFTable table_name=""/Results/Dates"" rows=""49"" cols=""1"" table_type=""String""><ColumnRow><Start enabled=""false"">2</Start><End enabled=""false"">40</End></ColumnRow></HDFTable>
  <SpecifyStartAndEnd><DateTimes starting=""01/01/2020 0630"" ending=""01/02/2020 0000""/><Interval minutes=""360""/></SpecifyStartAndEnd></DateAndTime>
 <TimeSeriesTables value=""1""><Table table_name=""/Results/Flow"" data_type=""Flow"" units=""cfs"" rows=""49"" cols=""2"" table_type=""Double""/><Table table_name=""/Results/Stage"" data_type=""Stage"" units=""ft"" rows=""49"" cols=""2"" table_type=""Single""/></TimeSeriesTables>
 <TimeSeriesValues ts_type=""{tsType}"" use_daily=""{useDaily}""><ColumnRows userows=""false"" useall=""false""><Selections><Selection value=""1""/></Selections><StartOnColumnRow enabled=""true"" value=""1""/></ColumnRows>
  <MissingDataIdentifiers enabled=""true""><Value>-99</Value></MissingDataIdentifiers></TimeSeriesValues></Input>
<FlowRegimeNaming><Prefix>Q</Prefix><Suffix use_hdf_label=""true"" value=""3""/><PeriodOfRecord><Starting enabled=""true"">01/01/2020 00:00:00</Starting><Ending enabled=""false"">01/03/2020 00:00:00</Ending></PeriodOfRecord>
 <AssociateWithGroup enabled=""true"" group_id=""4"" group_name=""north""/></FlowRegimeNaming>
<LimitArrays enabled=""true""><Selections><Selection value=""1""/></Selections></LimitArrays></HDF5Import></FileLocations>")
        ' Returns the FileLocations element itself, because ReadSpecsFrom expects that element
        ' rather than the document.
        Return doc.DocumentElement
    End Function

    ''' <summary>
    ''' ReadSpecsFrom also sets the record's HDF5 flag and takes its record file from the first
    ''' input file (run1.h5), as the first test asserts.
    ''' </summary>
    Private Shared Function ProjectRecord(Optional tsType As Integer = 1, Optional useDaily As Integer = 0) As QZData
        Dim q As New QZData
        q.ReadSpecsFrom(ProjectLocation(tsType, useDaily))
        Return q
    End Function

    ''' <summary>
    ''' Reads the date strings through the same reader the import uses and copies them to an array,
    ''' so tests can index and Skip them.
    ''' </summary>
    Private Shared Function Dates(file As String) As Date()
        Return New HDF5Transform().ReadHDF5OneDateDataset(file, "/Results/Dates").ToArray
    End Function

    Private Shared Function Column(file As String, table As String, col As Integer) As Double()
        ' The reader returns its columns keyed by column index, so indexing the result with col
        ' picks out the requested column as Double values.
        Return ModHDF5.ReadColumnDataRange(file, table, col, 1, "Double")(col)
    End Function

    ''' <summary>FillHDFDict of the locations first to last into a new dictionary.</summary>
    Private Shared Function Fill(imp As HDF5Import, first As Long, last As Long) As SortedDictionary(Of Long, Double())
        ' The third argument lists the location range first..last under key 0, and the last
        ' argument selects that key. Fill(imp, 0, 1) yields keys 0 and 1, and Fill(imp, 1, 2)
        ' yields keys 1 and 2, so both ends are included.
        Dim dict As New SortedDictionary(Of Long, Double())
        ModHDF5.FillHDFDict(imp, dict, New Dictionary(Of Integer, List(Of Long)) From {{0, New List(Of Long) From {first, last}}}, 0)
        Return dict
    End Function

    ''' <summary>The daily array (msngQ or msngZ) of a record and the day number of its first element.</summary>
    Private Shared Function DailyArray(q As QZData, field As String, ByRef firstDay As Integer) As Double()
        ' The arrays are non-public instance fields of QZData, so reflection is the only way to
        ' read them; a renamed field makes GetField return Nothing and the call fails. The lower
        ' bound of dimension 0 is the day number that QZData.GetDays gives for the first day.
        Dim a = CType(GetType(QZData).GetField(field, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(q), TimeLineArray)
        firstDay = a.GetLowerBound(0)
        Return a.DataArray
    End Function

    ''' <summary>
    ''' The buffer holds exactly count values. The asserts require ZOPEN to return 0 and ZRRTSD to
    ''' report count values read, so a short or absent record fails here and not later on a wrong
    ''' value.
    ''' </summary>
    Private Shared Function ReadDss(file As String, pathname As String, start As Date, count As Integer) As Double()
        Dim values(count - 1) As Double, units As String = "", type As String = "", status As Integer
        ' Using closes the DSS file even when an assert throws, leaving it free for the next
        ' reader.
        Using dss As New HecDssFile
            Assert.Equal(0, dss.ZOPEN(file))
            Assert.Equal(count, dss.ZRRTSD(pathname, start, values, units, type, 0, status))
        End Using
        Return values
    End Function

    <Fact>
    Public Sub ProjectFileKeepsTheImportSettings()
        ' tsType 1 and useDaily 2 should read back as PeriodAverage and the Min transform, and be
        ' written back as the same numbers further down.
        Dim q = ProjectRecord(tsType:=1, useDaily:=2)
        Dim imp = q.HDF5ImportObj
        Assert.True(q.IsHDF5Import)
        Assert.Equal(Run1, q.TSRecordFile)
        Assert.Equal(HDF5Import.TransitionType.Last, imp.FlowRegimeInputFilesTransitionType)
        Assert.Equal(HDF5Import.TSType.PeriodAverage, imp.InputTimeSeriesValues.TimeSeriesType)
        Assert.Equal(HDF5Import.TransFormType.Min, imp.InputTimeSeriesValues.TimeSeriesTransformType)
        ' The start "01/01/2020 0630" has no colon, yet parses to 06:30.
        Assert.Equal(#1/1/2020 6:30:00 AM#, imp.InputSpecifyStartAndEndStarting)
        ' A disabled row bound still keeps its value (2), so enabling it later applies the stored
        ' row.
        Assert.False(imp.InputDateAndTimeHDFTableNameColumnRowUseStart)
        Assert.Equal(2L, imp.InputDateAndTimeHDFTableNameColumnRowStart)
        Assert.Equal({"Single"}, imp.InputTimesSeriesTables.Skip(1).Select(Function(t) t.TableType))
        Assert.Equal({"-99"}, imp.InputTimeSeriesValues.MissingDataIdentifiers)
        Assert.Equal(#1/1/2020#, imp.FlowRegimeNaming.PeriodOfRecordStarting)
        Assert.Equal({1L}, imp.ListLimitArraysSelectedColsRows)

        ' Saved and read again, the settings come back the same, enum numbers included.
        Dim saved = imp.AsXML()
        ' AsXML has to write the enums back as their numbers ("1", "2"), not as names; otherwise
        ' an older reader of the project file would get different settings.
        Dim values = CType(saved.SelectSingleNode("Input/TimeSeriesValues"), XmlElement)
        Assert.Equal("1", values.GetAttribute("ts_type"))
        Assert.Equal("2", values.GetAttribute("use_daily"))
        ' The round trip goes through the whole record's XML, so QZData has to save its HDF5 part
        ' in the same shape ReadSpecsFrom reads.
        Dim again As New QZData
        again.ReadSpecsFrom(q.AsXML())
        Assert.Equal(saved.OuterXml, again.HDF5ImportObj.AsXML().OuterXml)

        ' A clone carries the same settings and shares no list with the original.
        Dim copy = CType(imp.Clone, HDF5Import)
        Assert.Equal(saved.OuterXml, copy.AsXML().OuterXml)
        copy.FlowRegimeInputFiles.Add("other.h5")
        copy.InputTimesSeriesTables(0).Name = "/Other"
        copy.InputTimeSeriesValues.MissingDataIdentifiers.Clear()
        copy.ListLimitArraysSelectedColsRows.Clear()
        Assert.Equal(saved.OuterXml, imp.AsXML().OuterXml)
    End Sub

    <Fact>
    Public Sub CompoundFlowRegimesLoadTheirMultivariateAnalysis()
        ' numerical_method 2 should map to the Mean method, and the pairing becomes a nested
        ' lookup: outer key ID_FR 1, inner key ID_FR 2, value ID_Rel 3.
        Dim doc As New XmlDocument
        doc.LoadXml("<EcoValueSummation><CompoundFlowRegimes apply_paired_dataset=""true"" output_totals=""false"" report_parts=""false"" multivariate_analysis=""true"">
<MultivariateAnalysis numerical_method=""2""><Pairings><FlowRegime ID_FR=""1""><Pairing ID_FR=""2"" ID_Rel=""3""/></FlowRegime></Pairings></MultivariateAnalysis></CompoundFlowRegimes></EcoValueSummation>")
        Dim regimes As New CompoundFlowRegime
        regimes.AsXML(doc.DocumentElement)
        Assert.True(regimes.IsMultivariateAnalysis)
        Assert.Equal(MultivariateAnalysis.NumericalMethodType.Mean, regimes.MultivariateAnalysis.NumricalMethod)
        Assert.Equal(3, regimes.MultivariateAnalysis.Pairings.FlowRegimes(1)(2))
    End Sub

    <Fact>
    Public Sub SettingsMissingFromOlderProjectFilesTakeTheirDefaults()
        ' Strips what an older project file lacks: the LimitArrays and ColumnRow elements, every
        ' attribute of FlowRegimeInputFiles and of DateTimes, and the enabled flag of the
        ' missing-data list.
        Dim location = ProjectLocation()
        Dim import = location.SelectSingleNode("HDF5Import")
        ' ToList takes a snapshot before anything is removed, so the removals cannot disturb the
        ' node list being walked.
        For Each node In import.SelectNodes("LimitArrays|Input/DateAndTime/HDFTable/ColumnRow|Input/FlowRegimeInputFiles/@*|Input/DateAndTime/SpecifyStartAndEnd/DateTimes/@*|Input/TimeSeriesValues/MissingDataIdentifiers/@enabled").Cast(Of XmlNode).ToList
            ' An attribute's ParentNode is Nothing in System.Xml, so an attribute has to be
            ' removed through its owner element.
            If TypeOf node Is XmlAttribute Then CType(node, XmlAttribute).OwnerElement.RemoveAttribute(node.Name) Else node.ParentNode.RemoveChild(node)
        Next
        Dim q As New QZData
        q.ReadSpecsFrom(location)
        Dim imp = q.HDF5ImportObj
        ' With their attributes gone, skipping the transition step defaults on, while array limits
        ' and missing-data identifiers default off.
        Assert.Equal({True, False, False}, {imp.UseFlowRegimeInputFilesTransitionSkip, imp.LimitArraysOuput, imp.InputTimeSeriesValues.UseMissingDataIdentifiers})
        Assert.Equal(HDF5Import.TransitionType.First, imp.FlowRegimeInputFilesTransitionType)
        Assert.Equal(1, imp.FlowRegimeInputFilesNumberOfTimeStepsToSkip)
        ' The absent ColumnRow gives a start row of 0 and the absent DateTimes a start of
        ' Date.MinValue; the files, whose elements stay, are still read.
        Assert.Equal(0L, imp.InputDateAndTimeHDFTableNameColumnRowStart)
        Assert.Equal(Date.MinValue, imp.InputSpecifyStartAndEndStarting)
        Assert.Empty(imp.ListLimitArraysSelectedColsRows)
        Assert.Equal({Run1, Run2}, imp.FlowRegimeInputFiles)
    End Sub

    <Fact>
    Public Sub DatesComeFromTheDateTableOfOneOrOfSeveralTimeLinkedFiles()
        ' With use_table_in_hdf true and the row bounds disabled, the dates are the 49 hourly
        ' entries of /Results/Dates.
        Dim imp = ProjectRecord().HDF5ImportObj
        Dim t As New HDF5Transform
        Dim one = t.GetDatesHDF5Import(imp)
        Assert.Equal(49, one.Count)
        Assert.Equal(#1/1/2020#, one.First)
        Assert.Equal(#1/1/2020 1:00:00 AM#, one(1))
        Assert.Equal(#1/3/2020#, one.Last)

        ' Two runs that share the step 01/03/2020 00:00 give one hourly run of 49 + 48 dates, the
        ' shared step skipped in the second file (First) or in the first file (Last).
        imp.UseTimeLinkMultipleHDFFiles = True
        ' Either transition type gives 97 dates: 49 + 49 less the one shared step, taken from
        ' either run. The last date is the end of run 2.
        For Each kind In {HDF5Import.TransitionType.First, HDF5Import.TransitionType.Last}
            imp.FlowRegimeInputFilesTransitionType = kind
            Dim linked = t.GetDatesHDF5Import(imp)
            Assert.Equal(97, linked.Count)
            Assert.Equal(#1/1/2020#, linked.First)
            Assert.Equal(#1/5/2020#, linked.Last)
        Next
    End Sub

    <Fact>
    Public Sub DatesComeFromStartEndAndIntervalAndAreTrimmedToTheRowRange()
        Dim imp = ProjectRecord().HDF5ImportObj
        Dim t As New HDF5Transform
        ' From 06:30 to midnight every 360 minutes: a start off the hour moves on to the next boundary.
        imp.InputDateAndTimeUseHDFTable = False
        ' The start is 06:30 with a 360-minute interval. It moves on to 12:00, then 18:00 and the
        ' closing midnight, which is the end and is kept.
        Assert.Equal({#1/1/2020 12:00:00 PM#, #1/1/2020 6:00:00 PM#, #1/2/2020#}, t.GetDatesHDF5Import(imp))

        ' Rows 2 to 40 of the date table.
        imp.InputDateAndTimeUseHDFTable = True
        imp.InputDateAndTimeHDFTableNameColumnRowUseStart = True
        imp.InputDateAndTimeHDFTableNameColumnRowUseEnd = True
        Dim rows = t.GetDatesHDF5Import(imp)
        Assert.Equal(39, rows.Count)
        Assert.Equal(#1/1/2020 2:00:00 AM#, rows.First)
        Assert.Equal(#1/2/2020 4:00:00 PM#, rows.Last)
    End Sub

    <Fact>
    Public Sub ConvertToDailyGivesEachDayItsMeanMaximumOrMinimum()
        ' Location 0 is 10 + i at hour i: the day ending 01/02 holds hours 1 to 24 (11 to 34), the
        ' day ending 01/03 hours 25 to 48; instantaneous means weigh the two end points by half.
        Dim t As New HDF5Transform
        ' d.First and d.Last span the whole run, and the lambda fixes everything except the
        ' transform and the series type.
        Dim d = Dates(Run1), v = Column(Run1, "/Results/Flow", 0)
        Dim daily = Function(kind As HDF5Transform.TransFormType, ts As HDF5Transform.TSType) t.ConvertToDaily(d.First, d.Last, d, v, kind, ts).ToArray
        Dim expect = Function(a As Double, b As Double) {New KeyValuePair(Of Date, Double)(#1/2/2020#, a), New KeyValuePair(Of Date, Double)(#1/3/2020#, b)}
        ' Instantaneous mean is a trapezoid over hours 0 to 24: (10 + 34) / 2 = 22, and over hours
        ' 24 to 48 it is (34 + 58) / 2 = 46. The period-average mean of hours 1 to 24 is (11 + 34)
        ' / 2 = 22.5, and of hours 25 to 48 it is 46.5.
        Assert.Equal(expect(22, 46), daily(HDF5Transform.TransFormType.Mean, HDF5Transform.TSType.Instantaneous))
        Assert.Equal(expect(22.5, 46.5), daily(HDF5Transform.TransFormType.Mean, HDF5Transform.TSType.PeriodAverage))
        ' The instantaneous maximum is the midnight closing each day (hours 24 and 48: 34, 58).
        ' The period-average minimum is each day's first hour (hours 1 and 25: 11, 35).
        Assert.Equal(expect(34, 58), daily(HDF5Transform.TransFormType.Max, HDF5Transform.TSType.Instantaneous))
        Assert.Equal(expect(11, 35), daily(HDF5Transform.TransFormType.Min, HDF5Transform.TSType.PeriodAverage))
        ' An end at noon closes at the midnight ending its day.
        Assert.Equal({22.5}, t.ConvertToDaily(d.First, #1/1/2020 12:00:00 PM#, d, v, HDF5Transform.TransFormType.Mean, HDF5Transform.TSType.PeriodAverage).Values)
        ' TransFormType.None is refused with an Exception whose message is the "01212" text
        ' followed by a full stop.
        Dim ex = Assert.Throws(Of Exception)(Function() daily(HDF5Transform.TransFormType.None, HDF5Transform.TSType.Instantaneous))
        Assert.Equal(DefaultText("01212") & ".", ex.Message)
    End Sub

    <Fact>
    Public Sub MissingValuesBlankTheirDayUnlessTheTransformSkipsThem()
        ' Location 1 is 20 + i with -99 at hour 30 (day ending 01/03).
        Dim t As New HDF5Transform
        Dim d = Dates(Run1), v = Column(Run1, "/Results/Flow", 1)
        Dim missing As New List(Of Double) From {-99}
        ' Day 1 (hours 1 to 24, values 21 to 44) averages 32.5. Day 2 holds the -99, so the whole
        ' day becomes -901.
        Dim mean = t.ConvertToDaily(d.First, d.Last, d, v, HDF5Transform.TransFormType.Mean, HDF5Transform.TSType.PeriodAverage, missing)
        Assert.Equal({32.5, -901}, mean.Values)
        ' With the last argument False the -99 is not screened out: it is the lowest value on day
        ' 2 and comes back as is. Day 1's minimum is 21, not the midnight 20, so the opening
        ' midnight is not counted here.
        Dim low = t.ConvertToDaily(d.First, d.Last, d, v, HDF5Transform.TransFormType.Min, HDF5Transform.TSType.Instantaneous, missing, False)
        Assert.Equal({21.0, -99}, low.Values)

        ' Told to handle missing data, the transforms leave the -901 out of the day, even as its
        ' first hour (hours 25 to 48 hold 45 to 68).
        v(25) = -901 : v(30) = -901
        ' Hours 25 to 48 sum to (45 + 68) × 12 = 1356. Leaving out 45 and 50 leaves 22 values, so
        ' the mean is (1356 - 95) / 22.
        Assert.Equal({32.5, (1356 - 45 - 50) / 22}, t.TransformFromAverageTo(d, v, 60, 1440, True).Values)
        ' The maximum of day 2 is 68 and the minimum 46 (hour 26), since hour 25 is skipped.
        Assert.Equal({44.0, 68}, t.TransformFromUseMax(d, v, 60, 1440, True).Values)
        Assert.Equal({21.0, 46}, t.TransformFromUseMin(d, v, 60, 1440, True).Values)
        ' This transform takes no flag for missing data: day 1 is (20 + 44) / 2 = 32, and day 2
        ' stays -901.
        Assert.Equal({32.0, -901}, t.TransformFromInstantaneousAverageTo(d, v, 60).Values)
    End Sub

    <Fact>
    Public Sub ADayWithoutSamplesIsMissingInEveryTransform()
        ' Location 0 as in ConvertToDailyGivesEachDayItsMeanMaximumOrMinimum, the second day moved one day on.
        Dim t As New HDF5Transform
        Dim d = Dates(Run1), v = Column(Run1, "/Results/Flow", 0)
        ' The first 25 dates (hours 0 to 24) are kept and the rest are moved a day later, so the
        ' values stay in place but the middle day gets no dates.
        Dim gap = d.Take(25).Concat(d.Skip(25).Select(Function(x) x.AddDays(1))).ToArray
        ' The keys cover every day from the first to the last date, so the empty day still has a
        ' key.
        Dim result = t.TransformFromInstantaneousAverageTo(gap, v, 60)
        Assert.Equal({#1/2/2020#, #1/3/2020#, #1/4/2020#}, result.Keys)
        ' Instantaneous means also miss the day after, which has no opening sample at midnight.
        Assert.Equal({22.0, -901, -901}, result.Values)
        ' The period transforms fill day 3 from the moved hours 25 to 48 (mean 46.5, max 58, min
        ' 35), and the empty day gets -901.
        Assert.Equal({22.5, -901, 46.5}, t.TransformFromAverageTo(gap, v, 60).Values)
        Assert.Equal({34.0, -901, 58}, t.TransformFromUseMax(gap, v, 60).Values)
        Assert.Equal({11.0, -901, 35}, t.TransformFromUseMin(gap, v, 60).Values)
    End Sub

    <Fact>
    Public Sub SeriesStartingOneStepAfterMidnightKeepsItsFirstDayForPeriodValues()
        Dim t As New HDF5Transform
        ' Dates and values both drop the first midnight, so they stay aligned and start at hour 1.
        Dim d = Dates(Run1).Skip(1).ToArray, v = Column(Run1, "/Results/Flow", 0).Skip(1).ToArray
        ' ConvertToDaily keeps day 1 for period averages, since hours 1 to 24 are all still there
        ' (22.5).
        Assert.Equal({22.5, 46.5}, t.ConvertToDaily(d.First, d.Last, d, v, HDF5Transform.TransFormType.Mean, HDF5Transform.TSType.PeriodAverage).Values)
        ' Instantaneous means need the value at midnight, so the first day is dropped.
        Assert.Equal({46.0}, t.ConvertToDaily(d.First, d.Last, d, v, HDF5Transform.TransFormType.Mean, HDF5Transform.TSType.Instantaneous).Values)
        ' Called on such a series, the transforms start their days at the next midnight.
        Assert.Equal({#1/3/2020#}, t.TransformFromAverageTo(d, v, 60).Keys)
        Assert.Equal({46.0}, t.TransformFromInstantaneousAverageTo(d, v, 60).Values)

        ' The period shown for such an import runs from its first to its last whole day.
        Dim imp = ProjectRecord().HDF5ImportObj
        ' Start row 1 drops the opening midnight from the hourly dates, so they run from 01:00 to
        ' the final midnight.
        imp.InputDateAndTimeHDFTableNameColumnRowUseStart = True
        imp.InputDateAndTimeHDFTableNameColumnRowStart = 1
        Dim first As Date, last As Date
        ' The displayed period is given as day starts: the first day (hours 1 to 24) and the
        ' second day (hours 25 to 48).
        ModHDF5.GetHDF5StartEndDatesForDisplay(first, last, imp)
        Assert.Equal({#1/1/2020#, #1/2/2020#}, {first, last})
        ' Six-hourly dates from 01:00 (the first trimmed) have no midnight: the period shown is their
        ' first to last date.
        imp.InputDateAndTimeUseHDFTable = False
        imp.InputSpecifyStartAndEndStarting = #1/1/2020 1:00:00 AM#
        imp.InputSpecifyStartAndEndEnding = #1/3/2020#
        ModHDF5.GetHDF5StartEndDatesForDisplay(first, last, imp)
        Assert.Equal({#1/1/2020 7:00:00 AM#, #1/2/2020 7:00:00 PM#}, {first, last})
    End Sub

    <Fact>
    Public Sub FillHDFDictReadsEachLocationByColumnsOrByRows()
        Dim imp = ProjectRecord().HDF5ImportObj
        Dim table = imp.InputTimesSeriesTables(0)
        ' By default the columns are the locations: location 1 is column 1 with its 49 steps, 20 +
        ' i.
        Dim dict = Fill(imp, 0, 1)
        Assert.Equal({0L, 1L}, dict.Keys)
        Assert.Equal(49, dict(1).Length)
        Assert.Equal({20.0, 21, 22}, dict(1).Take(3))

        ' Rows of the stage table as locations (Single).
        imp.InputTimeSeriesValues.ColumnRowsUseRows = True
        table.Name = "/Results/Stage" : table.TableType = "Single"
        dict = Fill(imp, 1, 2)
        Assert.Equal({1L, 2L}, dict.Keys)
        ' Row 1 of Stage holds c + 1/4 for c = 0 and 1, so 0.25 and 1.25, widened from Single to
        ' Double.
        Assert.Equal({0.25, 1.25}, dict(1))
        Using r As New H5Reader(Run1)
            Assert.Equal({0.25F, 1.25F}, ModHDF5.HDFReadRowSingle(r, "/Results/Stage", 1))
        End Using

        ' Long and Integer tables, 2 x 3: row r, column c holds 10r + c + 1.
        For Each type In {"Long", "Integer"}
            ' The same table is read as rows and then as columns. Row 1 is 11, 12, 13; column 2 is
            ' 3 (row 0) and 13 (row 1).
            table.Name = "/Results/Counts" & If(type = "Long", "64", "32") : table.TableType = type
            imp.InputTimeSeriesValues.ColumnRowsUseRows = True
            dict = Fill(imp, 0, 1)
            Assert.Equal({0L, 1L}, dict.Keys)
            Assert.Equal({11.0, 12, 13}, dict(1))
            imp.InputTimeSeriesValues.ColumnRowsUseRows = False
            dict = Fill(imp, 1, 2)
            Assert.Equal({1L, 2L}, dict.Keys)
            Assert.Equal({3.0, 13}, dict(2))
        Next
    End Sub

    <Fact>
    Public Sub FillHDFDictJoinsTimeLinkedFilesKeepingTheSharedStepOnce()
        Dim imp = ProjectRecord().HDF5ImportObj
        imp.UseTimeLinkMultipleHDFFiles = True
        ' Run 1 ends at 10 + 48 = 58 for location 0; run 2 repeats that step as 58.5 and goes on 59.5.
        imp.FlowRegimeInputFilesTransitionType = HDF5Import.TransitionType.First
        ' First keeps run 1's shared step (58 at index 48) and drops run 2's copy, so run 2's next
        ' step, 59.5, follows. 49 + 48 = 97 values, ending at run 2's step 48: 58 + 48 + 0.5 =
        ' 106.5.
        Dim dict = Fill(imp, 0, 1)
        Assert.Equal(97, dict(0).Length)
        Assert.Equal({57.0, 58, 59.5}, dict(0).Skip(47).Take(3))
        Assert.Equal(106.5, dict(0).Last)

        imp.FlowRegimeInputFilesTransitionType = HDF5Import.TransitionType.Last
        ' Last drops run 1's shared step instead. For location 1, index 47 is 67, and index 48 is
        ' run 2's 68.5.
        dict = Fill(imp, 0, 1)
        Assert.Equal(97, dict(1).Length)
        Assert.Equal({67.0, 68.5, 69.5}, dict(1).Skip(47).Take(3))

        ' With no skip both copies of the shared step stay (58, then 58.5), which gives 98 values.
        imp.UseFlowRegimeInputFilesTransitionSkip = False
        dict = Fill(imp, 0, 1)
        Assert.Equal(98, dict(0).Length)
        Assert.Equal({58.0, 58.5}, dict(0).Skip(48).Take(2))
    End Sub

    ''' <summary>
    ''' Reads the flow and stage tables of run1.h5 for location 1 into a record named after it, as the
    ''' calling program does, and populates it with daily records in Arrays.dss, the cache and Output.dss.
    ''' </summary>
    Private Function PopulateLocation1(ByRef q As QZData) As QZData
        ' The flow and stage dictionaries are read with the location's settings, then passed to
        ' PopulateFromHDF5 alongside the record.
        Dim source = ProjectRecord()
        Dim imp = source.HDF5ImportObj
        Dim flow = Fill(imp, 0, 1)
        ' Fill reads the first table, so stage comes from a clone with the table order reversed.
        ' Reversing the source's own list would change the flow settings of the record made from
        ' it.
        Dim stageImport = CType(imp.Clone, HDF5Import)
        stageImport.InputTimesSeriesTables.Reverse()
        Dim stage = Fill(stageImport, 0, 1)

        ' The third argument becomes the record's HDFID, which the next test asserts as 1.
        q = ModHDF5.GetHDF5QZDATA(source, 0, 1)
        Dim first As Date, last As Date
        ' The computed period is passed on to the DSS settings with the DSS pathname parts: B part
        ' "1" and F part "RUN1".
        ModHDF5.GetHDF5StartEndDates(first, last, q.HDF5ImportObj)
        ModHDF5.SetHDF5DSSInfo(q, q.HDF5ImportObj, "1", "RUN1", first, last)
        q.WriteInputToArraysOutput = True
        q.CheckMissing = True
        ' This table of missing-data identifiers, with CheckMissing on, is what turns -99 into
        ' -901 in the daily records; the hourly records keep -99.
        q.MissingDataIdentifiers = New Hashtable From {{"-99", "-99"}}
        Dim dates = New HDF5Transform().GetDatesHDF5Import(q.HDF5ImportObj)
        ' The cache file sits in an Arrays subfolder of the work folder, which ZOPEN needs to
        ' exist.
        Directory.CreateDirectory(Path.Combine(WorkFolder, "Arrays"))
        Using arrays As New HecDssFile, cache As New HecDssFile
            Assert.Equal(0, arrays.ZOPEN(Path.Combine(WorkFolder, "Arrays.dss")))
            Assert.Equal(0, cache.ZOPEN(Path.Combine(WorkFolder, "Arrays", "EFMCache.dss")))
            q.PopulateFromHDF5(WorkFolder, Path.Combine(WorkFolder, "Output.dss"), 1, cache, flow, stage, dates, True, arrays, True, True)
            ' The catalogue is written while the file is still open, and the next test reads its
            ' pathnames.
            arrays.MakeCat(Path.Combine(WorkFolder, "Arrays.dsc"))
        End Using
        Return source
    End Function

    <Fact>
    Public Sub PopulateFromHDF5WritesTheDailyAndStepRecordsOfOneLocation()
        ' Nothing is passed ByRef because PopulateLocation1 assigns the record.
        Dim q As QZData = Nothing
        Dim source = PopulateLocation1(q)
        Assert.Equal("QA1-1", q.TSIdentifier)
        Assert.Equal("A1", q.TSIdentifier_Regime)
        Assert.True(q.IsHDF5Temp)
        Assert.Equal(1L, q.HDFID)
        ' Clearing the record's file list leaves the source's two files in place, so the record
        ' holds its own import object.
        q.HDF5ImportObj.FlowRegimeInputFiles.Clear()
        Assert.Equal(2, source.HDF5ImportObj.FlowRegimeInputFiles.Count)

        ' Location 1: flow 20 + i with -99 (missing) at hour 30, stage 1 + i/4; period averages.
        Dim firstDay As Integer
        ' Period averages of location 1: 32.5 for day 1 and -901 for day 2, which holds the -99.
        ' The array starts at day 1, not day 2.
        Assert.Equal({32.5, -901}, DailyArray(q, "msngQ", firstDay))
        Assert.Equal(QZData.GetDays(#1/1/2020#), firstDay)
        ' Stage 1 + i/4: hours 1 to 24 average (1.25 + 7) / 2 = 4.125, and hours 25 to 48 average
        ' (7.25 + 13) / 2 = 10.125.
        Assert.Equal({4.125, 10.125}, DailyArray(q, "msngZ", firstDay))

        ' Skipping ten lines and the first eight characters of each entry leaves only the
        ' pathnames, sorted by part.
        Dim catalogue = File.ReadAllLines(Path.Combine(WorkFolder, "Arrays.dsc")).Skip(10).Select(Function(l) l.Substring(8))
        Assert.Equal({"/QA1-1/1/FLOW//1DAY/RUN1/", "/QA1-1/1/FLOW//1HOUR/RUN1/", "/QA1-1/1/STAGE//1DAY/RUN1/", "/QA1-1/1/STAGE//1HOUR/RUN1/"}, catalogue)
        Dim arrays = Path.Combine(WorkFolder, "Arrays.dss")
        Dim steps = ReadDss(arrays, "/QA1-1/1/FLOW//1HOUR/RUN1/", #1/1/2020#, 49)
        ' The hourly record keeps the raw -99 at step 30, and step 48 is 20 + 48 = 68.
        Assert.Equal({20.0, -99, 68}, {steps(0), steps(30), steps(48)})
        ' Step 45 of the stage is 1 + 45/4 = 12.25.
        Assert.Equal(12.25, ReadDss(arrays, "/QA1-1/1/STAGE//1HOUR/RUN1/", #1/1/2020#, 49)(45))
        ' All three files must hold the same daily records. They are read from one minute after
        ' the first midnight, and each value stands for the day it closes.
        For Each file In {arrays, Path.Combine(WorkFolder, "Arrays", "EFMCache.dss"), Path.Combine(WorkFolder, "Output.dss")}
            Assert.Equal({32.5, -901}, ReadDss(file, "/QA1-1/1/FLOW//1DAY/RUN1/", #1/1/2020 12:01:00 AM#, 2))
            Assert.Equal({4.125, 10.125}, ReadDss(file, "/QA1-1/1/STAGE//1DAY/RUN1/", #1/1/2020 12:01:00 AM#, 2))
        Next
    End Sub

    <Fact>
    Public Sub DailyModelOutputIsCopiedDayByDayAfterTheRowTrimming()
        ' Dates 01/01 to 01/04 from start, end and a 1440-minute interval, row 0 trimmed; each value
        ' stamped at midnight closes the day before. The name takes suffix 3 + location index 2.
        Dim source = ProjectRecord()
        With source.HDF5ImportObj
            .InputDateAndTimeUseHDFTable = False
            .InputSpecifyStartAndEndStarting = #1/1/2020#
            .InputSpecifyStartAndEndEnding = #1/4/2020#
            .InputSpecifyStartAndEndInterval = 1440
            .InputDateAndTimeHDFTableNameColumnRowUseStart = True
            .InputDateAndTimeHDFTableNameColumnRowStart = 1
            .FlowRegimeNaming.UseHDFLabelforSuffix = False
        End With
        ' Location index 2 with suffix 3 gives QA1-5, since the HDF label is not used for the
        ' suffix.
        Dim q = ModHDF5.GetHDF5QZDATA(source, 2, 8)
        Assert.Equal("QA1-5", q.TSIdentifier)
        ModHDF5.SetHDF5DSSInfo(q, q.HDF5ImportObj, "8", "RUN1", Nothing, Nothing)
        q.WriteInputToArraysOutput = True
        q.CheckMissing = True
        q.MissingDataIdentifiers = New Hashtable From {{"-99", "-99"}}
        ' There are four values for three dates. After row 0 is trimmed the 0 is dropped, and 1,
        ' -99, 3 go with the three dates.
        Dim flow As New SortedDictionary(Of Long, Double()) From {{8, {0, 1, -99, 3}}}
        Dim dates = New HDF5Transform().GetDatesHDF5Import(q.HDF5ImportObj)
        Assert.Equal({#1/2/2020#, #1/3/2020#, #1/4/2020#}, dates)
        Dim arrays = Path.Combine(WorkFolder, "Arrays.dss")
        Using dss As New HecDssFile
            Assert.Equal(0, dss.ZOPEN(arrays))
            ' Flow is passed as stage too, so both the FLOW and STAGE daily records get 1, -901,
            ' 3. No cache and no output file are used here.
            q.PopulateFromHDF5(WorkFolder, "", 8, Nothing, flow, flow, dates, False, dss, True, True)
        End Using
        Dim firstDay As Integer
        ' The first value, stamped at the second midnight, closes the first day, so the array
        ' starts at day 1.
        Assert.Equal({1.0, -901, 3}, DailyArray(q, "msngQ", firstDay))
        Assert.Equal(QZData.GetDays(#1/1/2020#), firstDay)
        ' The steps are days, so no step record is written over the daily records.
        For Each c In {"FLOW", "STAGE"}
            Assert.Equal({1.0, -901, 3}, ReadDss(arrays, $"/QA1-5/8/{c}//1DAY/RUN1/", #1/1/2020 12:01:00 AM#, 3))
        Next
        ' The period stored as shown, 01/01 to 01/03, is a day before the window dates: it starts at
        ' the first window date in it. The stored rating-curve setting stays.
        Dim first As Date, last As Date
        ' For daily dates the displayed period is the first through third day, one day before each
        ' window date. Restricted to it, the record keeps only its first two days.
        ModHDF5.GetHDF5StartEndDatesForDisplay(first, last, q.HDF5ImportObj)
        ' The extra True sets the DSSInfo RatingCurve attribute. The later call to
        ' PopulateFromHDF5 leaves that attribute as it is.
        ModHDF5.SetHDF5DSSInfo(q, q.HDF5ImportObj, "8", "RUN1", first, last, True)
        q.PopulateFromHDF5(WorkFolder, "", 8, Nothing, flow, flow, dates, False, Nothing, False, False)
        Assert.Equal({1.0, -901}, DailyArray(q, "msngQ", firstDay))
        Assert.Equal(QZData.GetDays(#1/1/2020#), firstDay)
        Assert.Equal("true", q.DSSInfo.GetAttribute("RatingCurve"))
    End Sub

    <Fact>
    Public Sub PopulateFromHDF5RefusesStepsItCannotMakeDaysOf()
        Dim source = ProjectRecord()
        Dim q = ModHDF5.GetHDF5QZDATA(source, 0, 0)
        ModHDF5.SetHDF5DSSInfo(q, q.HDF5ImportObj, "0", "RUN1", Nothing, Nothing)
        Dim flow = Fill(source.HDF5ImportObj, 0, 0), stage = Fill(source.HDF5ImportObj, 0, 0)
        Dim populate = Sub(dates As List(Of Date)) q.PopulateFromHDF5(WorkFolder, "", 0, Nothing, flow, stage, dates, False, Nothing, False, False)
        ' The two dates are a week apart, so the step is 10080 minutes. That interval is refused,
        ' and the message ends with it.
        Dim ex = Assert.Throws(Of Exception)(Sub() populate(New List(Of Date) From {#1/1/2020#, #1/8/2020#}))
        Assert.Equal(DefaultText("01219") & " 10080.", ex.Message)
        ' More dates (two linked runs) than values (one run).
        source.HDF5ImportObj.UseTimeLinkMultipleHDFFiles = True
        ex = Assert.Throws(Of Exception)(Sub() populate(New HDF5Transform().GetDatesHDF5Import(source.HDF5ImportObj)))
        Assert.Equal($"{DefaultText("01222")} {DefaultText("01223")} {#1/1/2020#} {#1/3/2020#}.", ex.Message)
        ' q's import was copied before the link was set, so it still reads one run. An end row of
        ' 49 on a 49-row table is refused, and the message carries 48, the last zero-based row.
        q.HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowUseEnd = True
        q.HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowEnd = 49
        ex = Assert.Throws(Of Exception)(Sub() populate(New HDF5Transform().GetDatesHDF5Import(q.HDF5ImportObj)))
        Assert.Equal(DefaultText("01220") & " 48.", ex.Message)
    End Sub

    <Fact>
    Public Sub ReadFromCacheReadsThePopulatedDaysBack()
        Dim populated As QZData = Nothing
        Dim source = PopulateLocation1(populated)
        ' A later run makes the record again over the period shown for the import and reads the cache.
        Dim q = ModHDF5.GetHDF5QZDATA(source, 0, 1)
        Dim first As Date, last As Date
        ModHDF5.GetHDF5StartEndDatesForDisplay(first, last, q.HDF5ImportObj)
        ModHDF5.SetHDF5DSSInfo(q, q.HDF5ImportObj, "1", "RUN1", first, last)
        ' ReadFromCache fills the daily arrays from EFMCache.dss, so the values match those
        ' written there, missing day included.
        q.ReadFromCache(WorkFolder)
        Dim firstDay As Integer
        Assert.Equal({32.5, -901}, DailyArray(q, "msngQ", firstDay))
        Assert.Equal(QZData.GetDays(#1/1/2020#), firstDay)
        Assert.Equal({4.125, 10.125}, DailyArray(q, "msngZ", firstDay))
    End Sub

    <Fact>
    Public Sub CatalogueListsTheGroupsTablesAndAttributesOfAFile()
        Dim doc As New XmlDocument
        ' The crawl writes an XML tree whose root is labelled with the file path. Attributes
        ' become Attribute elements, groups become Group elements, and tables become Dataset
        ' elements carrying their path, type and shape.
        ModHDF5.CrawlThroughUsingHECH5Assist(Run1, doc)
        Dim root = doc.DocumentElement
        Assert.Equal(Run1, root.GetAttribute("label"))
        Assert.Equal("model output", root.SelectSingleNode("Attribute[@name='File Type' and @data_type='String']/@value").Value)
        Dim tables = root.SelectNodes("Group[@label='Results']/Dataset").Cast(Of XmlElement).Select(Function(e) $"{e.GetAttribute("path")} {e.GetAttribute("data_type")} {e.GetAttribute("rows")}x{e.GetAttribute("cols")}")
        ' The datasets come in path order, and the integer tables are reported as Int32 and Int64.
        Assert.Equal({"/Results/Counts32 Int32 2x3", "/Results/Counts64 Int64 2x3", "/Results/Dates String 49x1", "/Results/Flow Double 49x2", "/Results/Stage Single 49x2"}, tables)
        Assert.Equal("cfs", root.SelectSingleNode("Group/Dataset[@label='Flow']/Attribute[@name='Units']/@value").Value)
    End Sub

    <Fact>
    Public Sub ProjectCacheTablesAreMadeCopiedAndReadBack()
        ' GetHDFInfo looks up location 1's time-series ID ("5") in the project and reads the table
        ' named after that ID and the run, /5_R8.
        Dim project As New ModelData
        project.TimeSeriesID(1) = "5"
        project(1).HDF5ImportObj = ProjectRecord().HDF5ImportObj
        Dim db = ModHDF5.GetHDFProjectDatabasePathName(WorkFolder, "P1")
        Using w As New H5Writer(db, True)
            ' The note is written with spaces around it, and it reads back trimmed.
            ModHDF5.HDFCreateDataset(w, "/5_R7", New Dictionary(Of String, String) From {{"Note", " cached "}}, 0, 2)
            ModHDF5.HDFAddRowsSingle(w, "/5_R7", New Single(,) {{0, 1.5}, {1, 2.5}})
            ModHDF5.HDFCreateDataset(w, "/6_R7", New Dictionary(Of String, String), 0, 2)
            ModHDF5.HDFAddRowsSingle(w, "/6_R7", New Single(,) {{0, 7}})
        End Using
        ' Copies each ID's R7 table to the R8 name. ID 9 has no R7 table and is skipped without
        ' error, as the check below shows.
        ModHDF5.CopyHDFTablesIfExist(db, "R7", "R8", New List(Of String) From {"5", "9"})
        Using r As New H5Reader(db)
            Assert.Equal("cached", ModHDF5.HDFGetAttributes(r, "/5_R8")("Note"))
        End Using
        ' Each row of the cached table becomes a pair of location index and value. Units comes
        ' from the import's flow table, and RowColCount "2" is added.
        Dim info = ModHDF5.GetHDFInfo("R8", 1, project, db)
        Assert.Equal({New dValue("0", 1.5), New dValue("1", 2.5)}, info.PairedData)
        Assert.Equal("cfs", info.Attibutes("Units"))
        Assert.Equal("2", info.Attibutes("RowColCount"))
        Using w As New H5Writer(db, False)
            ' The R7 table is deleted so the read below finds no cached table for ID 5.
            ModHDF5.HDFDeleteDataset(w, "/5_R7")
            Assert.False(w.ExistsAsDataset("/9_R8"))
        End Using
        ' Without a cached table of one row a location, each location gets -901.
        Assert.Equal({New dValue("0", -901), New dValue("1", -901)}, ModHDF5.GetHDFInfo("R7", 1, project, db).PairedData)
        project.TimeSeriesID(1) = "6"
        Assert.Equal({New dValue("0", -901), New dValue("1", -901)}, ModHDF5.GetHDFInfo("R7", 1, project, db).PairedData)
    End Sub
End Class
