' Holds the settings for importing time series from HDF5 files and converts them to and from an
' XML element. The settings cover the input file list, where timestamps come from, the tables to
' read, which values to take, how flow regimes are named, and optional array limits. The
' constructor creates the lists and nested objects, and SetFromXML then fills them in place by
' appending. AsXML writes the same element paths that SetFromXML reads, so a saved element can be
' loaded back into a fresh instance. Clone builds a deep copy: new lists, and nested objects
' copied through their own Clone methods.
Option Strict On
Option Explicit On


Imports System.Xml
Imports System.Globalization

''' <summary>
''' Clone from ICloneable returns a copy that shares no list or nested settings object with the
''' source.
''' </summary>
Public Class HDF5Import
    Implements ICloneable

    ''' <summary>
    ''' Stored in XML as its integer value in the ts_type attribute, so -1, 0 and 1 are the only
    ''' values that map to named members.
    ''' </summary>
    Public Enum TSType As Integer
        None = -1
        Instantaneous = 0
        PeriodAverage
    End Enum

    ''' <summary>
    ''' Stored in XML as its integer value in the use_daily attribute: -1 None, 0 Mean, 1 Max, 2
    ''' Min.
    ''' </summary>
    Public Enum TransFormType As Integer
        None = -1
        Mean = 0
        Max
        Min
    End Enum

    ''' <summary>
    ''' Not stored as an integer: AsXML writes it as the boolean use_skip_first, where "true" means
    ''' First and anything else read back means Last.
    ''' </summary>
    Public Enum TransitionType As Integer
        First = 0
        Last
    End Enum

    ''' <summary>
    ''' The lists and nested objects must exist before SetFromXML or Clone runs, because both add
    ''' into them rather than assign new ones. Assigning Nothing to the two DateTime properties
    ''' gives DateTime's default value. InputSpecifyStartAndEndInterval is not set here, so it
    ''' starts at zero.
    ''' </summary>
    Public Sub New()
        UseTimeLinkMultipleHDFFiles = False
        FlowRegimeInputFiles = New List(Of String)
        InputDateAndTimeUseHDFTable = False
        InputDateAndTimeHDFTableName = ""
        InputDateAndTimeHDFTableRows = 0
        InputDateAndTimeHDFTableCols = 0
        InputDateAndTimeHDFTableTableType = "String"

        InputDateAndTimeHDFTableNameColumnRowUseStart = False
        InputDateAndTimeHDFTableNameColumnRowStart = 0
        InputDateAndTimeHDFTableNameColumnRowUseEnd = False
        InputDateAndTimeHDFTableNameColumnRowEnd = 0
        InputSpecifyStartAndEndStarting = Nothing
        InputSpecifyStartAndEndEnding = Nothing
        InputTimesSeriesTables = New List(Of HDF5TimeSeriesTable)
        InputTimeSeriesValues = New HDF5TimeSeriesValues
        FlowRegimeNaming = New HDF5FlowRegimeNaming
        UseBothInputTimesSeriesTables = False
        IsActive = False
        LimitArraysOuput = False
        ListLimitArraysSelectedColsRows = New List(Of Long)
    End Sub

    'Flow Regime Inputs
    Public Property UseFlowRegimeInputFilesTransitionSkip() As Boolean = True
    ''' <summary>
    ''' These initial values (skip enabled, First, one step) match the fallback SetFromXML uses when
    ''' use_transition_for_time_link is absent.
    ''' </summary>
    Public Property FlowRegimeInputFilesTransitionType() As HDF5Import.TransitionType = HDF5Import.TransitionType.First
    Public Property FlowRegimeInputFilesNumberOfTimeStepsToSkip() As Integer = 1

    Public Property UseTimeLinkMultipleHDFFiles As Boolean
    Public Property FlowRegimeInputFiles() As List(Of String)

    'Date And Time
    Public Property InputDateAndTimeUseHDFTable As Boolean
    ''' <summary>
    ''' Describes the HDF table that holds the timestamps. SetFromXML requires it in the XML even
    ''' when InputDateAndTimeUseHDFTable is false, because AsXML writes it unconditionally.
    ''' </summary>
    Public Property InputDateAndTimeHDFTableName As String
    Public Property InputDateAndTimeHDFTableRows As Long
    Public Property InputDateAndTimeHDFTableCols As Long
    Public Property InputDateAndTimeHDFTableTableType As String


    ''' <summary>
    ''' These four start/end row settings are shared by both timestamp modes. AsXML writes them
    ''' under DateAndTime/HDFTable when the HDF table is used, and under
    ''' DateAndTime/SpecifyStartAndEnd otherwise.
    ''' </summary>
    Public Property InputDateAndTimeHDFTableNameColumnRowUseStart As Boolean
    Public Property InputDateAndTimeHDFTableNameColumnRowStart As Long

    Public Property InputDateAndTimeHDFTableNameColumnRowUseEnd As Boolean
    Public Property InputDateAndTimeHDFTableNameColumnRowEnd As Long

    ''' <summary>
    ''' Written and read as "MM/dd/yyyy HHmm": 24-hour time with no colon, so half past two in the
    ''' afternoon is 1430. An unset value is written as DateTime's default and parses back to the
    ''' same value.
    ''' </summary>
    Public Property InputSpecifyStartAndEndStarting As DateTime
    Public Property InputSpecifyStartAndEndEnding As DateTime
    ''' <summary>
    ''' Read from the minutes attribute of the Interval element.
    ''' </summary>
    Public Property InputSpecifyStartAndEndInterval As Integer

    'Time Series Tables
    Public Property InputTimesSeriesTables As List(Of HDF5TimeSeriesTable)
    ''' <summary>
    ''' Created once in the constructor and filled field by field in SetFromXML, so it is never
    ''' Nothing after construction unless replaced.
    ''' </summary>
    Public Property InputTimeSeriesValues As HDF5TimeSeriesValues

    Public Property FlowRegimeNaming() As HDF5FlowRegimeNaming

    ''' <summary>
    ''' Serialized as "1" or "0". When read back, any integer other than 1 gives False.
    ''' </summary>
    Public Property UseBothInputTimesSeriesTables As Boolean
    Public Property IsActive As Boolean

    Public Property LimitArraysOuput As Boolean
    ''' <summary>
    ''' Filled from LimitArrays/Selections/Selection values. It is written even when
    ''' LimitArraysOuput is false.
    ''' </summary>
    Public Property ListLimitArraysSelectedColsRows() As List(Of Long)

    ''' <summary>
    ''' Scalar settings are copied directly in the With block. Each list is rebuilt item by item so
    ''' the copy owns its own list instances. Tables, values and naming are copied through their own
    ''' Clone methods, so editing the copy leaves the source unchanged.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim other As New HDF5Import
        With other
            .UseTimeLinkMultipleHDFFiles = Me.UseTimeLinkMultipleHDFFiles
            .UseFlowRegimeInputFilesTransitionSkip = Me.UseFlowRegimeInputFilesTransitionSkip
            .FlowRegimeInputFilesTransitionType = Me.FlowRegimeInputFilesTransitionType
            .FlowRegimeInputFilesNumberOfTimeStepsToSkip = Me.FlowRegimeInputFilesNumberOfTimeStepsToSkip
            .UseBothInputTimesSeriesTables = Me.UseBothInputTimesSeriesTables
            .InputDateAndTimeUseHDFTable = Me.InputDateAndTimeUseHDFTable
            .InputDateAndTimeHDFTableName = Me.InputDateAndTimeHDFTableName
            .InputDateAndTimeHDFTableNameColumnRowUseStart = Me.InputDateAndTimeHDFTableNameColumnRowUseStart
            .InputDateAndTimeHDFTableNameColumnRowStart = Me.InputDateAndTimeHDFTableNameColumnRowStart
            .InputDateAndTimeHDFTableNameColumnRowUseEnd = Me.InputDateAndTimeHDFTableNameColumnRowUseEnd
            .InputDateAndTimeHDFTableNameColumnRowEnd = Me.InputDateAndTimeHDFTableNameColumnRowEnd
            .InputSpecifyStartAndEndStarting = Me.InputSpecifyStartAndEndStarting
            .InputSpecifyStartAndEndEnding = Me.InputSpecifyStartAndEndEnding
            .InputSpecifyStartAndEndInterval = Me.InputSpecifyStartAndEndInterval
            .InputDateAndTimeHDFTableRows = Me.InputDateAndTimeHDFTableRows
            .InputDateAndTimeHDFTableCols = Me.InputDateAndTimeHDFTableCols
            .InputDateAndTimeHDFTableTableType = Me.InputDateAndTimeHDFTableTableType
            .LimitArraysOuput = Me.LimitArraysOuput

        End With

        For i = 0 To Me.FlowRegimeInputFiles.Count - 1
            other.FlowRegimeInputFiles.Add(Me.FlowRegimeInputFiles(i))
        Next
        For i = 0 To Me.InputTimesSeriesTables.Count - 1
            ' Each table is cloned rather than added by reference. Changing a table in one
            ' instance therefore does not affect the other.
            other.InputTimesSeriesTables.Add(CType(Me.InputTimesSeriesTables.Item(i).Clone, HDF5TimeSeriesTable))
        Next
        For i = 0 To Me.ListLimitArraysSelectedColsRows.Count - 1
            other.ListLimitArraysSelectedColsRows.Add(Me.ListLimitArraysSelectedColsRows.Item(i))
        Next
        other.InputTimeSeriesValues = CType(Me.InputTimeSeriesValues.Clone, HDF5TimeSeriesValues)
        other.FlowRegimeNaming = CType(Me.FlowRegimeNaming.Clone, HDF5FlowRegimeNaming)
        other.IsActive = Me.IsActive

        Return other
    End Function

    ''' <summary>
    ''' Requires the elements and attributes it reads without checks. A missing required element
    ''' makes SelectSingleNode return Nothing, which fails on first use. A missing required
    ''' attribute reads as an empty string, which Boolean.Parse, Long.Parse and Integer.Parse
    ''' reject. The optional pieces are use_transition_for_time_link, both ColumnRow sections, the
    ''' starting and ending attributes, the MissingDataIdentifiers enabled attribute, and
    ''' LimitArrays. Lists are appended to, never cleared, so loading twice into one instance
    ''' duplicates their entries.
    ''' </summary>
    Public Sub SetFromXML(ByVal eltHDF5Import As XmlElement)

        Dim eltRoot As XmlElement = eltHDF5Import
        Dim eltInput As XmlElement
        Dim eltNodeList As XmlNodeList
        Dim eltFlowRegimeNaming As XmlElement
        Dim eltLimitArraysOutput As XmlElement

        Dim eltSub As XmlElement
        Dim eltSubSub As XmlElement


        eltInput = CType(eltRoot.SelectSingleNode("Input"), XmlElement)
        UseTimeLinkMultipleHDFFiles = Boolean.Parse(eltInput.GetAttribute("use_time_link_multiple_hdf_files"))
        eltSub = CType(eltInput.SelectSingleNode("FlowRegimeInputFiles"), XmlElement)
        ' Older or hand-written XML may omit the transition attributes. The defaults below match
        ' the property initializers.
        If eltSub.HasAttribute("use_transition_for_time_link") Then
            UseFlowRegimeInputFilesTransitionSkip = Boolean.Parse(eltSub.GetAttribute("use_transition_for_time_link"))
            FlowRegimeInputFilesNumberOfTimeStepsToSkip = Integer.Parse(eltSub.GetAttribute("number_time_steps"))
            ' IIf returns Object, so the chosen enum is converted to Integer and then back to
            ' TransitionType. use_skip_first "true" gives First and "false" gives Last.
            FlowRegimeInputFilesTransitionType = CType(CInt(IIf(Boolean.Parse(eltSub.GetAttribute("use_skip_first")), HDF5Import.TransitionType.First, HDF5Import.TransitionType.Last)), HDF5Import.TransitionType)
        Else
            UseFlowRegimeInputFilesTransitionSkip = True
            FlowRegimeInputFilesNumberOfTimeStepsToSkip = 1
            FlowRegimeInputFilesTransitionType = HDF5Import.TransitionType.First
        End If
        ' Every child of FlowRegimeInputFiles is cast to XmlElement and its pathname attribute
        ' read. A non-element child such as a comment fails the cast.
        eltNodeList = eltSub.ChildNodes
        For i = 0 To eltNodeList.Count - 1
            FlowRegimeInputFiles.Add(CType(eltNodeList(i), XmlElement).GetAttribute("pathname"))
        Next

        eltSub = CType(eltInput.SelectSingleNode("DateAndTime"), XmlElement)
        InputDateAndTimeUseHDFTable = Boolean.Parse(eltSub.GetAttribute("use_table_in_hdf"))
        eltSub = Nothing


        eltSub = CType(eltInput.SelectSingleNode("TimeSeriesTables"), XmlElement)
        ' Convert.ToInt32 throws on a missing or non-numeric value. Only 1 enables both tables,
        ' and 0 or any other integer disables them.
        If (Convert.ToInt32(eltSub.GetAttribute("value"))) = 1 Then
            UseBothInputTimesSeriesTables = True
        Else
            UseBothInputTimesSeriesTables = False
        End If
        eltSub = Nothing

        eltSub = CType(eltInput.SelectSingleNode("TimeSeriesValues"), XmlElement)
        ' CInt converts the attribute text, and the cast to the enum does not reject out-of-range
        ' numbers. For example, "1" gives PeriodAverage, while "5" is kept as an unnamed value.
        InputTimeSeriesValues.TimeSeriesType = CType(CInt(eltSub.GetAttribute("ts_type")), HDF5Import.TSType)
        InputTimeSeriesValues.TimeSeriesTransformType = CType(CInt(eltSub.GetAttribute("use_daily")), HDF5Import.TransFormType)
        eltSub = Nothing

        ' HDFTable is read before either ColumnRow section because the HDF table ColumnRow sits
        ' beneath it.
        eltSub = CType(eltInput.SelectSingleNode("DateAndTime/HDFTable"), XmlElement)
        InputDateAndTimeHDFTableName = eltSub.GetAttribute("table_name")
        InputDateAndTimeHDFTableRows = Long.Parse(eltSub.GetAttribute("rows"))
        InputDateAndTimeHDFTableCols = Long.Parse(eltSub.GetAttribute("cols"))
        InputDateAndTimeHDFTableTableType = eltSub.GetAttribute("table_type")

        ' ColumnRow appears here only when the HDF table supplies the timestamps. The Start and
        ' End inner text holds the row numbers and the enabled attribute holds the switch.
        If IsNothing(eltInput.SelectSingleNode("DateAndTime/HDFTable/ColumnRow")) = False Then
            eltSub = CType(eltInput.SelectSingleNode("DateAndTime/HDFTable/ColumnRow/Start"), XmlElement)
            InputDateAndTimeHDFTableNameColumnRowUseStart = Boolean.Parse(eltSub.GetAttribute("enabled"))
            InputDateAndTimeHDFTableNameColumnRowStart = Long.Parse(eltSub.InnerText)

            eltSub = CType(eltInput.SelectSingleNode("DateAndTime/HDFTable/ColumnRow/End"), XmlElement)
            InputDateAndTimeHDFTableNameColumnRowUseEnd = Boolean.Parse(eltSub.GetAttribute("enabled"))
            InputDateAndTimeHDFTableNameColumnRowEnd = Long.Parse(eltSub.InnerText)
        End If

        eltSub = CType(eltInput.SelectSingleNode("DateAndTime/SpecifyStartAndEnd/DateTimes"), XmlElement)
        ' A blank or absent attribute leaves the current value, which on a fresh instance is
        ' DateTime's default. ParseExact with the invariant culture expects "/" literally,
        ' matching what AsXML writes with en-US.
        If eltSub.HasAttribute("starting") AndAlso eltSub.GetAttribute("starting").Trim.Length > 0 Then
            InputSpecifyStartAndEndStarting = DateTime.ParseExact(eltSub.GetAttribute("starting"), "MM/dd/yyyy HHmm", CultureInfo.InvariantCulture)
        End If

        If eltSub.HasAttribute("ending") AndAlso eltSub.GetAttribute("ending").Trim.Length > 0 Then
            InputSpecifyStartAndEndEnding = DateTime.ParseExact(eltSub.GetAttribute("ending"), "MM/dd/yyyy HHmm", CultureInfo.InvariantCulture)
        End If
        eltSub = CType(eltInput.SelectSingleNode("DateAndTime/SpecifyStartAndEnd/Interval"), XmlElement)
        InputSpecifyStartAndEndInterval = Integer.Parse(eltSub.GetAttribute("minutes"))

        ' Sets the same four properties as the HDF table branch. AsXML writes only one of the two
        ' sections, but if both are present this later one wins.
        If IsNothing(eltInput.SelectSingleNode("DateAndTime/SpecifyStartAndEnd/ColumnRow")) = False Then
            eltSub = CType(eltInput.SelectSingleNode("DateAndTime/SpecifyStartAndEnd/ColumnRow/Start"), XmlElement)
            InputDateAndTimeHDFTableNameColumnRowUseStart = Boolean.Parse(eltSub.GetAttribute("enabled"))
            InputDateAndTimeHDFTableNameColumnRowStart = Long.Parse(eltSub.InnerText)

            eltSub = CType(eltInput.SelectSingleNode("DateAndTime/SpecifyStartAndEnd/ColumnRow/End"), XmlElement)
            InputDateAndTimeHDFTableNameColumnRowUseEnd = Boolean.Parse(eltSub.GetAttribute("enabled"))
            InputDateAndTimeHDFTableNameColumnRowEnd = Long.Parse(eltSub.InnerText)
        End If

        ' Each Table element becomes one HDF5TimeSeriesTable in document order. rows and cols must
        ' parse as Long.
        eltNodeList = eltInput.SelectNodes("TimeSeriesTables/Table")
        For i = 0 To eltNodeList.Count - 1
            Dim t As New HDF5TimeSeriesTable
            With t
                .Name = CType(eltNodeList(i), XmlElement).GetAttribute("table_name")
                .DataType = CType(eltNodeList(i), XmlElement).GetAttribute("data_type")
                .Units = CType(eltNodeList(i), XmlElement).GetAttribute("units")
                .Rows = Long.Parse(CType(eltNodeList(i), XmlElement).GetAttribute("rows"))
                .Columns = Long.Parse(CType(eltNodeList(i), XmlElement).GetAttribute("cols"))
                .TableType = CType(eltNodeList(i), XmlElement).GetAttribute("table_type")
                ' A clone of the local table is stored, so the list holds an object not referenced
                ' anywhere else.
                Me.InputTimesSeriesTables.Add(CType(t.Clone, HDF5TimeSeriesTable))
            End With
        Next

        Dim eltColRows As XmlElement
        Dim eltColRowsStart As XmlElement
        Dim eltMissingDataIdentifiers As XmlElement

        ' ColumnRows must exist with both userows and useall, even when no selections follow.
        eltColRows = CType(eltInput.SelectSingleNode("TimeSeriesValues/ColumnRows"), XmlElement)
        InputTimeSeriesValues.ColumnRowsUseRows = Boolean.Parse(eltColRows.GetAttribute("userows"))
        InputTimeSeriesValues.ColumnRowsUseAll = Boolean.Parse(eltColRows.GetAttribute("useall"))
        eltColRows = Nothing

        ' Each selection is a column or row number stored as Long. An empty Selections element
        ' leaves the list unchanged.
        eltNodeList = eltInput.SelectNodes("TimeSeriesValues/ColumnRows/Selections/Selection")
        For i = 0 To eltNodeList.Count - 1
            InputTimeSeriesValues.ListSelectedColsRows.Add(Long.Parse(CType(eltNodeList(i), XmlElement).GetAttribute("value")))
        Next

        eltColRowsStart = CType(eltInput.SelectSingleNode("TimeSeriesValues/ColumnRows/StartOnColumnRow"), XmlElement)
        InputTimeSeriesValues.ColumnRowsStartOnColumnRowUse = Boolean.Parse(eltColRowsStart.GetAttribute("enabled"))
        InputTimeSeriesValues.ColumnRowsStartOnColumnRowValue = Long.Parse(eltColRowsStart.GetAttribute("value"))
        eltColRowsStart = Nothing

        eltMissingDataIdentifiers = CType(eltInput.SelectSingleNode("TimeSeriesValues/MissingDataIdentifiers"), XmlElement)
        ' If enabled is absent, UseMissingDataIdentifiers keeps whatever value the nested object
        ' already holds.
        If eltMissingDataIdentifiers.HasAttribute("enabled") Then
            InputTimeSeriesValues.UseMissingDataIdentifiers = Boolean.Parse(eltMissingDataIdentifiers.GetAttribute("enabled"))
        End If
        eltMissingDataIdentifiers = Nothing

        ' Missing-data markers are kept as raw strings from each Value's inner text, with no
        ' parsing or trimming.
        eltNodeList = eltInput.SelectNodes("TimeSeriesValues/MissingDataIdentifiers/Value")
        For i = 0 To eltNodeList.Count - 1
            InputTimeSeriesValues.MissingDataIdentifiers.Add(CType(eltNodeList(i), XmlElement).InnerText)
        Next
        ' FlowRegimeNaming is a sibling of Input under the root, not a child of Input.
        eltFlowRegimeNaming = CType(eltRoot.SelectSingleNode("FlowRegimeNaming"), XmlElement)


        eltSub = CType(eltFlowRegimeNaming.SelectSingleNode("Prefix"), XmlElement)
        FlowRegimeNaming.Prefix = eltSub.InnerText
        eltSub = Nothing

        eltSub = CType(eltFlowRegimeNaming.SelectSingleNode("Suffix"), XmlElement)
        FlowRegimeNaming.UseHDFLabelforSuffix = Boolean.Parse(eltSub.GetAttribute("use_hdf_label"))
        FlowRegimeNaming.SuffixValue = Integer.Parse(eltSub.GetAttribute("value"))
        eltSub = Nothing

        ' DateTime.Parse with the invariant culture reads month first, which matches the
        ' "MM/dd/yyyy HH:mm:ss" text AsXML writes. Empty inner text throws.
        eltSub = CType(eltFlowRegimeNaming.SelectSingleNode("PeriodOfRecord/Starting"), XmlElement)
        FlowRegimeNaming.UsePeriodOfRecordStarting = Boolean.Parse(eltSub.GetAttribute("enabled"))
        FlowRegimeNaming.PeriodOfRecordStarting = DateTime.Parse(eltSub.InnerText, System.Globalization.CultureInfo.InvariantCulture)
        eltSub = Nothing

        eltSub = CType(eltFlowRegimeNaming.SelectSingleNode("PeriodOfRecord/Ending"), XmlElement)
        FlowRegimeNaming.UsePeriodOfRecordEnding = Boolean.Parse(eltSub.GetAttribute("enabled"))
        FlowRegimeNaming.PeriodOfRecordEnding = DateTime.Parse(eltSub.InnerText, System.Globalization.CultureInfo.InvariantCulture)
        eltSub = Nothing

        eltSub = CType(eltFlowRegimeNaming.SelectSingleNode("AssociateWithGroup"), XmlElement)
        FlowRegimeNaming.AssociateWithGroup = Boolean.Parse(eltSub.GetAttribute("enabled"))
        ' group_id must be an integer. group_name is taken as-is and may be empty.
        FlowRegimeNaming.AssociateWithGroupID = Integer.Parse(eltSub.GetAttribute("group_id"))
        FlowRegimeNaming.AssociateWithGroupName = eltSub.GetAttribute("group_name")
        eltSub = Nothing

        ' LimitArrays is optional on read. When it is absent, LimitArraysOuput and its list keep
        ' their current values.
        If IsNothing(eltRoot.SelectSingleNode("LimitArrays")) = False Then
            eltLimitArraysOutput = CType(eltRoot.SelectSingleNode("LimitArrays"), XmlElement)
            Me.LimitArraysOuput = Boolean.Parse(eltLimitArraysOutput.GetAttribute("enabled"))
            For Each eltSubSub In eltLimitArraysOutput.SelectNodes("Selections/Selection")
                Me.ListLimitArraysSelectedColsRows.Add(Long.Parse(eltSubSub.GetAttribute("value")))
            Next

        End If

    End Sub

    ''' <summary>
    ''' Builds a new element owned by a private XmlDocument. A caller inserting it into another
    ''' document must import it into that document first. Nodes are created detached, filled, then
    ''' appended as deep copies. A path lookup such as SelectSingleNode("DateAndTime") works only
    ''' after that parent's copy has been appended, so the order of appends here matters.
    ''' </summary>
    Public Function AsXML() As XmlElement
        Dim xmlDoc As New XmlDocument
        Dim xmlElt As XmlElement
        Dim eltNode As XmlElement
        Dim eltTables As XmlElement
        Dim eltFlowRegimeNaming As XmlElement

        ' A fixed culture keeps "/" as the date separator and month-first order whatever the
        ' machine's culture is, so SetFromXML can parse the text back.
        Dim cultEnUS As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")


        xmlElt = xmlDoc.CreateElement("HDF5Import")

        Dim eltHDF5ImportBase As XmlElement
        eltHDF5ImportBase = xmlDoc.CreateElement("Input")

        eltHDF5ImportBase.SetAttribute("use_time_link_multiple_hdf_files", Me.UseTimeLinkMultipleHDFFiles.ToString.ToLower)

        ' This element is appended directly and then looked up again by path, so its attributes
        ' are set on the node that is actually in the tree.
        eltHDF5ImportBase.AppendChild(xmlDoc.CreateElement("FlowRegimeInputFiles"))
        eltNode = CType(eltHDF5ImportBase.SelectSingleNode("FlowRegimeInputFiles"), XmlElement)
        eltNode.SetAttribute("use_transition_for_time_link", Me.UseFlowRegimeInputFilesTransitionSkip.ToString.ToLower)
        ' TransitionType becomes a boolean: First writes "true" and Last writes "false", the
        ' reverse of the mapping in SetFromXML.
        eltNode.SetAttribute("use_skip_first", CStr(IIf(Me.FlowRegimeInputFilesTransitionType = HDF5Import.TransitionType.First, "true", "false")))
        eltNode.SetAttribute("number_time_steps", Me.FlowRegimeInputFilesNumberOfTimeStepsToSkip.ToString)


        eltNode = xmlDoc.CreateElement("DateAndTime")
        eltNode.SetAttribute("use_table_in_hdf", Me.InputDateAndTimeUseHDFTable.ToString.ToLower)
        ' The appended node is a copy. Later changes to eltNode do not reach the tree, which is
        ' why eltNode can be reused for the next element.
        eltHDF5ImportBase.AppendChild(eltNode.CloneNode(True))

        eltNode = xmlDoc.CreateElement("TimeSeriesTables")
        ' The boolean is written as 1 or 0 rather than true or false, because SetFromXML reads
        ' this attribute with Convert.ToInt32.
        eltNode.SetAttribute("value", IIf(Me.UseBothInputTimesSeriesTables = True, 1, 0).ToString)
        eltHDF5ImportBase.AppendChild(eltNode.CloneNode(True))

        eltNode = xmlDoc.CreateElement("TimeSeriesValues")
        ' Enums are written as their integer values. For example, PeriodAverage writes "1" and
        ' None writes "-1".
        eltNode.SetAttribute("ts_type", Convert.ToInt32(Me.InputTimeSeriesValues.TimeSeriesType).ToString)
        eltNode.SetAttribute("use_daily", Convert.ToInt32(Me.InputTimeSeriesValues.TimeSeriesTransformType).ToString)
        eltHDF5ImportBase.AppendChild(eltNode.CloneNode(True))


        ' File entries go under FlowRegimeInputFiles, which already exists in the tree. SetFromXML
        ' reads these back by position from the element's children.
        For i = 0 To Me.FlowRegimeInputFiles.Count - 1
            eltNode = xmlDoc.CreateElement("FlowRegimeInputFile")

            eltNode.SetAttribute("pathname", Me.FlowRegimeInputFiles(i))
            eltHDF5ImportBase.SelectSingleNode("FlowRegimeInputFiles").AppendChild(eltNode.CloneNode(True))
        Next

        ' HDFTable is written even when the HDF table is not used, because SetFromXML reads it
        ' unconditionally.
        eltNode = xmlDoc.CreateElement("HDFTable")
        eltNode.SetAttribute("table_name", Me.InputDateAndTimeHDFTableName)
        eltNode.SetAttribute("rows", Me.InputDateAndTimeHDFTableRows.ToString)
        eltNode.SetAttribute("cols", Me.InputDateAndTimeHDFTableCols.ToString)
        eltNode.SetAttribute("table_type", Me.InputDateAndTimeHDFTableTableType)

        eltHDF5ImportBase.SelectSingleNode("DateAndTime").AppendChild(eltNode.CloneNode(True))

        ' The shared start/end row settings go under HDFTable only in HDF table mode. The branch
        ' at the matching check below writes them under SpecifyStartAndEnd in the other mode, so
        ' exactly one ColumnRow is produced.
        If Me.InputDateAndTimeUseHDFTable = True Then
            eltHDF5ImportBase.SelectSingleNode("DateAndTime/HDFTable").AppendChild(xmlDoc.CreateElement("ColumnRow"))
            eltNode = xmlDoc.CreateElement("Start")
            eltNode.SetAttribute("enabled", Me.InputDateAndTimeHDFTableNameColumnRowUseStart.ToString.ToLower)
            eltNode.InnerText = Me.InputDateAndTimeHDFTableNameColumnRowStart.ToString
            eltHDF5ImportBase.SelectSingleNode("DateAndTime/HDFTable/ColumnRow").AppendChild(eltNode.CloneNode(True))

            eltNode = xmlDoc.CreateElement("End")
            eltNode.SetAttribute("enabled", Me.InputDateAndTimeHDFTableNameColumnRowUseEnd.ToString.ToLower)
            eltNode.InnerText = Me.InputDateAndTimeHDFTableNameColumnRowEnd.ToString
            eltHDF5ImportBase.SelectSingleNode("DateAndTime/HDFTable/ColumnRow").AppendChild(eltNode.CloneNode(True))
        End If
        ' SpecifyStartAndEnd, DateTimes and Interval are written in both modes, because SetFromXML
        ' requires DateTimes and Interval.
        eltNode = xmlDoc.CreateElement("SpecifyStartAndEnd")
        eltHDF5ImportBase.SelectSingleNode("DateAndTime").AppendChild(eltNode.CloneNode(True))

        eltNode = xmlDoc.CreateElement("DateTimes")
        ' With en-US and this format, half past two in the afternoon is written as 1430, with the
        ' date month first.
        eltNode.SetAttribute("starting", Me.InputSpecifyStartAndEndStarting.ToString("MM/dd/yyyy HHmm", cultEnUS))
        eltNode.SetAttribute("ending", Me.InputSpecifyStartAndEndEnding.ToString("MM/dd/yyyy HHmm", cultEnUS))
        eltHDF5ImportBase.SelectSingleNode("DateAndTime/SpecifyStartAndEnd").AppendChild(eltNode.CloneNode(True))

        eltNode = xmlDoc.CreateElement("Interval")
        eltNode.SetAttribute("minutes", Me.InputSpecifyStartAndEndInterval.ToString)
        eltHDF5ImportBase.SelectSingleNode("DateAndTime/SpecifyStartAndEnd").AppendChild(eltNode.CloneNode(True))

        If Me.InputDateAndTimeUseHDFTable = False Then
            eltHDF5ImportBase.SelectSingleNode("DateAndTime/SpecifyStartAndEnd").AppendChild(xmlDoc.CreateElement("ColumnRow"))
            eltNode = xmlDoc.CreateElement("Start")
            eltNode.SetAttribute("enabled", Me.InputDateAndTimeHDFTableNameColumnRowUseStart.ToString.ToLower)
            eltNode.InnerText = Me.InputDateAndTimeHDFTableNameColumnRowStart.ToString
            eltHDF5ImportBase.SelectSingleNode("DateAndTime/SpecifyStartAndEnd/ColumnRow").AppendChild(eltNode.CloneNode(True))

            eltNode = xmlDoc.CreateElement("End")
            eltNode.SetAttribute("enabled", Me.InputDateAndTimeHDFTableNameColumnRowUseEnd.ToString.ToLower)
            eltNode.InnerText = Me.InputDateAndTimeHDFTableNameColumnRowEnd.ToString
            eltHDF5ImportBase.SelectSingleNode("DateAndTime/SpecifyStartAndEnd/ColumnRow").AppendChild(eltNode.CloneNode(True))
        End If

        ' One Table element per entry, in list order, under TimeSeriesTables, which was appended
        ' earlier.
        For Each t As HDF5TimeSeriesTable In Me.InputTimesSeriesTables
            eltNode = xmlDoc.CreateElement("Table")
            eltNode.SetAttribute("table_name", t.Name)
            eltNode.SetAttribute("data_type", t.DataType)
            eltNode.SetAttribute("units", t.Units)
            eltNode.SetAttribute("rows", t.Rows.ToString)
            eltNode.SetAttribute("cols", t.Columns.ToString)
            eltNode.SetAttribute("table_type", t.TableType)
            eltHDF5ImportBase.SelectSingleNode("TimeSeriesTables").AppendChild(eltNode.CloneNode(True))
        Next

        eltNode = xmlDoc.CreateElement("ColumnRows")
        eltNode.SetAttribute("userows", Me.InputTimeSeriesValues.ColumnRowsUseRows.ToString.ToLower)
        eltNode.SetAttribute("useall", Me.InputTimeSeriesValues.ColumnRowsUseAll.ToString.ToLower)
        ' Selections is added inside ColumnRows before the copy is appended, so the path lookup in
        ' the loop below finds it.
        eltNode.AppendChild(xmlDoc.CreateElement("Selections"))
        eltHDF5ImportBase.SelectSingleNode("TimeSeriesValues").AppendChild(eltNode.CloneNode(True))

        For i = 0 To Me.InputTimeSeriesValues.ListSelectedColsRows.Count - 1
            eltNode = xmlDoc.CreateElement("Selection")
            eltNode.SetAttribute("value", Me.InputTimeSeriesValues.ListSelectedColsRows(i).ToString)
            eltHDF5ImportBase.SelectSingleNode("TimeSeriesValues/ColumnRows/Selections").AppendChild(eltNode.CloneNode(True))
        Next

        ' StartOnColumnRow is placed after Selections inside ColumnRows. SetFromXML finds it by
        ' path, so its position does not matter on read.
        eltNode = xmlDoc.CreateElement("StartOnColumnRow")
        eltNode.SetAttribute("enabled", Me.InputTimeSeriesValues.ColumnRowsStartOnColumnRowUse.ToString.ToLower)
        eltNode.SetAttribute("value", Me.InputTimeSeriesValues.ColumnRowsStartOnColumnRowValue.ToString)
        eltHDF5ImportBase.SelectSingleNode("TimeSeriesValues/ColumnRows").AppendChild(eltNode.CloneNode(True))

        ' The enabled attribute is always written, although SetFromXML treats it as optional.
        eltNode = xmlDoc.CreateElement("MissingDataIdentifiers")
        eltNode.SetAttribute("enabled", Me.InputTimeSeriesValues.UseMissingDataIdentifiers.ToString.ToLower)
        eltHDF5ImportBase.SelectSingleNode("TimeSeriesValues").AppendChild(eltNode.CloneNode(True))


        ' Each missing-data marker becomes a Value element with the string as inner text, in list
        ' order.
        For i = 0 To Me.InputTimeSeriesValues.MissingDataIdentifiers.Count - 1
            eltNode = xmlDoc.CreateElement("Value")
            eltNode.InnerText = Me.InputTimeSeriesValues.MissingDataIdentifiers.Item(i)
            eltHDF5ImportBase.SelectSingleNode("TimeSeriesValues/MissingDataIdentifiers").AppendChild(eltNode.CloneNode(True))
        Next

        ' The Input subtree is copied into the root only after all its children are complete.
        ' Edits to eltHDF5ImportBase after this line would not appear in the result.
        xmlElt.AppendChild(eltHDF5ImportBase.CloneNode(True))

        eltFlowRegimeNaming = xmlDoc.CreateElement("FlowRegimeNaming")

        eltNode = xmlDoc.CreateElement("Prefix")
        eltNode.InnerText = Me.FlowRegimeNaming.Prefix
        eltFlowRegimeNaming.AppendChild(eltNode.CloneNode(True))

        eltNode = xmlDoc.CreateElement("Suffix")
        eltNode.SetAttribute("use_hdf_label", Me.FlowRegimeNaming.UseHDFLabelforSuffix.ToString.ToLower)
        eltNode.SetAttribute("value", Me.FlowRegimeNaming.SuffixValue.ToString)
        eltFlowRegimeNaming.AppendChild(eltNode.CloneNode(True))

        eltFlowRegimeNaming.AppendChild(xmlDoc.CreateElement("PeriodOfRecord"))
        eltNode = xmlDoc.CreateElement("Starting")
        eltNode.SetAttribute("enabled", Me.FlowRegimeNaming.UsePeriodOfRecordStarting.ToString.ToLower)
        ' Written with seconds and colons, a different pattern from the DateTimes attributes.
        ' SetFromXML reads these with DateTime.Parse rather than ParseExact.
        eltNode.InnerText = Me.FlowRegimeNaming.PeriodOfRecordStarting.ToString("MM/dd/yyyy HH:mm:ss", cultEnUS)
        eltFlowRegimeNaming.SelectSingleNode("PeriodOfRecord").AppendChild(eltNode.CloneNode(True))

        eltNode = xmlDoc.CreateElement("Ending")
        eltNode.SetAttribute("enabled", Me.FlowRegimeNaming.UsePeriodOfRecordEnding.ToString.ToLower)
        eltNode.InnerText = Me.FlowRegimeNaming.PeriodOfRecordEnding.ToString("MM/dd/yyyy HH:mm:ss", cultEnUS)
        eltFlowRegimeNaming.SelectSingleNode("PeriodOfRecord").AppendChild(eltNode.CloneNode(True))

        eltNode = xmlDoc.CreateElement("AssociateWithGroup")
        eltNode.SetAttribute("enabled", Me.FlowRegimeNaming.AssociateWithGroup.ToString.ToLower)
        eltNode.SetAttribute("group_id", Me.FlowRegimeNaming.AssociateWithGroupID.ToString)
        eltNode.SetAttribute("group_name", Me.FlowRegimeNaming.AssociateWithGroupName)
        eltFlowRegimeNaming.AppendChild(eltNode.CloneNode(True))

        xmlElt.AppendChild(eltFlowRegimeNaming.CloneNode(True))


        ' LimitArrays is always written, with its enabled flag and any selections, even when
        ' disabled and empty.
        eltTables = xmlDoc.CreateElement("LimitArrays")
        eltTables.AppendChild(xmlDoc.CreateElement("Selections"))
        eltTables.SetAttribute("enabled", Me.LimitArraysOuput.ToString.ToLower)
        For i = 0 To Me.ListLimitArraysSelectedColsRows.Count - 1
            eltNode = xmlDoc.CreateElement("Selection")
            eltNode.SetAttribute("value", Me.ListLimitArraysSelectedColsRows(i).ToString)
            eltTables.SelectSingleNode("Selections").AppendChild(eltNode.CloneNode(True))
        Next
        xmlElt.AppendChild(eltTables.CloneNode(True))

        ' The root holds Input, FlowRegimeNaming and LimitArrays in that order, which is the
        ' structure SetFromXML expects as the element it is given.
        Return xmlElt
    End Function
End Class
