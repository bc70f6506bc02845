Imports System.Threading.Tasks
Imports System.Windows.Forms

''' <summary>
''' The project file jobs of ModelData: a new project, its parts edited through the project, the
''' combo boxes, reading a project file, writing it back and the result documents a run writes into.
''' Data/project/river.xml holds one of each part the reader knows.
''' </summary>
Public Class ProjectTests
    Inherits EngineTest

    ''' <summary>
    ''' Resolved against the test program's startup folder, so the data folder has to sit beside the
    ''' test assembly. Tests only read this shared file; every file a test writes goes into
    ''' WorkFolder.
    ''' </summary>
    Private Shared ReadOnly RiverFile As String = Path.Combine(Application.StartupPath, "Data", "project", "river.xml")

    ''' <summary>
    ''' Any exception raised by ReadFrom reaches the caller unchanged. ReadError depends on this to
    ''' see the project's own error number.
    ''' </summary>
    Private Shared Function Load(fileName As String) As ModelData
        Dim project As New ModelData
        project.ReadFrom(fileName)
        Return project
    End Function

    ''' <summary>
    ''' Runs a job that writes through AsXML on another thread: a failure inside AsXML ends in a message
    ''' box, which would block the test run forever, so a job that does not return in time fails the test.
    ''' </summary>
    Private Shared Function Bounded(Of T)(job As Func(Of T)) As T
        ' Task.Run moves the job off the test thread, so a blocking message box stops only the
        ' worker and not the test run.
        Dim run = Task.Run(job)
        ' Wait returns False after 60 seconds and the assert then fails the test. If the job
        ' throws, Wait rethrows the error wrapped in an AggregateException, so the test fails with
        ' that error instead.
        Assert.True(run.Wait(TimeSpan.FromSeconds(60)), "AsXML did not return (a message box?)")
        ' Result is read only after a successful wait, so it never blocks here.
        Return run.Result
    End Function

    ''' <summary>
    ''' WriteTo returns nothing, so the lambda returns True only to satisfy the Func(Of T) that
    ''' Bounded takes.
    ''' </summary>
    Private Shared Sub Write(project As ModelData, fileName As String)
        Bounded(Function()
                    project.WriteTo(fileName)
                    Return True
                End Function)
    End Sub

    ''' <summary>Writes the project into the work folder and reads the file into a new project.</summary>
    Private Function Reload(project As ModelData) As ModelData
        ' The file name is fixed, so each call within a test overwrites the previous save. The
        ' returned project is built fresh from the file, so asserts on it check what the file
        ' carried, not the objects edited in memory.
        Dim fileName = Path.Combine(WorkFolder, "saved.xml")
        Write(project, fileName)
        Return Load(fileName)
    End Function

    ''' <summary>
    ''' The XML of a file as names, sorted attributes and text only: comments, processing instructions,
    ''' whitespace and the written form of empty elements do not count.
    ''' </summary>
    Private Shared Function Canon(fileName As String) As String
        ' Only the root element is passed on. Anything outside it, such as the declaration or an
        ' xml-stylesheet processing instruction, never enters the comparison.
        Dim doc As New XmlDocument
        doc.Load(fileName)
        Return Canon(doc.DocumentElement)
    End Function

    ''' <summary>
    ''' Works recursively, one element at a time. For example, &lt;a y="2" x="1"&gt;&lt;b/&gt;
    ''' &lt;/a&gt; comes out as &lt;a x="1" y="2"&gt;&lt;b&gt;&lt;/b&gt;&lt;/a&gt;.
    ''' </summary>
    Private Shared Function Canon(elt As XmlElement) As String
        Dim text As New Text.StringBuilder("<" & elt.Name)
        ' Sorting by name means two writers that emit the same attributes in different orders
        ' still compare equal.
        For Each a In elt.Attributes.Cast(Of XmlAttribute).OrderBy(Function(x) x.Name)
            text.Append($" {a.Name}=""{a.Value}""")
        Next
        text.Append(">")
        ' Whitespace nodes are XmlWhitespace, not XmlText, and comments are XmlComment, so both
        ' fall through the two tests below and are dropped.
        For Each child As XmlNode In elt.ChildNodes
            If TypeOf child Is XmlElement Then
                text.Append(Canon(DirectCast(child, XmlElement)))
            ElseIf TypeOf child Is XmlText Then
                ' Text is appended as it stands, without escaping. The result is only compared as
                ' a string and never parsed again.
                text.Append(child.Value)
            End If
        Next
        ' An end tag is always written, which makes <b/> and <b></b> give the same text.
        Return text.Append("</").Append(elt.Name).Append(">").ToString
    End Function

    ''' <summary>
    ''' Values come out in the dictionary's insertion order. Asserts that use this helper therefore
    ''' also check the order in which the project keeps its names.
    ''' </summary>
    Private Shared Function Names(dict As Specialized.OrderedDictionary) As String()
        Return dict.Values.Cast(Of String).ToArray
    End Function

    Private Shared Function Identifiers(project As ModelData) As String()
        ' Time series records are numbered from 1, and Range(1, count) visits each index once. For
        ' river.xml the count is 3, giving Reference, Scenario, Model run.
        Return Enumerable.Range(1, project.TimeSeriesRecordFileCount).Select(Function(i) project.TimeSeriesIdentifier(i)).ToArray
    End Function

    Private Shared Function GeoText(project As ModelData, xpath As String) As String
        ' The XPath is evaluated relative to the project's GeoEFM node, not the document root. A
        ' path that matches nothing makes SelectSingleNode return Nothing, and the test then fails
        ' on InnerText.
        Return project.GeoEFMData.GeoEFMNode.SelectSingleNode(xpath).InnerText
    End Function

    ''' <summary>The error number and message that reading the file raises.</summary>
    Private Shared Function ReadError(fileName As String) As (Number As Integer, Message As String)
        ' Err.Number is read inside the Catch, where Visual Basic has already filled Err from the
        ' caught exception.
        Try
            Load(fileName)
        Catch ex As Exception
            Return (Err.Number, ex.Message)
        End Try
        ' A file that reads without error gives (0, Nothing), which matches none of the expected
        ' error tuples.
        Return (0, Nothing)
    End Function

    ' ---- a new project ----

    <Fact>
    Public Sub NewProjectIsWrittenAndReadsBackWithItsDefaults()
        Dim first = Path.Combine(WorkFolder, "new.xml")
        ' WorkingFolder is set because it is written with the project, as the settings test shows.
        Dim project As New ModelData With {.WorkingFolder = WorkFolder}
        Write(project, first)

        ' The asserts below list the defaults that a fresh ModelData writes: one record, which is
        ' also the reference, no criteria, the two plotting position methods, DSS arrays and no
        ' missing-data check.
        Dim back = Load(first)
        Assert.Equal(1, back.TimeSeriesRecordFileCount)
        Assert.Equal(1, back.ReferenceTimeSeriesRecord)
        Assert.Equal(0, back.CriterionCount)
        Assert.Equal(QZData.enuPlotPosns.ppWeibull, back.PlottingPositionMethodFF)
        Assert.Equal(QZData.enuPlotPosns.ppCalifornia, back.PlottingPositionMethodFD)
        Assert.Equal(QZData.enuArraysFormat.afDSS, back.ArraysFormat)
        Assert.False(back.CheckMissing)
        ' Ten of the default output selections are expected to be enabled after the round trip.
        Assert.Equal(10, back.OutputSelections.OutputSelection.Where(Function(o) o.Enabled).Count)
        ' The default custom menus are compared as an ordered array, so both their keys and their
        ' order count.
        Assert.Equal({"ResultsToolStripMenuItem", "ReportToolStripMenuItem", "DataSummaryToolStripMenuItem", "ArraysToolStripMenuItem"}, back.MenuCustom.Menus.Keys.ToArray)

        ' What was read back is written again the same.
        Write(back, Path.Combine(WorkFolder, "again.xml"))
        ' Canon compares both files, so differences of layout do not count. Only names, attributes
        ' and text must survive a read followed by a write.
        Assert.Equal(Canon(first), Canon(Path.Combine(WorkFolder, "again.xml")))
    End Sub

    ' ---- the parts of a project, edited through it ----

    <Fact>
    Public Sub CriteriaAreAddedFoundRemovedAndWritten()
        ' river.xml holds three criteria, so the next one added becomes index 4.
        Dim project = Load(RiverFile)
        ' AddNewCriterion returns the criterion that now sits in the project. The edits made to it
        ' below are therefore seen by Criterion and CriterionByIndex, which the Assert.Same lines
        ' check.
        Dim added = project.AddNewCriterion()
        added.Initialize()
        added.CriterionName = "Fish passage"
        added.SeasonalLimitWanted = True
        ' SeasonalLimit takes index 1 for the start and index 2 for the end, as month/day strings.
        added.SeasonalLimit(1) = "04/15"
        added.SeasonalLimit(2) = "06/30"
        ' The clone is a separate criterion that keeps Spring pulse's settings. Its end limit
        ' 05/31 and exceedance 50 are checked after the reload.
        Dim copy = DirectCast(project.Criterion("Spring pulse").Clone(), Criterion)
        copy.CriterionName = "Spring pulse copy"
        ' AddCriterion returns the new count: three from the file, plus Fish passage, plus the
        ' copy, which makes 5.
        Assert.Equal(5, project.AddCriterion(copy))

        Assert.Same(added, project.Criterion("Fish passage"))
        ' CriterionByIndex counts from 1 in order of addition, so Fish passage is index 4.
        Assert.Same(added, project.CriterionByIndex(4))
        Assert.Equal(2, project.GetCriterionID("Summer stage fall"))
        Assert.Equal("Low flow frequency", project.GetCriterionName(3))
        ' Removing Summer stage fall leaves the other criteria in their order, as the name list
        ' below shows.
        project.RemoveCriterion(project.Criterion("Summer stage fall"))
        Assert.False(project.CriterionExists("Summer stage fall"))
        Assert.Equal({"Spring pulse", "Low flow frequency", "Fish passage", "Spring pulse copy"}, Names(project.CriterionNames))

        Dim back = Reload(project)
        Assert.Equal({"Spring pulse", "Low flow frequency", "Fish passage", "Spring pulse copy"}, Names(back.CriterionNames))
        Assert.Equal("04/15", back.Criterion("Fish passage").SeasonalLimit(1))
        Assert.Equal("06/30", back.Criterion("Fish passage").SeasonalLimit(2))
        Assert.Equal("05/31", back.Criterion("Spring pulse copy").SeasonalLimit(2))
        Assert.Equal("50", back.Criterion("Spring pulse copy").TimeSeriesSpec.ExceedanceFreqPct)
        ' The two new criteria had no ID: reading numbers them on from NextCriterionID (5).
        Assert.Equal({1, 3, 5, 6}, Enumerable.Range(1, 4).Select(Function(i) back.CriterionByIndex(i).ID).ToArray)
    End Sub

    <Fact>
    Public Sub TimeSeriesRecordsAreAddedFoundDeletedAndWritten()
        Dim project = Load(RiverFile)
        ' Writing index 4 past the three existing records adds a fourth record. GetNextTSID then
        ' hands it ID 4, which GetTSID confirms.
        project.TimeSeriesIdentifier(4) = "Dry scenario"
        project.TimeSeriesRecordFile(4) = "dry.txt"
        project.TimeSeriesID(4) = project.GetNextTSID()
        project.TimeSeriesRecordActive(4) = True
        Assert.Equal(4, project.GetTSID("Dry scenario"))
        Assert.Equal("Scenario", project.GetTSName(2))
        ' The reference is set to record 2 before record 3 is deleted. Because 2 is below the
        ' deleted index, the reference still points at Scenario afterwards.
        project.ReferenceTimeSeriesRecord = 2
        ' Deleting record 3 moves Dry scenario from index 4 to index 3, which the asserts on the
        ' reloaded project check.
        project.TimeSeriesDelete(3)
        ' A renamed record keeps its GeoEFM maps when they are renamed with it.
        project.TimeSeriesIdentifier(1) = "Baseline"
        project.GeoEFMData.RenameElements("FlowRegime", "Reference", "Baseline")
        Assert.Equal({"Baseline", "Scenario", "Dry scenario"}, Identifiers(project))

        Dim back = Reload(project)
        Assert.Equal({"Baseline", "Scenario", "Dry scenario"}, Identifiers(back))
        Assert.Equal("marsh_ref.shp", GeoText(back, "FlowRegimes/FlowRegime[Identifier='Baseline']/Relationships/Relationship/Tags/Tag/Filename"))
        Assert.Equal(2, back.ReferenceTimeSeriesRecord)
        Assert.Equal("dry.txt", back.TimeSeriesRecordFile(3))
        Assert.True(back.TimeSeriesRecordActive(3))
        Assert.Equal(4, back.GetTSID("Dry scenario"))
        ' ID 4 is in use, so the next time series ID after the reload is 5.
        Assert.Equal(5, back.GetNextTSID())
        ' QZData(2) is the Scenario record. Its DSS ending date must come through the save
        ' unchanged.
        Assert.Equal("09/30/2003 00:00:00", back.QZData(2).DSSInfo.GetAttribute("ending"))
    End Sub

    <Fact>
    Public Sub ProjectTagsAreAddedFoundRemovedAndWritten()
        Dim project = Load(RiverFile)
        Dim tag = project.AddNewProjectTag()
        tag.Name = "Gravel bars"
        ' GetNextProjectTagID only reads the counter. UpdateNextProjectTagID then moves it past
        ' the ID just used, so the file is written with counter 4.
        tag.ID = project.GetNextProjectTagID()
        project.UpdateNextProjectTagID(tag.ID + 1)
        Assert.Equal(3, project.FindProjectTagID("Gravel bars"))
        ' A name that matches no project tag gives 0, not an error.
        Assert.Equal(0, project.FindProjectTagID("Dunes"))
        ' ProjectTags is indexed from 0 here, so this is the first tag read from the file.
        Dim wetlands = DirectCast(project.ProjectTags(0), ProjectTag)
        project.RemoveProjectTag(wetlands)
        ' A criterion's tag without an ID takes the ID of the project tag of its name when written.
        project.Criterion("Summer stage fall").GeoQueryTags.Add(New GeoQueryTag With {.Name = "Gravel bars"})

        Dim back = Reload(project)
        Assert.Equal({"Floodplain", "Gravel bars"}, back.ProjectTags.Values.Cast(Of ProjectTag).Select(Function(t) t.Name).ToArray)
        Assert.Equal(3, back.FindProjectTagID("Gravel bars"))
        Assert.Equal(4, back.GetNextProjectTagID())
        ' This checks the edited project itself, not the reloaded one: writing fills in the
        ' missing ID on the in-memory tag.
        Assert.Equal(3, project.Criterion("Summer stage fall").GeoQueryTags(1).ID)
        ' The map entry for the relationship is written with the same tag ID, 3.
        Dim mapTag = back.GeoEFMData.GeoEFMNode.SelectSingleNode("FlowRegimes/FlowRegime/Relationships/Relationship[@Name='Summer stage fall']/Tags/Tag[@Name='Gravel bars']")
        Assert.Equal("3", DirectCast(mapTag, XmlElement).GetAttribute("ID"))
    End Sub

    <Fact>
    Public Sub ComboRelationshipsAndTheirLayersAreEditedRenamedAndWritten()
        Dim project = Load(RiverFile)
        Dim combo = project.AddNewComboRel()
        combo.Name = "Stage pair"
        ' Combos take IDs from the same counter as criteria. With NextCriterionID 5 in river.xml,
        ' this combo gets 5, as checked after the reload.
        combo.ID = project.GetNextCritID()
        combo.PrimaryLayerName = "Summer stage fall"
        combo.AddNewConnectedLayer("Low flow frequency", "Union")
        combo.AddNewConnectedLayer("Spring pulse", "Intersect")
        Assert.True(project.ComboRelExists("Stage pair"))
        ' ComboRelByIndex counts from 1, and the file's Marsh overlap is index 1.
        Assert.Same(combo, project.ComboRelByIndex(2))

        ' The calling program renames a criterion in the combos and in the GeoEFM maps.
        project.Criterion("Spring pulse").CriterionName = "Spring flood"
        ' The criterion's own rename does not reach the combos or the maps. Each store is renamed
        ' here by its own call.
        project.ComboRenameLayers("Spring pulse", "Spring flood")
        project.GeoEFMData.RenameElements("Relationship", "Spring pulse", "Spring flood")
        project.GeoEFMData.RenameElements("PrimaryLayer", "Spring pulse", "Spring flood")
        ' Removes the Low flow frequency layer from the combos. That leaves one connected layer in
        ' Stage pair, and leaves Marsh overlap's Summer stage fall layer in place.
        project.ComboDeleteLayers("Low flow frequency")

        Dim back = Reload(project)
        Assert.Equal({"Marsh overlap", "Stage pair"}, Names(back.ComboRelNames))
        Assert.Equal("Spring flood", back.ComboRel("Marsh overlap").PrimaryLayerName)
        Assert.Equal(5, back.ComboRel("Stage pair").ID)
        Assert.Equal(1, back.ComboRel("Stage pair").ConnectedLayerCount)
        Assert.Equal("Spring flood", back.ComboRel("Stage pair")(1).Name)
        Assert.Equal("Intersect", back.ComboRel("Stage pair")(1).Action)
        ' The maps stored under the old name are kept under the new one.
        Const regime = "FlowRegimes/FlowRegime[Identifier='Reference']/"
        Assert.Equal("marsh_ref.shp", GeoText(back, regime & "Relationships/Relationship[@Name='Spring flood']/Tags/Tag/Filename"))
        Assert.Equal("pulse_ref.shp", GeoText(back, regime & "ComboRelationships/ComboRelationship[@Name='Marsh overlap']/PrimaryLayer[@Name='Spring flood']/Filename"))

        ' Removing from the reloaded project leaves only Stage pair.
        back.RemoveComboRel(back.ComboRel("Marsh overlap"))
        Assert.Equal(1, back.ComboRelCount)
    End Sub

    <Fact>
    Public Sub GroupsAreEditedAndWritten()
        Dim project = Load(RiverFile)
        ' FlowRegimeGroups is indexed from 0. Its first group is Scenarios, which in river.xml
        ' lists members "2" and "3".
        Dim scenarios = DirectCast(project.FlowRegimeGroups(0), Group)
        scenarios.AddMember("flowregimes", "4")
        ' After "4" is added and "3" is deleted, the members written are "2" and "4", in that
        ' order.
        Assert.Equal(2, scenarios.DeleteMember("flowregimes", "3"))
        Assert.True(scenarios.MemberExist("flowregimes", "4"))
        Dim summer As New Group With {.Name = "Summer"}
        summer.AddMember("relationship", "2")
        ' The key "summer" places the new group after the file's Seasonal group in the written
        ' order.
        project.RelationshipGroups.Add("summer", summer)
        ' A clone of the groups shares no member with the project.
        DirectCast(project.FlowRegimeGroupsClone()(0), Group).ClearMembers("flowregimes")

        Dim back = Reload(project)
        Dim backScenarios = DirectCast(back.FlowRegimeGroups(0), Group)
        Assert.Equal("Scenarios", backScenarios.Name)
        Assert.Equal({"2", "4"}, backScenarios("flowregimes").Values.Cast(Of GroupMember).Select(Function(m) m.MemberID).ToArray)
        Assert.Equal({"Seasonal", "Summer"}, back.RelationshipGroups.Values.Cast(Of Group).Select(Function(g) g.Name).ToArray)
        Assert.Equal({"1", "2"}, DirectCast(back.RelationshipGroups(0), Group)("relationship").Values.Cast(Of GroupMember).Select(Function(m) m.MemberID).ToArray)
        ' MemberByIndex counts from 1, so this is the single member added to Summer.
        Assert.Equal("2", DirectCast(back.RelationshipGroups(1), Group).MemberByIndex("relationship", 1).MemberID)
    End Sub

    <Fact>
    Public Sub CustomStyleSheetMenuIsEditedAndWrittenAndKeepsItsDefaults()
        Dim project = Load(RiverFile)
        Dim report = project.MenuCustom.Menus("ReportToolStripMenuItem").Items
        Assert.Equal({"DefaultReportToolStripMenuItem", "BriefReportToolStripMenuItem"}, report.Keys.ToArray)
        Assert.False(report("DefaultReportToolStripMenuItem").IsChecked)
        Dim arrays = project.MenuCustom.Menus("ArraysToolStripMenuItem").Items
        ' The item is stored under the same key as its Name. The reloaded menu is looked up by
        ' that key.
        arrays.Add("WideArraysToolStripMenuItem", New MenuItem With {.Name = "WideArraysToolStripMenuItem", .Type = MenuItem.EFMMenuType.CustomMenuItem, .Text = "Wide", .Value = "wide.xsl", .IsChecked = True})
        ' The default Arrays item is removed only in memory. The assert after the reload expects
        ' reading to restore it with its arrays.xsl value.
        arrays.Remove("DefaultArraysToolStripMenuItem")

        Dim back = Reload(project)
        Dim wide = back.MenuCustom.Menus("ArraysToolStripMenuItem").Items("WideArraysToolStripMenuItem")
        Assert.Equal(MenuItem.EFMMenuType.CustomMenuItem, wide.Type)
        Assert.Equal("wide.xsl", wide.Value)
        Assert.True(wide.IsChecked)
        ' A default item missing from the file is put back on reading.
        Assert.Equal("arrays.xsl", back.MenuCustom.Menus("ArraysToolStripMenuItem").Items("DefaultArraysToolStripMenuItem").Value)
        Assert.Equal("brief.xsl", back.MenuCustom.Menus("ReportToolStripMenuItem").Items("BriefReportToolStripMenuItem").Value)
    End Sub

    <Fact>
    Public Sub ComboBoxesListTheCriteriaAndTheComboRelationships()
        Dim project = Load(RiverFile)
        ' A combo relationship is added to show that PopulateCombobox lists criteria only.
        project.AddNewComboRel().Name = "Stage pair"
        Using box As New ComboBox
            ' Each fill is expected to replace the box's items and not append to them. Otherwise
            ' the later asserts would see the earlier entries too.
            project.PopulateCombobox(box)
            Assert.Equal({"Spring pulse", "Summer stage fall", "Low flow frequency"}, box.Items.Cast(Of String).ToArray)
            ' With UpTo, that criterion and those after it are left out.
            project.PopulateCombobox(box, project.Criterion("Low flow frequency"))
            Assert.Equal({"Spring pulse", "Summer stage fall"}, box.Items.Cast(Of String).ToArray)
            project.PopulateProjComboRelbox(box)
            Assert.Equal({"Marsh overlap", "Stage pair"}, box.Items.Cast(Of String).ToArray)
            project.PopulateProjComboRelbox(box, project.ComboRel("Stage pair"))
            Assert.Equal({"Marsh overlap"}, box.Items.Cast(Of String).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub ClonedPartsShareNothingWithTheProjectAndKeepTheirOrder()
        Dim project = Load(RiverFile)
        ' Changing the cloned spec's range maximum to 70 must leave the project's own value at 60.
        Dim spec = DirectCast(project.Criterion("Low flow frequency").TimeSeriesSpec.Clone(), TimeSeriesSpec)
        spec.TableLRangeValues(1).Max = 70
        Assert.Equal(60.0, project.Criterion("Low flow frequency").TimeSeriesSpec.TableLRangeValues(1).Max.Value)
        Dim selections = DirectCast(project.OutputSelections.Clone(), OutputSelections)
        ' Disabling the first selection in the clone must leave the project's first selection
        ' enabled.
        selections.OutputSelection(0).Enabled = False
        Assert.True(project.OutputSelections.OutputSelection(0).Enabled)
        ' The missing-data values keep the order they were added in.
        For Each key In {"-7", "-99", "-1", "-12345"}
            ' The keys are whole numbers, so CDbl gives the same value under any culture's decimal
            ' separator.
            project.MissingDataIdentifiers.Add(key, CDbl(key))
        Next
        ' The dictionary is cloned through ICloneable and read as IDictionary. The file's two
        ' values come first, then the four added, in order of addition.
        Dim copy = DirectCast(DirectCast(project.MissingDataIdentifiers, ICloneable).Clone(), IDictionary)
        Assert.Equal({"-901", "-902.5", "-7", "-99", "-1", "-12345"}, copy.Keys.Cast(Of String).ToArray)
    End Sub

    ' ---- reading a project file ----

    <Fact>
    Public Sub ReadFromLoadsEveryPartOfTheFile()
        Dim project = Load(RiverFile)
        ' AssertRiverParts is shared with the write test, so every value it checks must both be
        ' read and survive a write.
        AssertRiverParts(project)
        ' The older layout with one duration Type gives the compute pair of that type (checked above);
        ' the type itself is not written back, only that pair.
        Assert.Equal(QZData.enuDurCalcTypes.dtSustainedLow, project.Criterion("Low flow frequency").DurCalcType)
    End Sub

    ''' <summary>One value of each part of river.xml.</summary>
    Private Shared Sub AssertRiverParts(project As ModelData)
        ' Info is indexed from 0, and index 3 holds the reach.
        Assert.Equal("Lower river", project.Info(0))
        Assert.Equal("Reach 2", project.Info(3))

        Assert.Equal({"Reference", "Scenario", "Model run"}, Identifiers(project))
        Assert.Equal(1, project.ReferenceTimeSeriesRecord)
        ' Record 3, Model run, is read as inactive.
        Assert.False(project.TimeSeriesRecordActive(3))
        Dim scenario = project.QZData(2)
        Assert.Equal("scenario.txt", scenario.TSRecordFile)
        Assert.Equal("10/01/2000 00:00:00", scenario.DSSInfo.GetAttribute("starting"))
        Assert.True(scenario.HasStageData)
        Assert.Equal("STAGE", scenario.DataLabel2)
        Dim run = project.QZData(3)
        ' The third record is an HDF5 import. Its table names, end date and missing-data values
        ' come from the import's own settings.
        Assert.True(run.IsHDF5Import)
        Assert.Equal("run.h5", run.TSRecordFile)
        Assert.Equal("/Results/Stage", run.HDF5ImportObj.InputTimesSeriesTables(1).Name)
        Assert.Equal(New Date(2001, 9, 30), run.HDF5ImportObj.InputSpecifyStartAndEndEnding)
        Assert.Equal({"-9999"}, run.HDF5ImportObj.InputTimeSeriesValues.MissingDataIdentifiers.ToArray)
        ' The import names the project's group with its case.
        Assert.Equal("Scenarios", run.HDF5ImportObj.FlowRegimeNaming.AssociateWithGroupName)

        Dim pulse = project.Criterion("Spring pulse")
        Assert.True(pulse.Active)
        Assert.Equal("03/01", pulse.SeasonalLimit(1))
        Assert.True(pulse(1))
        Assert.Equal(7, pulse.DurationOfInundation)
        Assert.Equal(QZData.enuDurCompTypes.dcMaximum, pulse.DurComputeType(1))
        Assert.Equal("Wetlands", pulse.GeoQueryTags(1).Name)
        Assert.True(pulse.Options(1))
        ' The eco health option uses a curve, and the curve's XML holds two item nodes.
        Assert.Equal(Criterion.enuEcoHealthDelta.ecoHealthUseCurve, pulse.EcoHealthOption)
        Assert.Equal(2, pulse.HypoCurve.SelectNodes("item").Count)
        Dim fall = project.Criterion("Summer stage fall")
        Assert.True(fall(2))
        Assert.Equal(QZData.enuParmSelections.psUseStage, fall.RateOfChangeParam)
        Assert.Equal(QZData.enuRecCalcTypes.rtFalling, fall.RateOfChangeCalcType)
        Assert.Equal(0.25, fall.RateofChangeValue)
        Assert.Equal("2003", fall.TimeSeriesSpec.WaterYearTo)
        ' The older IsSingleValueLookup attribute stands for LookupType.
        Assert.Equal(TimeSeriesSpec.enuLookupType.luTableOfValues, fall.TimeSeriesSpec.LookupType)
        Dim low = project.Criterion("Low flow frequency")
        Assert.False(low.Active)
        Assert.Equal(QZData.enuDurCompTypes.dcMaximum, low.DurComputeType(0))
        Assert.Equal(QZData.enuDurCompTypes.dcMinimum, low.DurComputeType(1))
        Assert.Equal(TimeSeriesSpec.enuTsSpecType.tsIndividual, low.TimeSeriesSpec.SpecType)
        Assert.Equal("35.5", low.TimeSeriesSpec.TableLookupValues(2))
        Assert.Equal(60.0, low.TimeSeriesSpec.LookupRange.Max.Value)
        Assert.Equal(5.0, low.TimeSeriesSpec.TableLRangeValues(2).Min.Value)
        ' A range with no maximum in the file is read as a nullable with no value, not as zero.
        Assert.False(low.TimeSeriesSpec.TableLRangeValues(2).Max.HasValue)
        Assert.Equal(25.0, low.TimeSeriesSpec.FlowDurationOptionValue)
        Assert.Equal(1, low.EcoValueSummationType)

        ' The confidence-tracking description is kept as an XML node, and its text is compared
        ' here.
        Assert.Equal("Field survey 2004", project.ConfTrackDesc.InnerText)
        Assert.True(project.CheckMissing)
        Assert.False(project.UseSI)
        Assert.Equal(QZData.enuArraysFormat.afBoth, project.ArraysFormat)
        Assert.Equal(-902.5, project.MissingDataIdentifiers("-902.5"))
        Assert.True(project.OutputSelections.Enabled)
        Assert.False(project.OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled)
        ' An output type absent from the file gives Nothing from GetOutSelection, not a disabled
        ' entry.
        Assert.Null(project.OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherDates))
        Assert.True(project.ParseOutput)
        Assert.Equal(2, project.FindProjectTagID("Floodplain"))
        Assert.Equal("Summer stage fall", project.ComboRel("Marsh overlap")(1).Name)
        Assert.Equal("overlap_ref.shp", GeoText(project, "FlowRegimes/FlowRegime/ComboRelationships/ComboRelationship/Result/Filename"))
        Assert.Equal("3", DirectCast(project.FlowRegimeGroups(0), Group).MemberByIndex("flowregimes", 2).MemberID)
        ' Single fails if no Report item, or more than one, is checked. Exactly one, Brief, must
        ' be.
        Assert.Equal("BriefReportToolStripMenuItem", project.MenuCustom.Menus("ReportToolStripMenuItem").Items.Values.Single(Function(m) m.IsChecked).Name)
        Assert.Equal("en-US", project.LanguagesCustom.Languages("ENGLISH").LanguageCulture)
    End Sub

    <Fact>
    Public Sub ReadFromNumbersPartsWithoutIDFromTheFileCounters()
        Dim text = File.ReadAllText(RiverFile)
        ' Each entry is the start of one element in river.xml. The ID attribute must follow
        ' immediately for the removal to find it.
        For Each part In {"<FileLocations active=""true"" reference=""false"" ID=""2""", "<Criterion ID=""2""", "<ProjectTag ID=""2""", "<ProjectComboRelationship ID=""4"""}
            ' Keeps the text before " ID=". For example, "<Criterion ID=""2""" becomes
            ' "<Criterion", which drops only the ID from that element.
            text = text.Replace(part, part.Substring(0, part.IndexOf(" ID=")))
        Next
        Dim fileName = Path.Combine(WorkFolder, "noid.xml")
        File.WriteAllText(fileName, text)

        Dim project = Load(fileName)
        ' The test expects the record without an ID to take 4, numbered from the file's counters.
        Assert.Equal(4, project.GetTSID("Scenario"))
        ' Criteria and combos draw from one counter, NextCriterionID 5.
        Assert.Equal(5, project.GetCriterionID("Summer stage fall"))
        ' The criterion without an ID takes 5 from the shared counter, and the combo then takes 6.
        Assert.Equal(6, project.ComboRel("Marsh overlap").ID)
        ' The tag without an ID takes 3, which moves the next project tag ID to 4.
        Assert.Equal(3, project.FindProjectTagID("Floodplain"))
        Assert.Equal(4, project.GetNextProjectTagID())
    End Sub

    <Fact>
    Public Sub FileWithoutCriterionCounterIsWrittenWithTheCounterPastTheHighestID()
        ' Both replacements need the exact text of river.xml: the counter element and criterion 3
        ' become 7, so the highest ID is 7 and the file has no counter.
        Dim text = File.ReadAllText(RiverFile).Replace("<NextCriterionID>5</NextCriterionID>", "").Replace("<Criterion ID=""3""", "<Criterion ID=""7""")
        Dim fileName = Path.Combine(WorkFolder, "nocounter.xml")
        File.WriteAllText(fileName, text)

        ' Criteria 1, 2 and 7 and combo 4: a new criterion after saving takes 8.
        Assert.Equal(8, Reload(Load(fileName)).GetNextCritID())
    End Sub

    <Fact>
    Public Sub ReadFromRaisesItsOwnErrorForAFileItCannotRead()
        Dim broken = Path.Combine(WorkFolder, "broken.xml")
        ' The root element is never closed, so the XML parser rejects the file.
        File.WriteAllText(broken, "<EFMModel><Title>Lower river</Title>")
        ' The parser's own message is captured here because the project's error message includes
        ' it word for word.
        Dim parseError = Assert.Throws(Of XmlException)(Sub()
                                                            Dim doc As New XmlDocument
                                                            doc.Load(broken)
                                                        End Sub).Message
        ' ReadFrom raises vbObjectError + 7001. Its message joins two texts with ".", vbCr and ":
        ' " before the parser's message.
        Assert.Equal((vbObjectError + 7001, $"{DefaultText("01297")}.{vbCr}{DefaultText("01298")}: {parseError}"), ReadError(broken))

        ' A well-formed file without its Settings part fails on reading.
        Dim noSettings = Path.Combine(WorkFolder, "nosettings.xml")
        Dim river As New XmlDocument
        river.Load(RiverFile)
        ' The file stays well formed without Settings, so this failure comes from the project
        ' reader, not the XML parser.
        river.DocumentElement.RemoveChild(river.DocumentElement("Settings"))
        river.Save(noSettings)
        Assert.Equal((vbObjectError + 7001, DefaultText("01281") & "."), ReadError(noSettings))
    End Sub

    ' ---- writing it ----

    <Fact>
    Public Sub WrittenProjectReadsBackTheSame()
        Dim project = Load(RiverFile)
        Dim first = Path.Combine(WorkFolder, "first.xml")
        ' The first write is compared with a second write, not with river.xml. Layout differences
        ' between the hand-written file and WriteTo's output therefore do not count.
        Write(project, first)

        Dim back = Load(first)
        ' The same checks as for river.xml must pass on the written copy.
        AssertRiverParts(back)
        ' Everything read back is written again the same, the GeoEFM part too.
        Dim second = Path.Combine(WorkFolder, "second.xml")
        Write(back, second)
        Assert.Equal(Canon(first), Canon(second))
    End Sub

    <Fact>
    Public Sub SettingsAreChangedAndWritten()
        Dim project = Load(RiverFile)
        project.Info(0) = "Lower river, 2005"
        project.UseSI = True
        project.CheckMissing = False
        ' Each setting changed here differs from river.xml or from the defaults, so the reload
        ' shows it was written.
        project.ArraysFormat = QZData.enuArraysFormat.afXML
        project.PlottingPositionMethodFF = QZData.enuPlotPosns.ppGumbel
        project.WorkingFolder = WorkFolder
        project.MissingDataIdentifiers.Add("-999", -999.0)
        project.OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled = True
        project.ParseOutput = False
        project.ConfTrackDesc.InnerText = "Survey repeated"
        ' Clearing every language is expected to leave the written file without a Languages part,
        ' and the reloaded list empty.
        project.LanguagesCustom.Languages.Clear()

        Dim back = Reload(project)
        Assert.Equal("Lower river, 2005", back.Info(0))
        Assert.True(back.UseSI)
        Assert.False(back.CheckMissing)
        Assert.Equal(QZData.enuArraysFormat.afXML, back.ArraysFormat)
        Assert.Equal(QZData.enuPlotPosns.ppGumbel, back.PlottingPositionMethodFF)
        Assert.Equal(WorkFolder, back.WorkingFolder)
        ' The values are sorted because only their set is checked here: -999 added, plus the
        ' file's -902.5 and -901.
        Assert.Equal({-999.0, -902.5, -901.0}, back.MissingDataIdentifiers.Values.Cast(Of Double).OrderBy(Function(v) v).ToArray)
        Assert.True(back.OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled)
        Assert.False(back.ParseOutput)
        Assert.Equal("Survey repeated", back.ConfTrackDesc.InnerText)
        ' No language, no Languages part.
        Assert.Empty(back.LanguagesCustom.Languages)
    End Sub

    <Fact>
    Public Sub MissingDataValuesReadBackTheSameWhenWrittenUnderADecimalComma()
        Dim project = Load(RiverFile)
        Dim fileName = Path.Combine(WorkFolder, "comma.xml")
        ' The culture is changed inside the job because the write runs on the worker thread that
        ' Bounded starts.
        Bounded(Function()
                    Dim culture = Threading.Thread.CurrentThread.CurrentCulture
                    ' Under de-DE, -902.5 formats as "-902,5" when culture-dependent formatting is
                    ' used. The assert below expects the value to read back as -902.5.
                    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                    Try
                        project.WriteTo(fileName)
                    Finally
                        ' The culture is restored in Finally because pool threads are reused by
                        ' later jobs.
                        Threading.Thread.CurrentThread.CurrentCulture = culture
                    End Try
                    Return True
                End Function)
        Assert.Equal({-902.5, -901.0}, Load(fileName).MissingDataIdentifiers.Values.Cast(Of Double).OrderBy(Function(v) v).ToArray)
    End Sub

    <Fact>
    Public Sub GeoEFMPartIsWrittenForEveryRecordAndKeepsItsMaps()
        Dim project = Load(RiverFile)
        ' AsXML(False) returns the model as an XML node. The XPaths below are relative to it and
        ' begin at its GeoEFM child.
        Dim model = Bounded(Function() project.AsXML(False))
        ' One FlowRegime is expected for each time series record, in record order.
        Dim regimes = model.SelectNodes("GeoEFM/FlowRegimes/FlowRegime/Identifier").Cast(Of XmlNode).Select(Function(n) n.InnerText).ToArray
        Assert.Equal({"Reference", "Scenario", "Model run"}, regimes)
        Const reference = "GeoEFM/FlowRegimes/FlowRegime[Identifier='Reference']/"
        Assert.Equal("blue", model.SelectSingleNode(reference & "Relationships/Relationship[@Name='Spring pulse']/Tags/Tag[@ID='1']/DisplayProperties").InnerText)
        Assert.Equal("Intersect", DirectCast(model.SelectSingleNode(reference & "ComboRelationships/ComboRelationship/ConnectedLayers/ConnectedLayer"), XmlElement).GetAttribute("Action"))
        ' The Reference regime holds one Relationship for each of the three criteria.
        Assert.Equal(3, model.SelectNodes(reference & "Relationships/Relationship").Count)
        ' A regime with no stored maps gets empty default nodes.
        Assert.Equal("", model.SelectSingleNode("GeoEFM/FlowRegimes/FlowRegime[Identifier='Scenario']/Relationships/Relationship[@Name='Spring pulse']/Tags/Tag/Filename").InnerText)
        ' Written twice in one session, the part comes out the same.
        Assert.Equal(Canon(DirectCast(model.SelectSingleNode("GeoEFM"), XmlElement)), Canon(DirectCast(Bounded(Function() project.AsXML(False)).SelectSingleNode("GeoEFM"), XmlElement)))
    End Sub

    <Fact>
    Public Sub CurrentModelDocIsTheProjectWithTheReportStyleSheet()
        Dim project = Load(RiverFile)
        ' MakeCurrentModelDoc returns the document as text, so it is parsed here before checking.
        Dim text = Bounded(Function() project.MakeCurrentModelDoc("brief.xsl"))
        Dim doc As New XmlDocument
        doc.LoadXml(text)
        ' The stylesheet instruction sits at document level, outside the root. Single fails if
        ' there is none or more than one.
        Dim styleSheet = doc.ChildNodes.OfType(Of XmlProcessingInstruction).Single(Function(p) p.Name = "xml-stylesheet")
        Assert.Equal("type=""text/xsl"" href=""brief.xsl""", styleSheet.Data)
        ' No generation comment, so the text stays the same for the same project.
        Assert.Empty(doc.DocumentElement.ChildNodes.OfType(Of XmlComment))

        ' It holds the project as WriteTo writes it, and reads back.
        Dim current = Path.Combine(WorkFolder, "current.xml")
        File.WriteAllText(current, text)
        Dim written = Path.Combine(WorkFolder, "written.xml")
        Write(project, written)
        ' Canon skips everything outside the root, so the stylesheet instruction does not affect
        ' this comparison.
        Assert.Equal(Canon(written), Canon(current))
        ' Loading the text back gives the same criterion names in the same order.
        Assert.Equal(Names(project.CriterionNames), Names(Load(current).CriterionNames))
    End Sub

    ' ---- the result documents of a run ----

    <Fact>
    Public Sub ResultDocumentsCarryTheStyleSheetUnitsAndProject()
        Dim project = Load(RiverFile)
        project.WorkingFolder = WorkFolder
        ' An empty EFMstats.xsl is placed in the working folder before the output document is
        ' made. The expected href then names it without a folder.
        File.WriteAllText(Path.Combine(WorkFolder, "EFMstats.xsl"), "")

        Dim output = project.NewResultOutputElt("output")
        ' The returned element is the root of a new document that also carries the stylesheet
        ' instruction.
        Assert.Same(output, output.OwnerDocument.DocumentElement)
        Dim styleSheet = output.OwnerDocument.ChildNodes.OfType(Of XmlProcessingInstruction).Single(Function(p) p.Name = "xml-stylesheet")
        Assert.Equal("type=""text/xsl"" href=""EFMstats.xsl""", styleSheet.Data)

        Dim raw = project.NewResultOutputElt("rawresults")
        Assert.Equal("1.0", DirectCast(raw("Version"), XmlElement).GetAttribute("VersionID"))
        ' rundate must parse with the invariant MM/dd/yyyy HH:mm pattern; the parsed value itself
        ' is thrown away.
        Assert.True(Date.TryParseExact(raw("rundate").InnerText, "MM/dd/yyyy HH:mm", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing))
        ' UseSI is False from the file, so flow is expected in cfs. After UseSI is set, UnitsSpec
        ' is expected to give stage in m.
        Assert.Equal("cfs", raw("units").GetAttribute("flow"))
        project.UseSI = True
        Assert.Equal("m", project.UnitsSpec().GetAttribute("stage"))

        ' The stylesheet path lies inside WorkFolder, which is the working folder.
        Dim summary = project.NewSummaryDataOutputElt("output", "Lower river", False, Path.Combine(WorkFolder, "summary.xsl"))
        Assert.Equal("Lower river", summary.DocumentElement.GetAttribute("project"))
        ' A style sheet inside the working folder is named without its folder.
        Assert.Equal("type=""text/xsl"" href=""summary.xsl""", summary.ChildNodes.OfType(Of XmlProcessingInstruction).Single(Function(p) p.Name = "xml-stylesheet").Data)

        ' The shell of a criterion's results is named by its kind of query.
        Dim low = project.Criterion("Low flow frequency")
        Assert.Equal("FQrelationship", low.OutputShellXML().Name)
        ' The shell name depends on ExceedanceIsFrequency: FQrelationship while it is True,
        ' FDrelationship once it is False.
        low.TimeSeriesSpec.ExceedanceIsFrequency = False
        Assert.Equal("FDrelationship", low.OutputShellXML().Name)
        Dim shell = project.Criterion("Spring pulse").OutputShellXML()
        Assert.Equal("TSrelationship", shell.Name)
        Assert.Equal("Spring pulse", shell("name").InnerText)
        ' Spring pulse's shell carries its name and an Options element whose Confidence is "3".
        Assert.Equal("3", shell("Options")("Confidence").InnerText)
    End Sub
End Class
