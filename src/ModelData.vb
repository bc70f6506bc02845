' Holds one model in memory and converts it to and from the model XML file: its info strings,
' time-series records, criteria, combination relationships, project tags, groups, GeoEFM data,
' custom style-sheet menus, languages and settings. ReadFrom rebuilds the collections from a file,
' emptying each one by assigning Nothing so that its lazy getter starts a new dictionary. AsXML
' walks the same state to build a new document, which WriteTo saves and MakeCurrentModelDoc
' returns as text. Three counters, kept as text in the info array, hand out criterion, time-series
' and project-tag IDs. Both loading and saving fill in IDs left at zero, so saving also changes
' state. The shared resource manager in ModLanguage must be set before any menu or error text is
' built.
Option Strict Off
Option Explicit On
Imports H5Assist
Imports Helpers.Gui
Imports VB6 = Microsoft.VisualBasic.Compatibility
Partial Public Class ModelData : Implements IDisposable
    'Data needed to update the GUI after reading a data file
    Const cNumInfo As Integer = 6
    ''' <summary>
    ''' Custom style-sheet menus keyed by submenu name. The constructor seeds them with
    ''' NewCustomStyleSheetMenu, and ReadFrom replaces or completes them from the file.
    ''' </summary>
    Private mMenuCustom As New MenuCustom
    Private mLanguageCustom As New clsLanguages
    ''' <summary>
    ''' Replaced by a new instance on every ReadFrom, then filled from Settings/OutputSelections
    ''' when the file has that element.
    ''' </summary>
    Private mOutputSelections As EFMEngine.OutputSelections
    Private mParseOutput As Boolean = False
    Private mblnUseSI As Boolean
    Private mblnCheckMissing As Boolean
    ''' <summary>
    ''' Criteria keyed by random GUID strings. The keys are never looked up: entries are reached by
    ''' 0-based position or by scanning Values, so insertion order is the order shown and saved. The
    ''' other OrderedDictionary fields below follow the same rule.
    ''' </summary>
    Private _mcolCriteria As Specialized.OrderedDictionary = Nothing
    Private _mcolComboRelationships As Specialized.OrderedDictionary = Nothing
    ''' <summary>
    ''' Seven slots, 0 to cNumInfo: Title, Author, Description, Location, then the next criterion
    ''' ID, next file location ID and next project tag ID, kept as numeric text.
    ''' </summary>
    Private mstrInfo(cNumInfo) As String
    ''' <summary>
    ''' Time-series records, addressed by 1-based indices in the public members and 0-based in the
    ''' list itself.
    ''' </summary>
    Private mTimeSeriesRecord As List(Of QZData) = New List(Of QZData)
    ''' <summary>
    ''' Copied whole from and to the model file. Its content is not interpreted here.
    ''' </summary>
    Private meltConfTrackDesc As Xml.XmlElement
    Private _mcolProjectTags As Specialized.OrderedDictionary = Nothing
    Private _mcolFlowRegimeGroups As Specialized.OrderedDictionary = Nothing
    Private _mcolRelationshipGroups As Specialized.OrderedDictionary = Nothing
    Private _mGeoEFM As GeoEFM = Nothing
    ''' <summary>
    ''' Fixed en-US culture for the missing-data values read and written and for the run dates of
    ''' the output files, so they do not depend on the user's locale.
    ''' </summary>
    Dim getCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
    ''' <summary>
    ''' Used to shorten or resolve stylesheet links in the output documents. ReadFrom sets it to the
    ''' process's current directory when the file gives none.
    ''' </summary>
    Public WorkingFolder As String = ""
    Public PlottingPositionMethodFF As QZData.enuPlotPosns
    Public PlottingPositionMethodFD As QZData.enuPlotPosns
    Public ArraysFormat As QZData.enuArraysFormat
    ''' <summary>
    ''' Keys are the text as read from the file; values are the numbers parsed from that text with
    ''' the en-US culture.
    ''' </summary>
    Private _mdictMissingDataIdentifiers As IDictionary = Nothing
    ''' <summary>
    ''' Calls ReleaseAllResources on the shared resource manager and clears it, so whoever needs
    ''' texts next must set it up again.
    ''' </summary>
    Public Sub ReleaseLanguageLock()
        'Make sure the default language isn't locked by anything.
        If Not IsNothing(ModLanguage.EFM_RM) Then
            ModLanguage.EFM_RM.ReleaseAllResources()
            ModLanguage.EFM_RM = Nothing
        End If
    End Sub
    Public Sub New()
        ' The manager is released and set up again so the default menu texts built below can be
        ' read. It is released once more at the end, so after construction ModLanguage.EFM_RM is
        ' Nothing until something sets it again.
        ReleaseLanguageLock()
        ModLanguage.CheckSetEFM_RM()
        Dim objXMLdoc As New Xml.XmlDocument
        ' The element keeps objXMLdoc as its owner after the local reference is cleared. AsXML
        ' later imports a deep clone of it.
        meltConfTrackDesc = objXMLdoc.CreateElement("ConfTrackDesc")
        objXMLdoc = Nothing
        ' assign QZData elements:
        PlottingPositionMethodFD = EFMEngine.QZData.enuPlotPosns.ppCalifornia
        PlottingPositionMethodFF = EFMEngine.QZData.enuPlotPosns.ppWeibull
        ArraysFormat = EFMEngine.QZData.enuArraysFormat.afDSS
        CheckMissing = False
        ' Every model starts with one record flagged as reference. The first FileLocations element
        ' read by ReadFrom goes into this record rather than a new one.
        mTimeSeriesRecord.Add(New QZData)
        mTimeSeriesRecord(0).IsReference = True
        ' Reading mGeoEFM runs its lazy getter, so a GeoEFM object exists before CreateNew is
        ' called on it.
        mGeoEFM.CreateNew()
        ' This depends on the resource manager set above, because every default menu item takes
        ' its text from it.
        NewCustomStyleSheetMenu()
        mOutputSelections = New EFMEngine.OutputSelections
        ReleaseLanguageLock()
    End Sub
    Public Property LanguagesCustom() As clsLanguages
        Get
            Return mLanguageCustom
        End Get
        Set(ByVal Value As clsLanguages)
            mLanguageCustom = Value
        End Set
    End Property
    Public Property MenuCustom() As MenuCustom
        Get
            Return mMenuCustom
        End Get
        Set(ByVal Value As MenuCustom)
            mMenuCustom = Value
        End Set
    End Property
    Public Property OutputSelections() As OutputSelections
        Get
            Return mOutputSelections
        End Get
        Set(ByVal Value As OutputSelections)
            mOutputSelections = Value
        End Set
    End Property
    Public Property ParseOutput() As Boolean
        Get
            Return mParseOutput
        End Get
        Set(ByVal Value As Boolean)
            mParseOutput = Value
        End Set
    End Property
    ''' <summary>
    ''' Assigning Nothing here is how ReadFrom empties the list: the next read creates a new empty
    ''' dictionary, so callers never see Nothing. The other lazy properties below work the same way.
    ''' </summary>
    Private Property mcolCriteria() As Specialized.OrderedDictionary
        Get
            If _mcolCriteria Is Nothing Then
                _mcolCriteria = New Specialized.OrderedDictionary
            End If
            Return _mcolCriteria
        End Get
        Set(ByVal Value As Specialized.OrderedDictionary)
            _mcolCriteria = Value
        End Set
    End Property
    Private Property mcolComboRelationships() As Specialized.OrderedDictionary
        Get
            If _mcolComboRelationships Is Nothing Then
                _mcolComboRelationships = New Specialized.OrderedDictionary
            End If
            Return _mcolComboRelationships
        End Get
        Set(ByVal Value As Specialized.OrderedDictionary)
            _mcolComboRelationships = Value
        End Set
    End Property
    Private Property mcolProjectTags() As Specialized.OrderedDictionary
        Get
            If _mcolProjectTags Is Nothing Then
                _mcolProjectTags = New Specialized.OrderedDictionary
            End If
            Return _mcolProjectTags
        End Get
        Set(ByVal Value As Specialized.OrderedDictionary)
            _mcolProjectTags = Value
        End Set
    End Property
    Private Property mcolFlowRegimeGroups() As Specialized.OrderedDictionary
        Get
            If _mcolFlowRegimeGroups Is Nothing Then
                _mcolFlowRegimeGroups = New Specialized.OrderedDictionary
            End If
            Return _mcolFlowRegimeGroups
        End Get
        Set(ByVal Value As Specialized.OrderedDictionary)
            _mcolFlowRegimeGroups = Value
        End Set
    End Property
    Private Property mcolRelationshipGroups() As Specialized.OrderedDictionary
        Get
            If _mcolRelationshipGroups Is Nothing Then
                _mcolRelationshipGroups = New Specialized.OrderedDictionary
            End If
            Return _mcolRelationshipGroups
        End Get
        Set(ByVal Value As Specialized.OrderedDictionary)
            _mcolRelationshipGroups = Value
        End Set
    End Property
    ''' <summary>
    ''' GeoEFMData and every internal use go through this getter, so a GeoEFM object exists whenever
    ''' it is read.
    ''' </summary>
    Private Property mGeoEFM() As GeoEFM
        Get
            If _mGeoEFM Is Nothing Then
                _mGeoEFM = New GeoEFM
            End If
            Return _mGeoEFM
        End Get
        Set(ByVal Value As GeoEFM)
            _mGeoEFM = Value
        End Set
    End Property
    ''' <summary>
    ''' The dictionary is created on first read. ReadFrom only adds to it and never empties it, so
    ''' identifiers from an earlier load stay unless a caller replaces the dictionary.
    ''' </summary>
    Private Property mdictMissingDataIdentifiers() As IDictionary
        Get
            If _mdictMissingDataIdentifiers Is Nothing Then
                _mdictMissingDataIdentifiers = New SortedDictionary
            End If
            Return _mdictMissingDataIdentifiers
        End Get
        Set(ByVal Value As IDictionary)
            _mdictMissingDataIdentifiers = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting Nothing resets the list: the next read creates a new empty dictionary.
    ''' </summary>
    Public Property MissingDataIdentifiers() As IDictionary
        Get
            Return mdictMissingDataIdentifiers
        End Get
        Set(ByVal Value As IDictionary)
            mdictMissingDataIdentifiers = Value
        End Set
    End Property
    ''' <summary>
    ''' This indexer is 1-based. An index of 0 or below returns Nothing. When index is one past the
    ''' end, a new empty record is appended and returned; for example, with 2 records, index 3 adds
    ''' and returns the third. Only one record is added per call, so index may exceed the count by
    ''' at most one.
    ''' </summary>
    Default Public ReadOnly Property QZData(ByVal index As Integer) As QZData
        Get
            If index > 0 Then
                If (mTimeSeriesRecord.Count < index) Then
                    mTimeSeriesRecord.Add(New QZData)
                End If
                Return mTimeSeriesRecord(index - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the 1-based position of the first record flagged as reference, or 0 when none is
    ''' flagged.
    ''' </summary>
    Public Property ReferenceTimeSeriesRecord() As Integer
        Get
            For i = 1 To mTimeSeriesRecord.Count
                If mTimeSeriesRecord(i - 1).IsReference Then
                    Return i
                End If
            Next
            Return 0
        End Get
        Set(ByVal Value As Integer)
            ' Given index of reference record, set all IsReference to false but Value
            For i = 1 To mTimeSeriesRecord.Count
                ' Each flag becomes the result of comparing its position with Value. With 3
                ' records and Value 2 the flags become False, True, False; Value 0 clears them
                ' all.
                mTimeSeriesRecord(i - 1).IsReference = i = Value
            Next
        End Set
    End Property
    Public Property UseSI() As Boolean
        Get
            Return mblnUseSI
        End Get
        Set(ByVal Value As Boolean)
            mblnUseSI = Value
        End Set
    End Property
    ''' <summary>
    ''' Only index 0 is accepted, and it returns an empty string. Every other index raises error 5.
    ''' </summary>
    Public ReadOnly Property FileProperty(ByVal index As Integer) As String
        Get
            If index = 0 Then
                FileProperty = ""
            Else
                Err.Raise(5)
            End If
        End Get
    End Property
    Public ReadOnly Property ConfTrackDesc() As Xml.XmlElement
        Get
            Return meltConfTrackDesc
        End Get
    End Property
    ''' <summary>
    ''' index is 1-based and read by position. An index outside 1 to CriterionCount makes
    ''' OrderedDictionary throw.
    ''' </summary>
    Public ReadOnly Property CriterionByIndex(ByVal index As Integer) As Criterion
        Get
            Return mcolCriteria.Item(index - 1)
        End Get
    End Property
    Public ReadOnly Property ComboRelByIndex(ByVal index As Integer) As ProjComboRel
        Get
            Return mcolComboRelationships.Item(index - 1)
        End Get
    End Property
    ''' <summary>
    ''' Linear scan by name; the first match ends the loop.
    ''' </summary>
    Public ReadOnly Property CriterionExists(ByVal Name As String) As Boolean
        Get
            Dim bReturn As Boolean
            Dim oCrit As Criterion
            bReturn = False
            For Each oCrit In mcolCriteria.Values
                If oCrit.CriterionName = Name Then
                    bReturn = True
                    Exit For
                End If
            Next
            Return bReturn
        End Get
    End Property
    ''' <summary>
    ''' Returns the ID of the first criterion with this name, or -1 when there is none.
    ''' </summary>
    Public ReadOnly Property GetCriterionID(ByVal Name As String) As Integer
        Get
            Dim oCrit As Criterion
            GetCriterionID = -1
            For Each oCrit In mcolCriteria.Values
                If oCrit.CriterionName = Name Then
                    GetCriterionID = oCrit.ID
                    Exit For
                End If
            Next
        End Get
    End Property
    ''' <summary>
    ''' Returns the name of the first criterion with this ID, or an empty string when there is none.
    ''' </summary>
    Public ReadOnly Property GetCriterionName(ByVal ID As Integer) As String
        Get
            Dim oCrit As Criterion
            GetCriterionName = ""
            For Each oCrit In mcolCriteria.Values
                If oCrit.ID = ID Then
                    GetCriterionName = oCrit.CriterionName
                    Exit For
                End If
            Next
        End Get
    End Property
    ''' <summary>
    ''' The loop has no early exit, so when several records share a name the ID of the last one is
    ''' returned. The result is 0 when none matches.
    ''' </summary>
    Public ReadOnly Property GetTSID(ByVal Name As String) As Integer
        Get
            GetTSID = 0
            For i = 1 To Me.TimeSeriesRecordFileCount()
                If Me.QZData(i).TSIdentifier = Name Then
                    GetTSID = Me.QZData(i).TSID
                End If
            Next i
        End Get
    End Property
    ''' <summary>
    ''' Returns the identifier of the first record with this ID, or an empty string when none
    ''' matches.
    ''' </summary>
    Public ReadOnly Property GetTSName(ByVal ID As Integer) As String
        Get
            GetTSName = ""
            For i = 1 To Me.TimeSeriesRecordFileCount()
                If Me.QZData(i).TSID = ID Then
                    GetTSName = Me.QZData(i).TSIdentifier
                    Exit For
                End If
            Next i
        End Get
    End Property
    Public ReadOnly Property ComboRelExists(ByVal Name As String) As Boolean
        Get
            Dim bReturn As Boolean
            Dim oCombo As ProjComboRel
            bReturn = False
            For Each oCombo In mcolComboRelationships.Values
                If oCombo.Name = Name Then
                    bReturn = True
                    Exit For
                End If
            Next
            Return bReturn
        End Get
    End Property
    ''' <summary>
    ''' Returns the criterion object itself, so callers edit it in place. The result is Nothing when
    ''' no criterion has the name.
    ''' </summary>
    Public ReadOnly Property Criterion(ByVal Name As String) As Criterion
        Get
            Dim oCrit As Criterion
            Criterion = Nothing
            For Each oCrit In mcolCriteria.Values
                If oCrit.CriterionName = Name Then
                    Criterion = oCrit
                    Exit For
                End If
            Next
        End Get
    End Property
    Public ReadOnly Property ComboRel(ByVal Name As String) As ProjComboRel
        Get
            Dim oCombo As ProjComboRel
            ComboRel = Nothing
            For Each oCombo In mcolComboRelationships.Values
                If oCombo.Name = Name Then
                    ComboRel = oCombo
                    Exit For
                End If
            Next
        End Get
    End Property
    ''' <summary>
    ''' index runs from 0 to cNumInfo. Slots 4 to 6 are the ID counters that GetNextCritID,
    ''' GetNextTSID and GetNextProjectTagID read and advance.
    ''' </summary>
    Public Property Info(ByVal index As Integer) As String
        Get
            Info = mstrInfo(index)
        End Get
        Set(ByVal Value As String)
            mstrInfo(index) = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter does not extend the list, so it needs an existing 1-based index. The setter
    ''' appends one record when index is one past the end, and replaces an empty slot with a new
    ''' record.
    ''' </summary>
    Public Property TimeSeriesIdentifier(ByVal index As Integer) As String
        Get
            Return mTimeSeriesRecord(index - 1).TSIdentifier
        End Get
        Set(ByVal Value As String)
            If (mTimeSeriesRecord.Count < index) Then
                mTimeSeriesRecord.Add(New QZData)
            End If

            If (IsNothing(mTimeSeriesRecord(index - 1))) Then
                mTimeSeriesRecord(index - 1) = New QZData
            End If
            mTimeSeriesRecord(index - 1).TSIdentifier = Value
        End Set
    End Property
    ''' <summary>
    ''' Typed as String while the record's TSID is numeric; Option Strict Off converts in both
    ''' directions, so the text must be numeric.
    ''' </summary>
    Public Property TimeSeriesID(ByVal index As Integer) As String
        Get
            Return mTimeSeriesRecord(index - 1).TSID
        End Get
        Set(ByVal Value As String)
            If (mTimeSeriesRecord.Count < index) Then
                mTimeSeriesRecord.Add(New QZData)
            End If
            mTimeSeriesRecord(index - 1).TSID = Value
        End Set
    End Property
    Public Property TimeSeriesRecordFile(ByVal index As Integer) As String
        Get
            Return mTimeSeriesRecord(index - 1).TSRecordFile
        End Get
        Set(ByVal Value As String)
            If (mTimeSeriesRecord.Count < index) Then
                mTimeSeriesRecord.Add(New QZData)
            End If
            mTimeSeriesRecord(index - 1).TSRecordFile = Value
        End Set
    End Property
    ''' <summary>
    ''' Counts every record, valid or not, including the reference record the constructor creates.
    ''' </summary>
    Public ReadOnly Property TimeSeriesRecordFileCount() As Integer
        Get
            Return mTimeSeriesRecord.Count
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other getters, this one appends a record when index is one past the end, so
    ''' reading it can grow the list. The setter needs an existing index.
    ''' </summary>
    Public Property TimeSeriesRecordActive(ByVal index As Integer) As Boolean
        Get
            If (mTimeSeriesRecord.Count < index) Then
                mTimeSeriesRecord.Add(New QZData)
            End If
            Return mTimeSeriesRecord(index - 1).Active
        End Get
        Set(ByVal Value As Boolean)
            mTimeSeriesRecord(index - 1).Active = Value
        End Set
    End Property
    Public ReadOnly Property CriterionCount() As Integer
        Get
            Return mcolCriteria.Count
        End Get
    End Property
    Public ReadOnly Property ComboRelCount() As Integer
        Get
            Return mcolComboRelationships.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns a new dictionary with fresh GUID keys, so it is a snapshot of the names in order.
    ''' Editing it does not touch the criteria.
    ''' </summary>
    Public ReadOnly Property CriterionNames() As Specialized.OrderedDictionary
        Get
            CriterionNames = New Specialized.OrderedDictionary
            For Each o As Criterion In mcolCriteria.Values
                CriterionNames.Add(Guid.NewGuid.ToString(), o.CriterionName)
            Next
        End Get
    End Property
    Public ReadOnly Property ComboRelNames() As Specialized.OrderedDictionary
        Get
            ComboRelNames = New Specialized.OrderedDictionary
            For Each o As ProjComboRel In mcolComboRelationships.Values
                ComboRelNames.Add(Guid.NewGuid.ToString(), o.Name)
            Next
        End Get
    End Property
    ''' <summary>
    ''' Built from the application's own folder, not the working folder.
    ''' </summary>
    Public ReadOnly Property ShellExePathname() As String
        Get
            ShellExePathname = My.Application.Info.DirectoryPath & "\efm.exe"
        End Get
    End Property
    Public Property ProjectTags() As Specialized.OrderedDictionary
        Get
            Return mcolProjectTags
        End Get
        Set(ByVal Value As Specialized.OrderedDictionary)
            mcolProjectTags = Value
        End Set
    End Property
    Public Property FlowRegimeGroups() As Specialized.OrderedDictionary
        Get
            Return mcolFlowRegimeGroups
        End Get
        Set(ByVal Value As Specialized.OrderedDictionary)
            mcolFlowRegimeGroups = Value
        End Set
    End Property
    Public Property RelationshipGroups() As Specialized.OrderedDictionary
        Get
            Return mcolRelationshipGroups
        End Get
        Set(ByVal Value As Specialized.OrderedDictionary)
            mcolRelationshipGroups = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only from outside; ReadFrom replaces only its node.
    ''' </summary>
    Public ReadOnly Property GeoEFMData() As GeoEFM
        Get
            Return mGeoEFM
        End Get
    End Property
    Public Property CheckMissing() As Boolean
        Get
            Return mblnCheckMissing
        End Get
        Set(ByVal Value As Boolean)
            mblnCheckMissing = Value
        End Set
    End Property
    ''' <summary>
    ''' Clears the box and lists criterion names in order, stopping just before UpTo, so passing a
    ''' criterion lists only those that precede it. Each item's data is its 1-based position, the
    ''' same index CriterionByIndex takes. With UpTo left at Nothing, every criterion is listed.
    ''' </summary>
    Public Sub PopulateCombobox(ByVal oComboBox As System.Windows.Forms.ComboBox, Optional ByRef UpTo As Criterion = Nothing)
        Dim iIndex As Integer
        Dim oCrit As Criterion
        With oComboBox
            .Items.Clear()

            For iIndex = 1 To mcolCriteria.Count
                oCrit = mcolCriteria.Item(iIndex - 1)
                If oCrit Is UpTo Then
                    Exit Sub
                End If
                .AddItem(oCrit.CriterionName)
                ' GetNewIndex is the position of the item just added, so the data goes on the
                ' right entry.
                .SetItemData(.GetNewIndex(), iIndex)
            Next
        End With
    End Sub
    ''' <summary>
    ''' Works the same way as PopulateCombobox, over the combination relationships; the item data
    ''' matches ComboRelByIndex.
    ''' </summary>
    Public Sub PopulateProjComboRelbox(ByVal oComboBox As System.Windows.Forms.ComboBox, Optional ByRef UpTo As ProjComboRel = Nothing)
        Dim iIndex As Integer
        Dim oCombo As ProjComboRel
        With oComboBox
            .Items.Clear()
            For iIndex = 1 To mcolComboRelationships.Count
                oCombo = mcolComboRelationships.Item(iIndex - 1)
                If oCombo Is UpTo Then
                    Exit Sub
                End If
                .AddItem(oCombo.Name)
                .SetItemData(.GetNewIndex(), iIndex)
            Next
        End With
    End Sub
    ''' <summary>
    ''' Walks backwards so that RemoveAt does not shift entries the loop has yet to check. Every
    ''' entry holding this same object is removed, not just the first.
    ''' </summary>
    Public Sub RemoveCriterion(ByRef crit As Criterion)
        Dim i As Integer
        For i = mcolCriteria.Count To 1 Step -1
            If mcolCriteria.Item(i - 1) Is crit Then
                mcolCriteria.RemoveAt(i - 1)
            End If
        Next
    End Sub
    Public Sub RemoveComboRel(ByRef combo As ProjComboRel)
        Dim i As Integer
        For i = mcolComboRelationships.Count To 1 Step -1
            If mcolComboRelationships.Item(i - 1) Is combo Then
                mcolComboRelationships.RemoveAt(i - 1)
            End If
        Next
    End Sub
    ''' <summary>
    ''' The new criterion is already in the list when it is returned, so the caller fills it in
    ''' place.
    ''' </summary>
    Public Function AddNewCriterion() As Criterion
        AddNewCriterion = New Criterion
        mcolCriteria.Add(Guid.NewGuid.ToString(), AddNewCriterion)
    End Function
    Public Function AddNewComboRel() As ProjComboRel
        AddNewComboRel = New ProjComboRel
        mcolComboRelationships.Add(Guid.NewGuid.ToString(), AddNewComboRel)
    End Function
    ''' <summary>
    ''' Returns the new count, which is also the 1-based position of the added entry.
    ''' </summary>
    Public Function AddComboRel(ByVal SourceCombo As ProjComboRel) As Integer
        mcolComboRelationships.Add(Guid.NewGuid.ToString(), SourceCombo)
        AddComboRel = mcolComboRelationships.Count
    End Function
    Public Function AddCriterion(ByVal SourceCriterion As Criterion) As Integer
        mcolCriteria.Add(Guid.NewGuid.ToString(), SourceCriterion)
        AddCriterion = mcolCriteria.Count
    End Function
    ''' <summary>
    ''' Replaces the model from a file. Groups, GeoEFM and info slots are read first, then IDs are
    ''' filled using the counters just read, then settings, tags, combos, menus, output selections
    ''' and languages. Any failure ends with a raised error instead of an exception.
    ''' </summary>
    Public Sub ReadFrom(ByVal strFileName As String)
        Dim strError As String = ""
        Dim eltModel As Xml.XmlElement
        Dim eltTI As Xml.XmlElement
        Dim eltCrit As Xml.XmlElement
        Dim oCrit As Criterion
        Dim oProjTag As ProjectTag
        Dim oGroup As Group
        Dim eltCombo As Xml.XmlElement
        Dim oCombo As ProjComboRel
        Dim eltNext As Xml.XmlNode
        Dim eltFLlist As Xml.XmlNodeList
        Dim eltTS As Xml.XmlElement
        Dim eltVersion As Xml.XmlElement
        ' Loading needs the resource manager for its error texts and default menu names. If it was
        ' released, it is set up again as every class sets it up, with the language fall-back.
        ModLanguage.CheckSetEFM_RM()
        Dim doc As New Xml.XmlDocument
        ' With no resolver, the loader does not fetch external DTDs or entities named by the file.
        doc.XmlResolver = Nothing
        'Load the .xml file pointed to by strFileName:
        Try
            doc.Load(strFileName) ' BAD URI EXCEPTION
        Catch
            ' The message combines two resource texts with the parser's error. It is raised under
            ' a fixed number offset from vbObjectError, with the application title as source.
            strError = String.Format("{0}.{1}{2}: {3}", ModLanguage.EFM_RM.GetString("01297"), ControlChars.Cr, ModLanguage.EFM_RM.GetString("01298"), UpgradeSupport.UpgradeStubs.MSXML2_DOMDocument30.getparseError(doc).Message)
            Err.Raise(vbObjectError + 7001, My.Application.Info.Title, strError)
        End Try

        ' Clearing the local document does not free it: eltModel still refers to it as its owner,
        ' and the ConfTrackDesc step below creates an element through OwnerDocument.
        eltModel = doc.DocumentElement
        doc = Nothing

        ' Initialize optional element GeoEFM or load stored elements:
        eltNext = eltModel.SelectSingleNode("GeoEFM")
        ' Without a GeoEFM element a new empty one is made. Otherwise a deep copy is kept, so
        ' later edits do not touch the loaded document.
        If eltNext Is Nothing Then
            ' If GeoEFM does not exist in model file.
            mGeoEFM.CreateNew()
        Else
            ' If GeoEFM does exist in model file.
            mGeoEFM.GeoEFMNode = eltModel.SelectSingleNode("GeoEFM").CloneNode(True)
        End If
        eltNext = Nothing

        ' LOAD GROUPS FROM FILE
        mcolFlowRegimeGroups = Nothing
        ' Only XmlElement matches are used. Each group joins the list before SetFromXML fills it,
        ' so a failure there leaves a partly filled group in the list.
        For Each eltNext_NAV In eltModel.CreateNavigator.Select("Groups/FlowRegimeGroups/FlowRegimeGroup")
            If TypeOf eltNext_NAV.UnderlyingObject Is Xml.XmlElement Then
                eltNext = eltNext_NAV.UnderlyingObject
                oGroup = New Group
                mcolFlowRegimeGroups.Add(Guid.NewGuid.ToString(), oGroup)
                oGroup.SetFromXML("flowregimes", eltNext)
            End If
        Next
        eltNext = Nothing

        ' LOAD GROUPS FROM FILE
        mcolRelationshipGroups = Nothing
        ' These groups are read with the key "relationship", while AsXML writes them with
        ' "relationships"; the texts differ by one letter.
        For Each eltNext_NAV In eltModel.CreateNavigator.Select("Groups/RelationshipGroups/RelationshipGroup")
            If TypeOf eltNext_NAV.UnderlyingObject Is Xml.XmlElement Then
                eltNext = eltNext_NAV.UnderlyingObject
                oGroup = New Group
                mcolRelationshipGroups.Add(Guid.NewGuid.ToString(), oGroup)
                oGroup.SetFromXML("relationship", eltNext)
            End If
        Next
        eltNext = Nothing

        ' The Version element sits outside the Try below, so its absence does not produce the
        ' numbered load error.
        eltVersion = eltModel.SelectSingleNode("Version")
        ' THESE INFO ITEMS NOT CURRENTLY USED:
        Dim ver = eltVersion.GetAttribute("VersionID")


        ' Every failure in this block ends in the generic load error raised in the Catch, and the
        ' original exception is not passed on.
        Try
            ' Title, Author and Description are required: a missing one makes SelectSingleNode
            ' return Nothing and the read fails. Location and the three counters fall back to
            ' defaults.
            mstrInfo(0) = eltModel.SelectSingleNode("Title").InnerText()
            mstrInfo(1) = eltModel.SelectSingleNode("Author").InnerText()
            mstrInfo(2) = eltModel.SelectSingleNode("Description").InnerText()
            eltNext = eltModel.SelectSingleNode("Location")
            If eltNext Is Nothing Then
                mstrInfo(3) = ""
            Else
                mstrInfo(3) = eltModel.SelectSingleNode("Location").InnerText()
            End If
            ' A missing counter becomes "1". AsXML treats "1" as never set and replaces it with
            ' the highest ID in use plus one.
            eltNext = eltModel.SelectSingleNode("NextCriterionID")
            If eltNext Is Nothing Then
                mstrInfo(4) = "1"
            Else
                mstrInfo(4) = eltModel.SelectSingleNode("NextCriterionID").InnerText()
            End If
            eltNext = eltModel.SelectSingleNode("NextFileLocationID")
            If eltNext Is Nothing Then
                mstrInfo(5) = "1"
            Else
                mstrInfo(5) = eltModel.SelectSingleNode("NextFileLocationID").InnerText()
            End If
            eltNext = eltModel.SelectSingleNode("NextProjectTagID")
            If eltNext Is Nothing Then
                mstrInfo(6) = "1"
            Else
                mstrInfo(6) = eltModel.SelectSingleNode("NextProjectTagID").InnerText()
            End If

            ' PARSE FILE LOCATIONS SPECS
            eltFLlist = eltModel.SelectNodes("FileLocations")
            ' Records are reused by position and only appended when the file has more
            ' FileLocations than the list holds. Records beyond the file's count are kept.
            For index = 0 To eltFLlist.Count - 1
                If mTimeSeriesRecord.Count() <= index Then
                    mTimeSeriesRecord.Add(New QZData)
                End If
                mTimeSeriesRecord(index).ReadSpecsFrom(eltFLlist.Item(index))
            Next
            ' This runs after the info slots are read, so GetNextTSID continues from the stored
            ' NextFileLocationID. With a stored "4" and two records at TSID 0, they get 4 and 5,
            ' and the counter ends at "6".
            For index2 = 1 To eltFLlist.Count
                If mTimeSeriesRecord(index2 - 1).TSID = 0 Then
                    mTimeSeriesRecord(index2 - 1).TSID = GetNextTSID()
                End If
            Next

            ' LOAD CRITERIA FROM FILE
            mcolCriteria = Nothing
            ' Assigning Nothing just above leaves an empty criteria list here, so each load
            ' replaces the criteria rather than adding to them.
            For Each eltCrit_NAV In eltModel.CreateNavigator.Select("Criteria/Criterion")
                If TypeOf eltCrit_NAV.UnderlyingObject Is Xml.XmlElement Then
                    eltCrit = eltCrit_NAV.UnderlyingObject
                    oCrit = New Criterion
                    mcolCriteria.Add(Guid.NewGuid.ToString(), oCrit)
                    oCrit.SetFromXML(eltCrit)
                End If
            Next
            eltCrit = Nothing

            ' ENSURE CRITERION IDS
            For Each oCrit In mcolCriteria.Values
                ' Criteria missing an ID take the next value from the criterion counter in
                ' mstrInfo(4), which combination relationships share below.
                With oCrit
                    If .ID = 0 Then
                        .ID = GetNextCritID()
                    End If
                End With
            Next
            oCrit = Nothing

            ' CONFIGURATION TRACK DESCRIPTION
            eltNext = eltModel.SelectSingleNode("ConfTrackDesc")
            If eltNext Is Nothing Then
                ' The element is created through the loaded document, since the local doc variable
                ' was already cleared.
                eltNext = eltModel.OwnerDocument.CreateElement("ConfTrackDesc")
            End If
            meltConfTrackDesc = eltNext.CloneNode(True)

            ' SETTINGS
            eltTS = eltModel.SelectSingleNode("Settings")
            ' There is no empty-value fallback here, so the Settings element and its UseSI
            ' attribute must be present. AsXML writes -1 or 0, which the late-bound conversion
            ' reads back as True or False.
            mblnUseSI = eltTS.GetAttribute("UseSI")
            ' CheckMissing is optional; when it is absent or empty, the value is False.
            If String.IsNullOrEmpty(eltTS.GetAttribute("CheckMissing")) Then
                mblnCheckMissing = False
            Else
                mblnCheckMissing = eltTS.GetAttribute("CheckMissing")
            End If
            ' The attributes hold the numeric enum values AsXML writes, converted back under
            ' Option Strict Off.
            PlottingPositionMethodFF = eltTS.GetAttribute("plotpositionFF")
            PlottingPositionMethodFD = eltTS.GetAttribute("plotpositionFD")
            ' An empty or missing working folder falls back to the process's current directory at
            ' load time.
            If String.IsNullOrEmpty(eltTS.GetAttribute("workingfolder")) Then
                WorkingFolder = System.IO.Directory.GetCurrentDirectory
            Else
                WorkingFolder = eltTS.GetAttribute("workingfolder")
            End If
            ' When arraysformat is absent or empty, it falls back to afDSS, the same default as a
            ' new model.
            If Not String.IsNullOrEmpty(eltTS.GetAttribute("arraysformat")) Then
                ArraysFormat = eltTS.GetAttribute("arraysformat")
            Else
                ArraysFormat = EFMEngine.QZData.enuArraysFormat.afDSS
            End If
            ' Entries are added to whatever the dictionary already holds, and it is not emptied
            ' first.
            If Not IsNothing(eltTS.SelectSingleNode("MissingDataIdentifiers")) Then
                eltFLlist = eltTS.SelectNodes("MissingDataIdentifiers/Value")
                If eltFLlist.Count > 0 Then
                    For index = 0 To eltFLlist.Count - 1
                        eltTI = eltFLlist.Item(index)
                        Dim tempValue As Double
                        ' NumberStyles.Number with en-US accepts a sign, a decimal point and
                        ' thousands commas: "1,000" parses to 1000. Text that does not parse is
                        ' skipped silently.
                        If Double.TryParse(eltTI.InnerText, System.Globalization.NumberStyles.Number, getCulture, tempValue) Then
                            ' Duplicates are detected by text, not value. "-999" and "-999.0" are
                            ' both kept, but AsXML writes both as "-999", so on the next load the
                            ' second is dropped.
                            If Not mdictMissingDataIdentifiers.Contains(eltTI.InnerText) Then
                                mdictMissingDataIdentifiers.Add(eltTI.InnerText, tempValue)
                            End If
                        End If
                    Next
                End If
            End If
            ' READ PROJECT TAGS FROM FILE
            mcolProjectTags = Nothing
            ' The ProjectTags element is optional. eltTS is reused for each tag, since Settings is
            ' no longer needed.
            eltTS = eltModel.SelectSingleNode("ProjectTags")
            If Not eltTS Is Nothing Then
                eltFLlist = eltTS.SelectNodes("ProjectTag")
                If eltFLlist.Count > 0 Then
                    For index = 0 To eltFLlist.Count - 1
                        eltTS = eltFLlist.Item(index)
                        oProjTag = New ProjectTag
                        mcolProjectTags.Add(Guid.NewGuid.ToString(), oProjTag)
                        oProjTag.SetFromXML(eltTS)
                    Next
                End If
            End If

            ' ENSURE PROJECT TAG IDS
            For Each oProjTag In mcolProjectTags.Values
                With oProjTag
                    If .ID = 0 Then
                        .ID = GetNextProjectTagID()
                        ' GetNextProjectTagID does not advance the counter, so it is advanced
                        ' here. With a stored "4", two tags at ID 0 get 4 and 5, and the counter
                        ' ends at "6".
                        mstrInfo(6) = CStr(CDbl(mstrInfo(6)) + 1)
                    End If
                End With
            Next
            oProjTag = Nothing

            ' READ COMBO RELATIONSHIPS FROM FILE
            mcolComboRelationships = Nothing
            For Each eltCombo_NAV In eltModel.CreateNavigator.Select("ProjectComboRelationships/ProjectComboRelationship")
                If TypeOf eltCombo_NAV.UnderlyingObject Is Xml.XmlElement Then
                    eltCombo = eltCombo_NAV.UnderlyingObject
                    oCombo = New ProjComboRel
                    mcolComboRelationships.Add(Guid.NewGuid.ToString(), oCombo)
                    oCombo.SetFromXML(eltCombo)
                End If
            Next
            eltCombo = Nothing

            ' Combination relationships draw IDs from the same counter as criteria, matching
            ' GetMaxCritID, which spans both lists.
            For Each oCombo In mcolComboRelationships.Values
                With oCombo
                    If .ID = 0 Then
                        .ID = GetNextCritID()
                    End If
                End With
            Next
            oCombo = Nothing
            ' STYLE SHEETS
            If IsNothing(eltModel.SelectSingleNode("StyleSheets")) Then
                ' This is the first model file to be opened after the custom style sheet functionality was added to PELBENIX.
                ' The following is included to keep the custom style sheet menus intact when loading an old model file.
                NewCustomStyleSheetMenu()

            Else
                ' SELECTING <CustomMenu> NODE!  SHOULD BE ONLY ONE <CustomMenu> NODE PER MODEL FILE
                mMenuCustom.SetFromXML(eltModel.SelectSingleNode("StyleSheets/ParentMenu/CustomMenu"))
                ' The loaded menus may lack some default entries, so the missing ones are added.
                ' This needs the Results, Report, DataSummary and Arrays submenus to exist in the
                ' loaded menus, or the lookups fail and the load error is raised.
                CheckAndAddDefaultStyleSheetMenu()

            End If

            ' OUTPUT PARSING
            mOutputSelections = New EFMEngine.OutputSelections
            ' A new OutputSelections is made on every load, so a file without this element resets
            ' the selections to their defaults.
            If Not IsNothing(eltModel.SelectSingleNode("Settings/OutputSelections")) Then
                mOutputSelections.SetFromXML(eltModel.SelectSingleNode("Settings/OutputSelections"))
            End If
            If (Not IsNothing(eltModel.SelectSingleNode("Settings/ParseOutput"))) Then
                Dim eltParseOutput As Xml.XmlElement = eltModel.SelectSingleNode("Settings/ParseOutput")
                ' ParseOutput keeps its previous value when the element is absent. AsXML writes
                ' "true" or "false", which converts back to Boolean.
                mParseOutput = eltParseOutput.GetAttribute("enabled")
            End If

            ' LANGUAGES
            mLanguageCustom = New clsLanguages
            ' Languages are replaced on every load and stay empty when the file has none.
            If Not IsNothing(eltModel.SelectSingleNode("Languages")) Then
                mLanguageCustom.SetFromXML(eltModel.SelectSingleNode("Languages"))
            End If
        Catch ex As Exception
            ' Only a resource text reaches the caller; the exception's own message is dropped.
            strError = String.Format("{0}.", ModLanguage.EFM_RM.GetString("01281"))
            Err.Raise(vbObjectError + 7001, ModLanguage.EFM_RM.GetString("00029"), strError)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a menu item with all five fields set. Every default entry in this file is a
    ''' StaticMenuItem.
    ''' </summary>
    Private Function GetNewMenuItem(ByVal Name As String, ByVal Type As MenuItem.EFMMenuType, ByVal Text As String, ByVal Value As String, ByVal IsChecked As Boolean) As MenuItem
        GetNewMenuItem = New MenuItem
        GetNewMenuItem.Name = Name
        GetNewMenuItem.Type = Type
        GetNewMenuItem.Text = Text
        GetNewMenuItem.Value = Value
        GetNewMenuItem.IsChecked = IsChecked
    End Function

    ''' <summary>
    ''' Adds each default style-sheet entry that a loaded menu lacks, matched by key, and leaves
    ''' entries already present, including user edits, untouched.
    ''' </summary>
    Private Sub CheckAndAddDefaultStyleSheetMenu()

        ' A new default Results submenu is built each time. Its items are cloned before adding, so
        ' the loaded menu never shares item objects with it.
        Dim tmpSubmenu As SubMenu = GetDefaultResultsToolStripMenuItem()
        Dim menuItems As Dictionary(Of String, MenuItem) = mMenuCustom.Menus("ResultsToolStripMenuItem").Items

        For Each mi As MenuItem In tmpSubmenu.Items.Values
            If Not menuItems.ContainsKey(mi.Name) Then
                menuItems.Add(mi.Name, DirectCast(mi.Clone(), MenuItem))
            End If
        Next

        menuItems = Nothing

        menuItems = mMenuCustom.Menus("ReportToolStripMenuItem").Items
        ' The Report, DataSummary and Arrays submenus each get one default item, all with the same
        ' resource text and their own stylesheet file.
        If Not menuItems.ContainsKey("DefaultReportToolStripMenuItem") Then
            menuItems.Add("DefaultReportToolStripMenuItem", GetNewMenuItem("DefaultReportToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00072"), "report.xsl", True))
        End If
        menuItems = Nothing

        menuItems = mMenuCustom.Menus("DataSummaryToolStripMenuItem").Items
        If Not menuItems.ContainsKey("DefaultDataSummaryToolStripMenuItem") Then
            menuItems.Add("DefaultDataSummaryToolStripMenuItem", GetNewMenuItem("DefaultDataSummaryToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00072"), "datasummary.xsl", True))
        End If
        menuItems = Nothing

        menuItems = mMenuCustom.Menus("DataSummaryToolStripMenuItem").Items
        If Not menuItems.ContainsKey("DefaultDataSummaryToolStripMenuItem") Then
            menuItems.Add("DefaultDataSummaryToolStripMenuItem", GetNewMenuItem("DefaultDataSummaryToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00072"), "datasummary.xsl", True))
        End If
        menuItems = Nothing


        menuItems = mMenuCustom.Menus("ArraysToolStripMenuItem").Items
        If Not menuItems.ContainsKey("DefaultArraysToolStripMenuItem") Then
            menuItems.Add("DefaultArraysToolStripMenuItem", GetNewMenuItem("DefaultArraysToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00072"), "arrays.xsl", True))
        End If
        menuItems = Nothing


    End Sub
    ''' <summary>
    ''' Builds the default Results submenu: thirteen style-sheet entries, of which only the first,
    ''' the standard flow and stage sheet, is checked. Its texts come from the resource manager, so
    ''' that manager must be set first.
    ''' </summary>
    Private Function GetDefaultResultsToolStripMenuItem() As SubMenu
        Dim tmpSubmenu As New SubMenu
        Try

            tmpSubmenu.Name = "ResultsToolStripMenuItem"
            With tmpSubmenu.Items
                .Add("DefaultStandardFlowAndStageToolStripMenuItem", GetNewMenuItem("DefaultStandardFlowAndStageToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00058"), "stats - standard.xsl", True))
                .Add("DefaultStandardFlowOnlyToolStripMenuItem", GetNewMenuItem("DefaultStandardFlowOnlyToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00059"), "stats - standard flow.xsl", False))
                .Add("DefaultStandardStageOnlyToolStripMenuItem", GetNewMenuItem("DefaultStandardStageOnlyToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00060"), "stats - standard stage.xsl", False))
                .Add("DefaultStandardEcovalueToolStripMenuItem", GetNewMenuItem("DefaultStandardEcovalueToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00061"), "stats - standard ecovalue.xsl", False))
                .Add("DefaultBasicFlowAndStageToolStripMenuItem", GetNewMenuItem("DefaultBasicFlowAndStageToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00062"), "stats - basic.xsl", False))
                .Add("DefaultBasicFlowOnlyToolStripMenuItem", GetNewMenuItem("DefaultBasicFlowOnlyToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00063"), "stats - basic flow.xsl", False))
                .Add("DefaultBasicStageOnlyToolStripMenuItem", GetNewMenuItem("DefaultBasicStageOnlyToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00064"), "stats - basic stage.xsl", False))
                .Add("DefaultBasicEcoValueToolStripMenuItem", GetNewMenuItem("DefaultBasicEcoValueToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00065"), "stats - basic ecovalue.xsl", False))
                .Add("DefaultBasicSummationToolStripMenuItem", GetNewMenuItem("DefaultBasicSummationToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("01373"), "stats - basic summations only.xsl", False))

                .Add("DefaultBasicFlowOnlyInvertedToolStripMenuItem", GetNewMenuItem("DefaultBasicFlowOnlyInvertedToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00066"), "stats - basic flow inverted.xsl", False))
                .Add("DefaultBasicStageOnlyInvertedToolStripMenuItem", GetNewMenuItem("DefaultBasicStageOnlyInvertedToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00067"), "stats - basic stage inverted.xsl", False))
                .Add("DefaultBasicEcoValueInvertedToolStripMenuItem", GetNewMenuItem("DefaultBasicEcoValueInvertedToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00068"), "stats - basic ecovalue inverted.xsl", False))
                .Add("DefaultBasicSummationInvertedToolStripMenuItem", GetNewMenuItem("DefaultBasicSummationInvertedToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("01374"), "stats - basic summations only inverted.xsl", False))
            End With

        Catch ex As Exception
            Throw ex
        End Try

        Return tmpSubmenu
    End Function
    ''' <summary>
    ''' Sets the four default submenus and overwrites any submenu already present under the same
    ''' name. Custom items in those four are lost, while other submenus are kept.
    ''' </summary>
    Private Sub NewCustomStyleSheetMenu()
        Dim tmpSubmenu As SubMenu


        tmpSubmenu = GetDefaultResultsToolStripMenuItem()
        If Not mMenuCustom.Menus.ContainsKey(tmpSubmenu.Name) Then
            ' A clone is stored, so the temporary submenu built here is not shared.
            mMenuCustom.Menus.Add(tmpSubmenu.Name, DirectCast(tmpSubmenu.Clone(), SubMenu))
        Else
            mMenuCustom.Menus(tmpSubmenu.Name) = DirectCast(tmpSubmenu.Clone(), SubMenu)
        End If

        tmpSubmenu = New SubMenu
        tmpSubmenu.Name = "ReportToolStripMenuItem"
        With tmpSubmenu.Items
            .Add("DefaultReportToolStripMenuItem", GetNewMenuItem("DefaultReportToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00072"), "report.xsl", True))
        End With
        If Not mMenuCustom.Menus.ContainsKey(tmpSubmenu.Name) Then
            mMenuCustom.Menus.Add(tmpSubmenu.Name, DirectCast(tmpSubmenu.Clone(), SubMenu))
        Else
            mMenuCustom.Menus(tmpSubmenu.Name) = DirectCast(tmpSubmenu.Clone(), SubMenu)
        End If


        tmpSubmenu = New SubMenu
        tmpSubmenu.Name = "DataSummaryToolStripMenuItem"
        With tmpSubmenu.Items
            .Add("DefaultDataSummaryToolStripMenuItem", GetNewMenuItem("DefaultDataSummaryToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00072"), "datasummary.xsl", True))
        End With
        If Not mMenuCustom.Menus.ContainsKey(tmpSubmenu.Name) Then
            mMenuCustom.Menus.Add(tmpSubmenu.Name, DirectCast(tmpSubmenu.Clone(), SubMenu))
        Else
            mMenuCustom.Menus(tmpSubmenu.Name) = DirectCast(tmpSubmenu.Clone(), SubMenu)
        End If


        tmpSubmenu = New SubMenu
        tmpSubmenu.Name = "ArraysToolStripMenuItem"
        With tmpSubmenu.Items
            .Add("DefaultArraysToolStripMenuItem", GetNewMenuItem("DefaultArraysToolStripMenuItem", MenuItem.EFMMenuType.StaticMenuItem, ModLanguage.EFM_RM.GetString("00072"), "arrays.xsl", True))
        End With
        If Not mMenuCustom.Menus.ContainsKey(tmpSubmenu.Name) Then
            mMenuCustom.Menus.Add(tmpSubmenu.Name, DirectCast(tmpSubmenu.Clone(), SubMenu))
        Else
            mMenuCustom.Menus(tmpSubmenu.Name) = DirectCast(tmpSubmenu.Clone(), SubMenu)
        End If

    End Sub

    ''' <summary>
    ''' Builds the root element for a result document. For "output" it also writes the XML
    ''' declaration, a stylesheet link and schema attributes. For "rawresults" it adds version, a
    ''' generation comment, the run date and units. Any other name gets a bare element.
    ''' </summary>
    Public Function NewResultOutputElt(ByVal RootElementName As String, Optional ByRef IsNetworkFile As Boolean = False, Optional ByVal strDataResultSS As String = "EFMstats.xsl") As Xml.XmlElement
        Dim oElt As Xml.XmlElement = Nothing 'output element
        Dim eltX As Xml.XmlElement 'extra node to add relevant details
        Dim docX As New Xml.XmlDocument

        With docX
            .PreserveWhitespace = True
            ' The declaration and stylesheet link are written only for "output", the only root
            ' that is attached to the document.
            If RootElementName = "output" Then .AppendChild(.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8"""))

            If RootElementName = "output" Then
                ' Link rules shared by the output builders in this file. A network file keeps the
                ' name as given. A rooted path inside WorkingFolder becomes its file name: with
                ' WorkingFolder "C:\proj", "C:\proj\EFMstats.xsl" gives "EFMstats.xsl". Any other
                ' rooted path is kept whole. A relative name is kept when the file exists in
                ' WorkingFolder, and is otherwise prefixed with the application folder.
                If IsNetworkFile Then
                    .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", strDataResultSS)))
                Else
                    If System.IO.Path.IsPathRooted(strDataResultSS) Then
                        ' The comparison is an exact string match, so a trailing separator or a
                        ' different letter case in WorkingFolder makes the full path be written.
                        If System.IO.Path.GetDirectoryName(strDataResultSS) = WorkingFolder Then
                            .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", System.IO.Path.GetFileName(strDataResultSS))))
                        Else
                            .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", strDataResultSS)))
                        End If
                    Else
                        If System.IO.File.Exists(WorkingFolder & System.IO.Path.DirectorySeparatorChar & strDataResultSS) Then
                            .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", strDataResultSS)))
                        Else
                            .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}\{1}""", My.Application.Info.DirectoryPath, strDataResultSS)))
                        End If
                    End If
                End If
            End If

            If RootElementName = "output" Then
                ' Only "output" becomes the document's root. Other names are created but left
                ' unattached, and the caller places them.
                oElt = .AppendChild(.CreateElement(RootElementName))
            Else
                oElt = .CreateElement(RootElementName)
            End If


            If RootElementName = "output" Then
                ' The schema location is the application folder's EFMModel.xsd, written as an
                ' absolute path.
                oElt.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                oElt.SetAttribute("xsi:noNamespaceSchemaLocation", My.Application.Info.DirectoryPath & "\EFMModel.xsd")
            ElseIf RootElementName = "rawresults" Then
                'Add the version data only for the results file.
                'In this case, this concerns how to parse out potentially missing QZ time series.
                eltX = .AppendChild(.CreateElement("Version"))
                eltX.SetAttribute("VersionID", My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)
                ' With no root yet, the Version element appended to the document became its root,
                ' so a clone is what goes inside oElt.
                oElt.AppendChild(eltX.CloneNode(True))

                oElt.AppendChild(.CreateTextNode(Environment.NewLine))
                ' The comment's date follows the current culture's separators and AM/PM markers.
                ' The rundate element below uses the fixed en-US form.
                oElt.AppendChild(.CreateComment("Generated " & String.Format("{0:M/d/yyyy h:mm:ss tt}", Now) & " by " & My.Application.Info.ProductName))
                oElt.AppendChild(.CreateTextNode(Environment.NewLine))
                eltX = oElt.AppendChild(.CreateElement("rundate"))
                eltX.InnerText = Date.Now.ToString("MM/dd/yyyy HH:mm", getCulture)
                oElt.AppendChild(.CreateTextNode(Environment.NewLine))

            End If
        End With

        If RootElementName = "rawresults" Then

            ' UnitsSpec builds its element in a document of its own, so the element must be
            ' imported before it can be appended here.
            oElt.AppendChild(oElt.OwnerDocument.ImportNode(UnitsSpec(), True))

        End If

        ' For names other than "output", the element has an owner document but no parent.
        Return oElt
    End Function

    'This code is used to create the XML document for the data summary.
    Public Function NewSummaryDataOutputElt(ByVal RootElementName As String, ByRef ProjectName As String, Optional ByRef IsNetworkFile As Boolean = False, Optional ByVal strDataSummarySS As String = "datasummary.xsl") As Xml.XmlDocument
        Dim oElt As Xml.XmlElement 'output element
        Dim doc As Xml.XmlDocument = Nothing


        ' Unlike NewResultOutputElt, this returns the whole document, with the root attached last
        ' so that the declaration and stylesheet link come before it. The link follows the same
        ' rules, except that the application-folder prefix is joined with a forward slash.
        doc = New Xml.XmlDocument
        With doc
            .PreserveWhitespace = True

            ' create nodes for xml declaration and stylesheet:
            .AppendChild(.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8"""))
            If IsNetworkFile Then
                .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", strDataSummarySS)))
            Else
                If System.IO.Path.IsPathRooted(strDataSummarySS) Then
                    If System.IO.Path.GetDirectoryName(strDataSummarySS) = WorkingFolder Then
                        .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", System.IO.Path.GetFileName(strDataSummarySS))))
                    Else
                        .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", strDataSummarySS)))
                    End If
                Else
                    If System.IO.File.Exists(WorkingFolder & System.IO.Path.DirectorySeparatorChar & strDataSummarySS) Then
                        .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", strDataSummarySS)))
                    Else
                        .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}/{1}""", My.Application.Info.DirectoryPath, strDataSummarySS)))
                    End If
                End If
            End If

            ' Create <output> element, which will contain everything else:
            oElt = .CreateElement(RootElementName)
            oElt.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            oElt.SetAttribute("xsi:noNamespaceSchemaLocation", My.Application.Info.DirectoryPath & "\EFMModel.xsd")
            oElt.AppendChild(.CreateComment("Generated " & String.Format("{0:M/d/yyyy h:mm:ss tt}", Now) & " by " & My.Application.Info.ProductName))
            oElt.AppendChild(.CreateTextNode(Environment.NewLine))
            'Add the project information to the file's attributes:
            oElt.SetAttribute("project", ProjectName)
            ' Project and computed time go on the root as attributes, not child elements.
            ' ProjectName is read only.
            oElt.SetAttribute("computed", Date.Now.ToString("MM/dd/yyyy HH:mm", getCulture))


            doc.AppendChild(oElt)
        End With

        Return doc
    End Function

    Public Function AsXML(Optional ByRef TimeStamp As Boolean = True, Optional ByRef IsNetworkFile As Boolean = False, Optional ByVal FilenameReport As String = "report.xsl") As Xml.XmlElement
        ' The result is the root element of a new document, which callers reach through
        ' OwnerDocument, as WriteTo does. Building it changes state: zero TSIDs and tag IDs are
        ' filled and counters still at "1" are recomputed.
        AsXML = Nothing
        Try
            Dim eltX As Xml.XmlElement
            Dim eltParent As Xml.XmlElement
            Dim oXML As Xml.XmlDocument
            Dim eltFL As Xml.XmlElement
            Dim oCrit As Criterion
            Dim eltPT As Xml.XmlElement
            Dim oProjTag As ProjectTag
            Dim eltGroup As Xml.XmlElement
            Dim oGroup As Group
            Dim oCombo As ProjComboRel
            Dim eltResults As Xml.XmlElement
            Dim intIndex As Integer
            Dim intLayerID As Integer
            Dim oLayer As GeoQueryTag
            Dim intTestID As Integer

            oXML = New Xml.XmlDocument
            With oXML
                '' create nodes for xml declaration and stylesheet:
                .PreserveWhitespace = True
                .AppendChild(.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8"""))
                ' The same stylesheet link rules as NewResultOutputElt, with FilenameReport as the
                ' sheet.
                If IsNetworkFile Then
                    .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", FilenameReport)))
                Else
                    If System.IO.Path.IsPathRooted(FilenameReport) Then
                        If System.IO.Path.GetDirectoryName(FilenameReport) = WorkingFolder Then
                            .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", System.IO.Path.GetFileName(FilenameReport))))
                        Else
                            .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", FilenameReport)))
                        End If
                    Else
                        If System.IO.File.Exists(WorkingFolder & System.IO.Path.DirectorySeparatorChar & FilenameReport) Then
                            .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", FilenameReport)))
                        Else
                            .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}\{1}""", My.Application.Info.DirectoryPath, FilenameReport)))


                        End If
                    End If
                End If

                ' Create <output> element, which will contain everything else:
                AsXML = .AppendChild(.CreateElement("EFMModel"))
            End With

            With AsXML
                .SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                .SetAttribute("xsi:noNamespaceSchemaLocation", My.Application.Info.DirectoryPath & "\EFMModel.xsd")
                ' Only the generation comment depends on TimeStamp, so MakeCurrentModelDoc passes
                ' False to leave it out.
                If TimeStamp Then .AppendChild(oXML.CreateComment("Generated " & String.Format("{0:M/d/yyyy h:mm:ss tt}", Now) & " by " & My.Application.Info.ProductName))
                eltX = .AppendChild(oXML.CreateElement("Version"))
                eltX.SetAttribute("VersionID", My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)
            End With
            'Seems like this should have been wrapped in a "Project" element for consistency...
            AsXML.AppendChild(oXML.CreateTextNode(Environment.NewLine))
            ' The element order follows what ReadFrom selects by name: Title, Author, Description,
            ' Location, then the three counters.
            AsXML.AppendChild(oXML.CreateElement("Title")).InnerText = mstrInfo(0)
            AsXML.AppendChild(oXML.CreateElement("Author")).InnerText = mstrInfo(1)
            AsXML.AppendChild(oXML.CreateElement("Description")).InnerText = mstrInfo(2)
            AsXML.AppendChild(oXML.CreateElement("Location")).InnerText = mstrInfo(3)

            ' A value of "1" is taken as never set and replaced by the highest criterion or combo
            ' ID plus one.
            If (Val(mstrInfo(4)) = 1) Then
                mstrInfo(4) = CStr(GetMaxCritID())
            End If

            ' mstrInfo(4) is written after the check above, so a counter still at "1" is replaced
            ' by the highest ID in use plus one.
            AsXML.AppendChild(oXML.CreateElement("NextCriterionID")).InnerText = mstrInfo(4)


            'mstrInfo(5) is the 'Next File Location ID'
            With mTimeSeriesRecord
                ' Zero TSIDs are filled before NextFileLocationID is written, so the counter
                ' already covers them.
                For i = 1 To mTimeSeriesRecord.Count()
                    If mTimeSeriesRecord(i - 1).TSID = 0 Then
                        mTimeSeriesRecord(i - 1).TSID = GetNextTSID()
                    End If
                Next i
            End With

            ' A counter at "1" is recomputed as the highest TSID plus one; for example, TSIDs 2
            ' and 5 give "6". Val of an empty string is 0, so an empty counter is written
            ' unchanged.
            If (Val(mstrInfo(5)) = 1) Then
                mstrInfo(5) = CStr(GetMaxTSID())
            End If

            AsXML.AppendChild(oXML.CreateElement("NextFileLocationID")).InnerText = mstrInfo(5)

            ' The project-tag counter follows the same rule: a counter at "1" is replaced by the
            ' highest tag ID plus one.
            If (Val(mstrInfo(6)) = 1) Then
                mstrInfo(6) = CStr(GetMaxProjectTagID())
            End If
            AsXML.AppendChild(oXML.CreateElement("NextProjectTagID")).InnerText = mstrInfo(6)

            AsXML.AppendChild(oXML.CreateTextNode(Environment.NewLine))

            With mTimeSeriesRecord
                For i = 1 To mTimeSeriesRecord.Count()
                    If mTimeSeriesRecord(i - 1).TSID = 0 Then
                        mTimeSeriesRecord(i - 1).TSID = GetNextTSID()
                    End If

                    ' Each record writes its own XML in another document, so the element is
                    ' imported. ReadFrom reads these back as the FileLocations elements, in the
                    ' same order.
                    AsXML.AppendChild(oXML.ImportNode(mTimeSeriesRecord(i - 1).AsXML, True))

                    AsXML.AppendChild(oXML.CreateTextNode(Environment.NewLine))
                Next i
            End With

            ' Criteria are written in list order, which becomes the order after the next load.
            eltFL = AsXML.AppendChild(oXML.CreateElement("Criteria"))
            For Each oCrit In mcolCriteria.Values
                eltFL.AppendChild(oXML.ImportNode(oCrit.AsXML, True))
                eltFL.AppendChild(oXML.CreateTextNode(Environment.NewLine))
            Next
            oCrit = Nothing

            ' The stored description is cloned before importing, so the field keeps its own node.
            AsXML.AppendChild(oXML.ImportNode(meltConfTrackDesc.CloneNode(True), True))

            eltFL = AsXML.AppendChild(oXML.CreateElement("Settings"))

            ' CInt of True is -1 and of False is 0. ReadFrom's conversion accepts both.
            eltFL.SetAttribute("UseSI", CInt(mblnUseSI))
            eltFL.SetAttribute("CheckMissing", CInt(mblnCheckMissing))
            ' The enum values are written as their numbers.
            eltFL.SetAttribute("plotpositionFF", PlottingPositionMethodFF)
            eltFL.SetAttribute("plotpositionFD", PlottingPositionMethodFD)
            eltFL.SetAttribute("workingfolder", WorkingFolder)
            eltFL.SetAttribute("arraysformat", ArraysFormat)


            ' The element is written only when at least one identifier exists, so an empty list
            ' leaves no trace in the file.
            If mdictMissingDataIdentifiers IsNot Nothing Then
                If mdictMissingDataIdentifiers.Count > 0 Then
                    eltX = eltFL.AppendChild(oXML.CreateElement("MissingDataIdentifiers"))
                    For Each val As Object In mdictMissingDataIdentifiers.Keys
                        If val.ToString.Trim.Length > 0 Then
                            eltPT = oXML.CreateElement("Value")
                            ' The stored number is written in en-US form, as it is read back, not
                            ' the original text key. Blank keys are skipped.
                            eltPT.InnerText = Convert.ToString(mdictMissingDataIdentifiers(val), getCulture)
                            eltX.AppendChild(eltPT)
                        End If
                    Next
                End If
            End If
            With eltFL
                ' OutputSelections and ParseOutput go inside Settings, where ReadFrom looks for
                ' them.
                .AppendChild(oXML.ImportNode(mOutputSelections.AsXML, True))

                Dim eltParseOutput As Xml.XmlElement = oXML.CreateElement("ParseOutput")
                ' Written as lower-case "true" or "false" text.
                eltParseOutput.SetAttribute("enabled", mParseOutput.ToString.ToLower)
                .AppendChild(eltParseOutput.CloneNode(True))


            End With

            ' PROJECT TAGS:
            eltFL = AsXML.AppendChild(oXML.CreateElement("ProjectTags"))
            ' Tags are written without separating newlines, in list order.
            For Each oProjTag In mcolProjectTags.Values
                eltFL.AppendChild(oXML.ImportNode(oProjTag.AsXML, True))
            Next
            oProjTag = Nothing

            'COMBO RELATIONSHIPS
            eltFL = AsXML.AppendChild(oXML.CreateElement("ProjectComboRelationships"))
            For Each oCombo In mcolComboRelationships.Values
                eltFL.AppendChild(oXML.ImportNode(oCombo.AsXML, True))
            Next
            oCombo = Nothing


            ' GEOEFM
            eltFL = AsXML.AppendChild(oXML.CreateElement("GeoEFM"))

            ' This must come before the FlowRegimes loop, because every GeoEFM node lookup below
            ' reads the imported node. The GeoEFM element is rebuilt from those lookups; the
            ' stored node itself is not appended.
            PushGeoEFMtagsAndRels(oXML)

            ' eltFL walks down as each child is added and climbs back with ParentNode. The path is
            ' FlowRegimes, FlowRegime, Identifier, then back up to FlowRegime to add Relationships
            ' and ComboRelationships.
            eltFL = eltFL.AppendChild(oXML.CreateElement("FlowRegimes"))
            Dim i2 As Integer
            For i2 = 1 To mTimeSeriesRecord.Count()
                ' Only valid records get a FlowRegime entry, although every record was written in
                ' full above.
                If mTimeSeriesRecord(i2 - 1).Valid Then
                    eltFL = eltFL.AppendChild(oXML.CreateElement("FlowRegime"))
                    eltFL.SetAttribute("ID", mTimeSeriesRecord(i2 - 1).TSID)

                    eltFL = eltFL.AppendChild(oXML.CreateElement("Identifier"))
                    eltFL.InnerText = mTimeSeriesRecord(i2 - 1).TSIdentifier


                    ' The current flow regime is set before the lookups below, which read it.
                    mGeoEFM.CurrentFlowRegime = mTimeSeriesRecord(i2 - 1).TSIdentifier

                    ' Returns from Identifier to FlowRegime and adds Relationships, which each
                    ' criterion then fills.
                    eltFL = eltFL.ParentNode.AppendChild(oXML.CreateElement("Relationships"))

                    ' criterion relationships
                    For Each oCrit In mcolCriteria.Values
                        ' One Relationship per criterion, with a Tags child holding one node per
                        ' geo query tag.
                        eltFL = eltFL.AppendChild(oXML.CreateElement("Relationship"))
                        eltFL.SetAttribute("ID", oCrit.ID)
                        eltFL.SetAttribute("Name", oCrit.CriterionName)

                        ' tags within criterion relationship
                        eltFL = eltFL.AppendChild(oXML.CreateElement("Tags"))
                        ' GeoQueryTags is 1-based. A tag at ID 0 takes the ID of the first project
                        ' tag with the same name. If no project tag matches, the ID stays 0. The
                        ' criterion itself is changed.
                        For intLayerID = 1 To oCrit.GeoQueryTags.Count
                            If (oCrit.GeoQueryTags(intLayerID).ID = 0) Then
                                oLayer = oCrit.GeoQueryTags(intLayerID)
                                intTestID = FindProjectTagID(oLayer.Name)
                                oCrit.GeoQueryTags(intLayerID).ID = intTestID
                            End If

                            ' After appending the tag node, eltFL steps back to Tags so that the
                            ' next tag is its sibling.
                            eltFL = eltFL.AppendChild(eltFL.OwnerDocument.ImportNode(mGeoEFM.TagNode(oCrit.CriterionName, oCrit.GeoQueryTags(intLayerID).Name, oCrit.GeoQueryTags(intLayerID).ID), True))
                            eltFL = eltFL.ParentNode
                        Next
                        ' Appends the other-maps node to the Relationship, then takes its parent,
                        ' so eltFL is the Relationship again. The next line climbs to
                        ' Relationships.
                        eltFL = eltFL.ParentNode.AppendChild(oXML.ImportNode(mGeoEFM.RelOtherMapsNode(oCrit.CriterionName), True)).ParentNode

                        eltFL = eltFL.ParentNode
                    Next

                    ' combo relationships
                    eltFL = eltFL.ParentNode.AppendChild(oXML.CreateElement("ComboRelationships"))
                    For Each oCombo In mcolComboRelationships.Values
                        eltFL = eltFL.AppendChild(oXML.CreateElement("ComboRelationship"))
                        eltFL.SetAttribute("ID", oCombo.ID)
                        eltFL.SetAttribute("Name", oCombo.Name)

                        ' The primary layer node goes first under ComboRelationship.
                        ' ConnectedLayers is then added beside it.
                        eltFL = eltFL.AppendChild(oXML.ImportNode(mGeoEFM.PrimaryLayerNode(oCombo.Name, oCombo.PrimaryLayerName), True))

                        eltFL = eltFL.ParentNode.AppendChild(oXML.CreateElement("ConnectedLayers"))

                        For intIndex = 1 To oCombo.ConnectedLayerCount
                            ' oCombo's indexer is 1-based over its connected layers. Each node
                            ' gets the layer's Action and eltFL returns to ConnectedLayers.
                            eltFL = eltFL.AppendChild(oXML.ImportNode(mGeoEFM.ConnectedLayerNode(oCombo.Name, oCombo(intIndex).Name), True))
                            eltFL.SetAttribute("Action", oCombo(intIndex).Action)
                            eltFL = eltFL.ParentNode
                        Next
                        ' The other-maps node and the result node are added as siblings of
                        ' ConnectedLayers. The parent of the result node is ComboRelationship, so
                        ' two ParentNode steps return to ComboRelationships.
                        eltFL = eltFL.ParentNode.AppendChild(oXML.ImportNode(mGeoEFM.ComboRelOtherMapsNode(oCombo.Name), True))
                        eltFL = eltFL.ParentNode.AppendChild(oXML.ImportNode(mGeoEFM.ComboRelResultNode(oCombo.Name), True))
                        eltFL = eltFL.ParentNode.ParentNode
                    Next
                    ' From ComboRelationships, two steps up reach FlowRegimes, ready for the next
                    ' record.
                    eltFL = eltFL.ParentNode.ParentNode
                End If
                ' eltFL is reset to FlowRegimes by path after every record, so invalid records and
                ' the climbing above always leave the next record starting in the same place.
                eltFL = AsXML.SelectSingleNode("GeoEFM/FlowRegimes")
            Next
            eltFL = AsXML.AppendChild(oXML.CreateElement("Groups"))
            'GROUPS
            eltResults = eltFL.AppendChild(oXML.CreateElement("FlowRegimeGroups"))
            For Each oGroup In mcolFlowRegimeGroups.Values
                ' Each group serialises itself under a key naming its kind; the result is imported
                ' because it belongs to another document.
                eltGroup = oGroup.AsXML("flowregimes")
                eltResults.AppendChild(oXML.ImportNode(eltGroup, True))
            Next
            oGroup = Nothing
            eltGroup = Nothing
            eltFL = AsXML.SelectSingleNode("Groups")
            eltResults = eltFL.AppendChild(oXML.CreateElement("RelationshipGroups"))
            For Each oGroup In mcolRelationshipGroups.Values
                eltGroup = oGroup.AsXML("relationships")
                eltResults.AppendChild(oXML.ImportNode(eltGroup, True))
            Next
            oGroup = Nothing
            eltGroup = Nothing


            Dim eltStyleSheets As Xml.XmlElement
            eltStyleSheets = oXML.CreateElement("StyleSheets")

            eltParent = oXML.CreateElement("ParentMenu")

            eltParent.SetAttribute("name", "mnuFile")

            eltParent.AppendChild(oXML.ImportNode(mMenuCustom.AsXML(), True))

            ' AppendChild returns the appended node, so the ParentMenu clone, not the Custom
            ' element, goes under StyleSheets. This gives the StyleSheets/ParentMenu path that
            ' ReadFrom selects.
            eltStyleSheets.AppendChild(oXML.CreateElement("Custom").AppendChild(eltParent.CloneNode(True)))

            AsXML.AppendChild(eltStyleSheets.CloneNode(True))

            ' Languages are written only when at least one exists. ReadFrom then leaves a new
            ' empty language set.
            If mLanguageCustom.Languages.Count > 0 Then
                AsXML.AppendChild(oXML.ImportNode(mLanguageCustom.AsXML(), True))
            End If

        Catch e As Exception
            ' On failure the user sees the message and the error goes on to the caller, so no
            ' partial document is written.
            System.Windows.Forms.MessageBox.Show(Err.Description, System.Windows.Forms.Application.ProductName)
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Brings the stored GeoEFM tags and relationships into the document being written, where
    ''' CurrentFlowRegime and the GeoEFM node lookups of AsXML read them.
    ''' </summary>
    Private Sub PushGeoEFMtagsAndRels(ByVal oXML As Xml.XmlDocument)
        ' A GeoEFM without a node is first given a new one. After the import, mGeoEFM holds a copy
        ' owned by oXML, so every AsXML call moves the node into the newest document.
        If mGeoEFM.GeoEFMNode Is Nothing Then mGeoEFM.CreateNew()
        mGeoEFM.GeoEFMNode = oXML.ImportNode(mGeoEFM.GeoEFMNode, True)
    End Sub
    ''' <summary>
    ''' Saves the whole document behind AsXML, with the timestamp comment and a local link to
    ''' report.xsl. A failure in AsXML shows a message and then reaches the caller, and nothing is
    ''' saved.
    ''' </summary>
    Public Sub WriteTo(ByVal strFileName As String)
        Dim eltModel As Xml.XmlElement
        Dim objXML As Xml.XmlDocument
        eltModel = AsXML(True, False, "report.xsl")
        objXML = eltModel.OwnerDocument
        objXML.Save(strFileName)
    End Sub
    ''' <summary>
    ''' index is 1-based. An index above the count is ignored, and 0 or below throws from RemoveAt.
    ''' Deleting the reference record leaves no record flagged.
    ''' </summary>
    Public Sub TimeSeriesDelete(ByVal index As Integer)
        If Not index > mTimeSeriesRecord.Count() Then
            mTimeSeriesRecord.RemoveAt(index - 1)
        End If

    End Sub
    ''' <summary>
    ''' Returns the live list, so callers' changes go straight into the model. Setting Nothing
    ''' breaks every member that counts or indexes the list.
    ''' </summary>
    Public Property TimeSeriesRecords() As List(Of QZData)
        Get
            Return mTimeSeriesRecord
        End Get
        Set(ByVal Value As List(Of QZData))
            mTimeSeriesRecord = Value
        End Set
    End Property
    Public Sub ComboRenameLayers(ByVal OldName As String, ByVal NewName As String)
        Dim oCombo As ProjComboRel
        For Each oCombo In mcolComboRelationships.Values
            oCombo.RenameLayer(OldName, NewName)
        Next
    End Sub
    Public Sub ComboDeleteLayers(ByVal Name As String)
        Dim oCombo As ProjComboRel
        For Each oCombo In mcolComboRelationships.Values
            oCombo.DeleteLayer(Name)
        Next
    End Sub
    ''' <summary>
    ''' Builds the units element in a document of its own, so callers import it. SI gives cms and m;
    ''' otherwise cfs and ft.
    ''' </summary>
    Public Function UnitsSpec() As Xml.XmlElement
        Dim objXML As New Xml.XmlDocument
        UnitsSpec = objXML.CreateElement("units")
        With UnitsSpec

            If mblnUseSI Then
                .SetAttribute("flow", "cms")
                .SetAttribute("stage", "m")
            Else
                .SetAttribute("flow", "cfs")
                .SetAttribute("stage", "ft")
            End If

        End With
    End Function
    ''' <summary>
    ''' Returns the model as XML text. The link decision here comes from IsNetworkDrive on the sheet
    ''' path rather than a caller flag. The root from AsXML(False) is imported, and the document
    ''' AsXML built, with its own link, is discarded.
    ''' </summary>
    Public Function MakeCurrentModelDoc(Optional ByVal strReportSS As String = "Report.xsl") As String
        Dim docTemp As New Xml.XmlDocument

        With docTemp
            ' create nodes for xml declaration and stylesheet:
            .PreserveWhitespace = True
            .AppendChild(.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8"""))
            If IsNetworkDrive(strReportSS) Then
                .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", strReportSS)))
            Else
                If System.IO.Path.IsPathRooted(strReportSS) Then
                    If System.IO.Path.GetDirectoryName(strReportSS) = WorkingFolder Then
                        .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", System.IO.Path.GetFileName(strReportSS))))
                    Else
                        .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", strReportSS)))
                    End If
                Else
                    If System.IO.File.Exists(WorkingFolder & System.IO.Path.DirectorySeparatorChar & strReportSS) Then
                        .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}""", strReportSS)))
                    Else
                        .AppendChild(.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}\{1}""", My.Application.Info.DirectoryPath, strReportSS)))
                    End If
                End If
            End If
            ' AsXML changes IDs and counters as when saving, so building this text has the same
            ' effects.
            .AppendChild(docTemp.ImportNode(AsXML(False), True))

        End With
        MakeCurrentModelDoc = docTemp.InnerXml
    End Function

    ''' <summary>
    ''' The dictionary is new, with fresh GUID keys, but it holds the same ProjectTag objects, so
    ''' edits through it reach the model's tags.
    ''' </summary>
    Public Function ProjectTagsClone() As Specialized.OrderedDictionary
        ProjectTagsClone = New Specialized.OrderedDictionary
        If mcolProjectTags.Count > 0 Then
            For i = 1 To mcolProjectTags.Count
                ProjectTagsClone.Add(Guid.NewGuid.ToString(), mcolProjectTags.Item(i - 1))
            Next
        End If
    End Function
    ''' <summary>
    ''' Unlike ProjectTagsClone, each group's Clone result is added, so the returned groups are
    ''' copies.
    ''' </summary>
    Public Function FlowRegimeGroupsClone() As Specialized.OrderedDictionary
        FlowRegimeGroupsClone = New Specialized.OrderedDictionary
        If mcolFlowRegimeGroups.Count > 0 Then
            For i = 1 To mcolFlowRegimeGroups.Count
                FlowRegimeGroupsClone.Add(Guid.NewGuid.ToString(), mcolFlowRegimeGroups.Item(i - 1).Clone)
            Next
        End If
    End Function
    Public Function RelationshipGroupsClone() As Specialized.OrderedDictionary
        RelationshipGroupsClone = New Specialized.OrderedDictionary
        If mcolRelationshipGroups.Count > 0 Then
            For i = 1 To mcolRelationshipGroups.Count
                RelationshipGroupsClone.Add(Guid.NewGuid.ToString(), mcolRelationshipGroups.Item(i - 1).clone)
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns the counter and advances it. An empty or missing counter starts at "2": the call
    ''' returns 2 and stores "3". A stored "7" returns 7 and leaves "8". Non-numeric text makes CInt
    ''' throw.
    ''' </summary>
    Public Function GetNextTSID() As Integer
        GetNextTSID = 0
        If mstrInfo(5) Is Nothing Then
            mstrInfo(5) = ""
        End If
        If Len(mstrInfo(5)) = 0 Then mstrInfo(5) = "2"
        GetNextTSID = CInt(mstrInfo(5))
        mstrInfo(5) = CStr(CDbl(mstrInfo(5)) + 1)
    End Function
    ''' <summary>
    ''' Same scheme for criteria and combination relationships, but an empty counter starts at "1":
    ''' the first call returns 1 and stores "2".
    ''' </summary>
    Public Function GetNextCritID() As Integer
        GetNextCritID = 0
        If mstrInfo(4) Is Nothing Then
            mstrInfo(4) = ""
        End If
        If Len(mstrInfo(4)) = 0 Then mstrInfo(4) = "1"
        GetNextCritID = CInt(mstrInfo(4))
        mstrInfo(4) = CStr(CDbl(mstrInfo(4)) + 1)
    End Function
    ''' <summary>
    ''' An empty counter is set to "1". The value is not advanced, so repeated calls return the same
    ''' ID until UpdateNextProjectTagID or the caller moves it, as ReadFrom does.
    ''' </summary>
    Public Function GetNextProjectTagID() As Integer
        If mstrInfo(6) Is Nothing Then
            mstrInfo(6) = ""
        End If
        If Len(mstrInfo(6)) = 0 Then mstrInfo(6) = "1"
        GetNextProjectTagID = CInt(mstrInfo(6))
        ' DON'T indirectly increment upon get!
    End Function
    ''' <summary>
    ''' Sets the project-tag counter directly; intNextID is the ID the next new tag will get.
    ''' </summary>
    Public Sub UpdateNextProjectTagID(ByVal intNextID As Integer)
        ' SHOULD BE THE IDCODE OF THE NEXT PROJECT TAG
        mstrInfo(6) = CStr(intNextID)
    End Sub
    ''' <summary>
    ''' With no criteria and no combinations, the result is 1.
    ''' </summary>
    Public Function GetMaxCritID() As Integer
        Dim oCrit As Criterion
        ' Criteria and combos share one counter, so the highest ID of either list is taken: IDs 1,
        ' 2 and 7 give 8, whatever the count.
        GetMaxCritID = GetMaxComboID()
        For Each oCrit In mcolCriteria.Values
            If oCrit.ID >= GetMaxCritID Then GetMaxCritID = oCrit.ID + 1
        Next
    End Function
    ''' <summary>
    ''' Returns one more than the highest combination ID: IDs 3 and 5 give 6, and an empty list
    ''' gives 1.
    ''' </summary>
    Public Function GetMaxComboID() As Integer
        Dim oCombo As ProjComboRel
        GetMaxComboID = 0
        For Each oCombo In mcolComboRelationships.Values
            With oCombo
                If .ID > GetMaxComboID Then
                    GetMaxComboID = .ID
                End If
            End With
        Next
        oCombo = Nothing
        GetMaxComboID = GetMaxComboID + 1
    End Function
    ''' <summary>
    ''' Returns one more than the highest tag ID: IDs 2 and 4 give 5, and no tags gives 1. AsXML
    ''' uses it to recompute a counter still at "1".
    ''' </summary>
    Public Function GetMaxProjectTagID() As Integer
        Dim oProjTag As ProjectTag
        GetMaxProjectTagID = 0
        For Each oProjTag In mcolProjectTags.Values
            With oProjTag
                If .ID > GetMaxProjectTagID Then
                    GetMaxProjectTagID = .ID
                End If
            End With
        Next
        oProjTag = Nothing
        GetMaxProjectTagID = GetMaxProjectTagID + 1
    End Function
    ''' <summary>
    ''' Returns the ID of the first tag with this exact name, or 0 when none matches. AsXML relies
    ''' on that 0 to leave a geo query tag unresolved.
    ''' </summary>
    Public Function FindProjectTagID(ByRef strName As String) As Integer
        FindProjectTagID = 0
        For Each oProjTag As ProjectTag In mcolProjectTags.Values
            With oProjTag
                If .Name = strName Then
                    FindProjectTagID = .ID
                    Exit Function
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' The new tag's ID is not set here. A tag saved and reloaded with ID 0 gets one in ReadFrom.
    ''' </summary>
    Public Function AddNewProjectTag() As ProjectTag
        AddNewProjectTag = New ProjectTag
        mcolProjectTags.Add(Guid.NewGuid.ToString(), AddNewProjectTag)
    End Function
    ''' <summary>
    ''' Walks backwards so that removals do not skip entries, and removes every entry holding this
    ''' same object.
    ''' </summary>
    Public Sub RemoveProjectTag(ByRef projtag As ProjectTag)
        Dim i As Integer
        For i = mcolProjectTags.Count To 1 Step -1
            If mcolProjectTags.Item(i - 1) Is projtag Then
                mcolProjectTags.RemoveAt(i - 1)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns one more than the highest TSID across all records: TSIDs 0, 2 and 5 give 6, and an
    ''' empty list gives 1.
    ''' </summary>
    Public Function GetMaxTSID() As Integer
        Dim iCurrTS As Integer	' iterator
        Dim iTest As Integer ' Temp variables

        GetMaxTSID = 0
        For iCurrTS = 1 To mTimeSeriesRecord.Count()

            iTest = mTimeSeriesRecord(iCurrTS - 1).TSID

            If iTest > GetMaxTSID Then
                GetMaxTSID = iTest
            End If

        Next

        GetMaxTSID = GetMaxTSID + 1
    End Function
    ''' <summary>
    ''' Sets every criterion's Active flag to the same value.
    ''' </summary>
    Public Sub SelectAllCriteria(ByVal bln As Boolean)
        Dim oCrit As Criterion
        For Each oCrit In mcolCriteria.Values
            oCrit.Active = bln
        Next
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The body runs once; later calls only set the flag again. Collections are cleared before
        ' being dropped, so other holders of the same dictionary objects see them empty.
        If Not Me.disposedValue Then
            If disposing Then
            End If

            ' After this, the lazy getters would build new empty collections and a new GeoEFM if
            ' read, but mTimeSeriesRecord stays Nothing.
            mMenuCustom = Nothing
            mOutputSelections = Nothing
            If Not IsNothing(_mcolCriteria) Then
                _mcolCriteria.Clear()
                _mcolCriteria = Nothing
            End If
            If Not IsNothing(_mcolComboRelationships) Then
                _mcolComboRelationships.Clear()
                _mcolComboRelationships = Nothing
            End If

            If Not IsNothing(mTimeSeriesRecord) Then
                mTimeSeriesRecord.Clear()
                mTimeSeriesRecord = Nothing
            End If

            If Not IsNothing(_mcolProjectTags) Then
                _mcolProjectTags.Clear()
                _mcolProjectTags = Nothing
            End If

            If Not IsNothing(_mcolFlowRegimeGroups) Then
                _mcolFlowRegimeGroups.Clear()
                _mcolFlowRegimeGroups = Nothing
            End If

            If Not IsNothing(_mcolRelationshipGroups) Then
                _mcolRelationshipGroups.Clear()
                _mcolRelationshipGroups = Nothing
            End If

            meltConfTrackDesc = Nothing
            _mGeoEFM = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(bool disposing) above.
        Dispose(True)
        ' The class declares no finalizer, so this call changes nothing in the cleanup above.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
