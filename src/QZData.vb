' Holds the settings and working state for one flow/stage time-series source: where its data
' lives, how it is identified, its DSS metadata, and the lookup and frequency options that drive
' later calculations. ReadSpecsFrom fills the instance from a file-location XML element, and AsXML
' writes back the same attribute and child names, so the two must change together. Clone gives a
' copy with its own missing-data dictionaries, summary and dump XML, and HDF5 import object.
' Several setters snap near-zero input to exactly zero. PercentChanceExceedance reads the
' frequency mode that FreqLookup sets, so FreqLookup should be set first.
#Region "Imports"

Imports H5Assist
#End Region

Partial Public Class QZData
    Implements ICloneable

#Region "Fields"
    ''' <summary>
    ''' Midnight of this date is day zero of OLE Automation date serials, the same value as
    ''' Date.FromOADate(0).
    ''' </summary>
    Shared ReadOnly BaseDate As Date = #12/30/1899#

    'Flow and Stage (or CGQ if ratingcurve is false) in timeline
    'If stage hydrograph with rating curve form the discharge hydrograph
    Private msngQ As TimeLineArray
    Private msngZ As TimeLineArray
    Private msngRCPP() As Double
    Private msngRCQ() As Double
    Private msngRCZ() As Double
    Private mdatRCDate() As Date
    ''' <summary>
    ''' Backing value for PercentChanceExceedance. The setter stores exactly 0 for anything within
    ''' 0.0001 of zero.
    ''' </summary>
    Private msngPercentChanceExceedance As Double
    ''' <summary>
    ''' Backing value for LookupValue. The setter stores exactly 0 for anything within 0.01 of zero.
    ''' </summary>
    Private msngFlowStageRequested As Double
    Private mblnOneDaySeason As Boolean
    ''' <summary>
    ''' A deep copy of the spec's DSSinfo child, made by ReadSpecsFrom, with its A, B and F parts
    ''' already split into Flow and Stage attributes. It is Nothing when the spec had no DSSinfo,
    ''' until the DSSInfo getter creates an empty one.
    ''' </summary>
    Private meltDSSinfo As System.Xml.XmlElement
#End Region

#Region "Properties"
    'used in reverse lookup to handle values less than zero or higher than 100% freq; the flag will be set
    'and the error message retains the link data
    Property blnReverseLookupErr As Boolean
    Property strReverseLookupErr As String
    Property sngReverseLookupErr As Double
    Property FlowDurationExceedanceResult As Double
#End Region

#Region "Methods"

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone copies field references, so arrays, time lines and ranges start out
        ' shared with this instance. Only the two dictionaries, the summary and dump XML and the
        ' HDF5 import object are replaced with copies below.
        Dim retQZData As QZData = DirectCast(Me.MemberwiseClone, QZData)
        With retQZData
            ' The clone gets dictionaries of its own, filled from this instance's. Existing keys are
            ' assigned rather than added, because IDictionary.Add throws on a duplicate key.
            .mdictMissingWY = Nothing
            If Me._mdictMissingWY IsNot Nothing Then
                For Each kMissing As Object In Me._mdictMissingWY.Keys
                    If Not .mdictMissingWY.Contains(kMissing) Then
                        .mdictMissingWY.Add(kMissing, Me._mdictMissingWY(kMissing))
                    Else
                        .mdictMissingWY(kMissing) = Me._mdictMissingWY(kMissing)
                    End If
                Next
            End If
            If Not IsNothing(Me.meltSummary) Then
                ' CloneNode(True) copies the whole subtree, so later edits to either summary leave
                ' the other unchanged.
                .meltSummary = CType(meltSummary.CloneNode(True), System.Xml.XmlElement)
            End If
            If Not IsNothing(Me.meltDump) Then .meltDump = CType(meltDump.CloneNode(True), System.Xml.XmlElement)
            ' Whatever dictionary type the source uses, the clone's copy is always a plain
            ' Hashtable. When the source is Nothing, the clone keeps the shared Nothing.
            If Me.mdictMDI IsNot Nothing Then
                .mdictMDI = New Hashtable
                For Each kMissing As Object In Me.mdictMDI.Keys
                    If Not .mdictMDI.Contains(kMissing) Then
                        .mdictMDI.Add(kMissing, Me.mdictMDI(kMissing))
                    Else
                        .mdictMDI(kMissing) = Me.mdictMDI(kMissing)
                    End If
                Next
            End If
            If Me.IsHDF5Import Then
                ' The import object is deep-copied only when IsHDF5Import is set; otherwise the
                ' clone shares this instance's reference.
                .HDF5ImportObj = DirectCast(Me.HDF5ImportObj.Clone, HDF5Import)
            End If
        End With
        Return retQZData
    End Function

#End Region

#Region "Properties"

    Public Property ID As Guid

    Public Property WriteInputToArraysOutput As Boolean
        Get
            Return mBlnWriteInputToArrays
        End Get
        Set(value As Boolean)
            mBlnWriteInputToArrays = value
        End Set
    End Property

    Private _mdictMissingWY As System.Collections.IDictionary
    ''' <summary>
    ''' Lazily created, so a read never returns Nothing. Assigning Nothing resets it, and the next
    ''' read then yields a new empty dictionary, which Clone relies on.
    ''' </summary>
    Property mdictMissingWY() As System.Collections.IDictionary
        Get
            If _mdictMissingWY Is Nothing Then
                _mdictMissingWY = New EFMEngine.SortedDictionary
            End If
            Return _mdictMissingWY
        End Get
        Set(value As System.Collections.IDictionary)
            _mdictMissingWY = value
        End Set
    End Property

    Private mOutputSelections As OutputSelections
    ''' <summary>
    ''' Keeps the object returned by ops.Clone rather than ops itself. A null ops throws here.
    ''' </summary>
    Public Sub OutputSelections(ops As EFMEngine.OutputSelections)
        mOutputSelections = DirectCast(ops.Clone, OutputSelections)
    End Sub

    Public Property TSID As Integer
    Public Property TSRecordFile As String
    Public Property TSIdentifier As String
    Public Property TSIdentifier_Regime As String
    Public Property Active As Boolean
    Public Property IsReference As Boolean
    Public Property IsFlowLookup As Boolean
    Public Property IsRangeLookup As Boolean
    Public Property IsFlowDurationOption As Boolean
    Public Property FlowDurationOptionValue As Double
    Public Property IsHDF5Import As Boolean
    Public Property IsHDF5Temp As Boolean
    Public Property HDF5ImportObj As HDF5Import

    Public Property IsUsePairedDataSet As Boolean
    Public Property IsOutputTotalsPairedDataSet As Boolean
    Public Property IsReportPartsPairedDataSet As Boolean
    Public Property ValuePairedDataSet As Double
    Public Property HDFID As Long

#End Region

#Region "Properties"

    Private mParmSelection As enuParmSelections
    Public ReadOnly Property ParmSelection() As enuParmSelections
        Get
            Return mParmSelection
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Stores the caller's dictionary reference itself. Only Clone copies the entries, and it
    ''' copies them into a Hashtable.
    ''' </summary>
    Public WriteOnly Property MissingDataIdentifiers As System.Collections.IDictionary
        Set(value As System.Collections.IDictionary)
            mdictMDI = value
        End Set
    End Property


    Public WriteOnly Property ProjectName As String
        Set(value As String)
            mProjectName = value
        End Set
    End Property

#End Region

#Region "Fields"
    Private mblnUseSI As Boolean
    Public WriteOnly Property UseSI() As Boolean
        Set(ByVal Value As Boolean)
            mblnUseSI = Value
        End Set
    End Property


    Private mblnCheckMissing As Boolean
    Public WriteOnly Property CheckMissing() As Boolean
        Set(ByVal Value As Boolean)
            mblnCheckMissing = Value
        End Set
    End Property

    'MissingData Indicators dictionary (string,string)
    Private mdictMDI As System.Collections.IDictionary
    'Has Stage data or not. A parameter in either file type
    Private mblnHasStageData As Boolean


#End Region

#Region "Fields-other"
    'The q,z data is a rating curve not a timeline
    Private mblnRatingCurve As Boolean
    'Temp data dump for invalid data 
    Private meltDump As System.Xml.XmlElement
    Private meltSummary As System.Xml.XmlElement

    Private mdblTimeStarted As Double

#End Region

#Region "Properties"

    Public ReadOnly Property HasStageData() As Boolean
        Get
            Return mblnHasStageData
        End Get
    End Property

    Public Property EcoValue() As Double
        Get
            Return msngEcoValue
        End Get
        Set(ByVal Value As Double)
            msngEcoValue = Value
        End Set
    End Property

    Public Property SummationTotal() As Double
        Get
            ' The value round-trips through CStr on set and CDbl on get, and both conversions
            ' follow the current culture.
            Return CDbl(msngSummationTotal)
        End Get
        Set(ByVal Value As Double)
            msngSummationTotal = CStr(Value)
        End Set
    End Property

    ''' <summary>
    ''' On the first read with no DSSinfo, an empty "DSSinfo" element from a throwaway document is
    ''' stored and returned. Every later read returns that same element, and AsXML will then write
    ''' an empty DSSinfo child.
    ''' </summary>
    Public ReadOnly Property DSSInfo() As System.Xml.XmlElement
        Get
            Dim xmlDoc As New System.Xml.XmlDocument
            If meltDSSinfo Is Nothing Then meltDSSinfo = xmlDoc.CreateElement("DSSinfo")
            Return meltDSSinfo
        End Get
    End Property

    Public ReadOnly Property Valid() As Boolean
        Get
            ' An unset TSRecordFile (Nothing) has Len 0, so a source with no record file counts as
            ' invalid.
            Return Len(TSRecordFile) > 0
        End Get
    End Property

    Public WriteOnly Property FreqLookup() As Boolean
        Set(ByVal Value As Boolean)
            ' True selects lookup mode and False selects percentile mode. Set this before
            ' PercentChanceExceedance, because that setter tests for percentile mode.
            If Value Then
                mlngFreqUserSetting = enuFreqCalcTypes.frqLookup
            Else
                mlngFreqUserSetting = enuFreqCalcTypes.frqPercentile
            End If
        End Set
    End Property

    Public Property PercentChanceExceedance() As Double
        Get
            Return msngPercentChanceExceedance
        End Get
        Set(ByVal Value As Double)
            msngPercentChanceExceedance = Value
            ' Example: 0.00005 is stored as 0, while 0.001 is kept as it is.
            If Math.Abs(msngPercentChanceExceedance) < 0.0001 Then msngPercentChanceExceedance = 0
            If mlngFreqUserSetting = enuFreqCalcTypes.frqPercentile Then
                ' In percentile mode, a value of exactly -50 switches the mode to frqMean. This
                ' setter never switches it back, so a later value such as 10 leaves frqMean in
                ' force.
                If msngPercentChanceExceedance = -50 Then mlngFreqUserSetting = enuFreqCalcTypes.frqMean
            End If
        End Set
    End Property

    Public WriteOnly Property LookupRange() As Range
        Set(ByVal Value As Range)
            ' The range is stored as a clone, and only bounds that have a value are snapped.
            ' Example: Min 0.004 and Max 12.5 become Min 0 and Max 12.5, and an unset Min stays
            ' unset. The tolerance here is 0.01, not the 0.0001 used by PercentChanceExceedance.
            msngRangeFlowStageRequested = DirectCast(Value.Clone, Range)
            If msngRangeFlowStageRequested.Min.HasValue AndAlso Math.Abs(Convert.ToDouble(msngRangeFlowStageRequested.Min)) < 0.01 Then msngRangeFlowStageRequested.Min = 0
            If msngRangeFlowStageRequested.Max.HasValue AndAlso Math.Abs(Convert.ToDouble(msngRangeFlowStageRequested.Max)) < 0.01 Then msngRangeFlowStageRequested.Max = 0
        End Set
    End Property

    Public WriteOnly Property HandleOutOfRange0Or100() As Boolean
        Set(ByVal Value As Boolean)
            mHandleOutOfRange0Or100 = Value
        End Set
    End Property

    Public WriteOnly Property LookupValue() As Double
        Set(ByVal Value As Double)
            msngFlowStageRequested = Value
            ' Example: -0.005 is stored as 0, while 0.02 is kept.
            If Math.Abs(msngFlowStageRequested) < 0.01 Then msngFlowStageRequested = 0
        End Set
    End Property

    Public ReadOnly Property SourceName() As String
        Get
            Return TSIdentifier
        End Get
    End Property

    Public Property DataLabel1() As String
        Get
            Return mDataLabel1
        End Get
        Set(ByVal Value As String)
            mDataLabel1 = Value
        End Set
    End Property

    Public Property DataLabel2() As String
        Get
            Return mDataLabel2
        End Get
        Set(ByVal Value As String)
            mDataLabel2 = Value
        End Set
    End Property

    Property IsUserDefineFlowDuration As Boolean

#End Region

#Region "Fields"
    Private mlngFreqUserSetting As enuFreqCalcTypes

#End Region

#Region "Methods"

    ''' <summary>
    ''' Fills indexes 0 through 5, which GetPPGenConst reads through enuPlotPosns values. Call this
    ''' before GetPPGenConst, or it returns whatever the array already held.
    ''' </summary>
    Public Sub SetPPGenConst()
        msngPPGenConst(0) = 0
        msngPPGenConst(1) = 0.3
        msngPPGenConst(2) = 0.375
        msngPPGenConst(3) = 0.44
        msngPPGenConst(4) = 0.5
        msngPPGenConst(5) = 1
    End Sub

    Public Function GetPPGenConst(ByVal pptype As enuPlotPosns) As Double
        ' The enum value is used directly as the array index, so it must fall within 0 to 5 as
        ' filled by SetPPGenConst.
        Return msngPPGenConst(pptype)
    End Function

    Public Function GetPlotPostionOption(ByVal intOption As Integer) As enuPlotPosns
        ' Only indexes 0 and 1 are written, by SetPlotPostionOptions.
        Return mlngPPuserSetting(intOption)
    End Function

    Public Sub SetPlotPostionOptions(ByVal PP0 As enuPlotPosns, ByVal PP1 As enuPlotPosns)
        mlngPPuserSetting(0) = PP0
        mlngPPuserSetting(1) = PP1
    End Sub

    Public Sub ReadSpecsFrom(ByRef eltFileLocation As System.Xml.XmlElement)
        ' Both flags are cleared first, so an element without the attribute reads as False rather
        ' than keeping an earlier value.
        Active = False
        IsReference = False
        ' The TimeSeriesRecordFile and Identifier children must exist. SelectSingleNode returns
        ' Nothing for a missing child, and reading InnerText on Nothing throws.
        TSRecordFile = eltFileLocation.SelectSingleNode("TimeSeriesRecordFile").InnerText
        If eltFileLocation.HasAttribute("active") Then Active = Convert.ToBoolean(eltFileLocation.GetAttribute("active"))
        If eltFileLocation.HasAttribute("reference") Then IsReference = Convert.ToBoolean(eltFileLocation.GetAttribute("reference"))
        If eltFileLocation.HasAttribute("ID") Then TSID = Convert.ToInt32(eltFileLocation.GetAttribute("ID"))
        Dim elt As System.Xml.XmlElement = CType(eltFileLocation.SelectSingleNode("Identifier"), System.Xml.XmlElement)
        TSIdentifier = If(elt.InnerText, "")
        ' The regime identifier starts as a copy of the plain identifier. AsXML does not write it
        ' back.
        TSIdentifier_Regime = If(elt.InnerText, "")
        ' Boolean.Parse accepts only "true" or "false" (any case) and throws on anything else.
        ' When an HDF5Import child is present, the record file becomes the first flow-regime input
        ' file, replacing the one read above.
        If eltFileLocation.HasAttribute("is_hdf_import") AndAlso Boolean.Parse(eltFileLocation.GetAttribute("is_hdf_import")) Then
            IsHDF5Import = True
            HDF5ImportObj = New HDF5Import
            If Not IsNothing(eltFileLocation.SelectSingleNode("HDF5Import")) Then
                HDF5ImportObj.SetFromXML(CType(eltFileLocation.SelectSingleNode("HDF5Import"), System.Xml.XmlElement))
                TSRecordFile = HDF5ImportObj.FlowRegimeInputFiles(0)
            End If
        End If
        elt = CType(eltFileLocation.SelectSingleNode("DSSinfo"), System.Xml.XmlElement)
        If IsNothing(elt) Then
            meltDSSinfo = Nothing
        Else
            meltDSSinfo = CType(elt.CloneNode(True), System.Xml.XmlElement)
            ' Each single A, B or F part is copied to both its Flow and Stage forms and then
            ' removed. Example: Apart="X" becomes ApartFlow="X" and ApartStage="X". The input
            ' element is untouched because the work is done on a copy.
            If meltDSSinfo.HasAttribute("Apart") Then
                meltDSSinfo.SetAttribute("ApartFlow", meltDSSinfo.GetAttribute("Apart"))
                meltDSSinfo.SetAttribute("ApartStage", meltDSSinfo.GetAttribute("Apart"))
                meltDSSinfo.RemoveAttribute("Apart")
            End If
            If meltDSSinfo.HasAttribute("Bpart") Then
                meltDSSinfo.SetAttribute("BpartFlow", meltDSSinfo.GetAttribute("Bpart"))
                meltDSSinfo.SetAttribute("BpartStage", meltDSSinfo.GetAttribute("Bpart"))
                meltDSSinfo.RemoveAttribute("Bpart")
            End If
            If meltDSSinfo.HasAttribute("Fpart") Then
                meltDSSinfo.SetAttribute("FpartFlow", meltDSSinfo.GetAttribute("Fpart"))
                meltDSSinfo.SetAttribute("FpartStage", meltDSSinfo.GetAttribute("Fpart"))
                meltDSSinfo.RemoveAttribute("Fpart")
            End If
            ' The labels change only when their attribute is present; otherwise earlier values
            ' remain.
            If meltDSSinfo.HasAttribute("CpartFlow") Then mDataLabel1 = meltDSSinfo.GetAttribute("CpartFlow")
            If meltDSSinfo.HasAttribute("CpartStage") Then mDataLabel2 = meltDSSinfo.GetAttribute("CpartStage")
            ' This only ever sets the stage flag; nothing here clears it, and having stage data
            ' depends only on the second label.
            If mDataLabel2 <> "" Then mblnHasStageData = True
            ' Only the exact text "1" marks a rating curve. A missing, blank or "true" value gives
            ' False.
            If Not meltDSSinfo.HasAttribute("RatingCurve") OrElse meltDSSinfo.GetAttribute("RatingCurve").ToString.Trim.Length = 0 Then
                mblnRatingCurve = False
            Else
                mblnRatingCurve = (meltDSSinfo.GetAttribute("RatingCurve") = "1")
            End If
        End If
    End Sub

    Public Function NewOutputTSElt(ByVal IsRef As Boolean) As System.Xml.XmlElement
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim eltDataset As System.Xml.XmlElement = xmlDoc.CreateElement("dataset")
        With eltDataset
            .SetAttribute("id", TSIdentifier)
            ' CInt(True) is -1 in Visual Basic, so the attribute reads "-1" for a reference and
            ' "0" otherwise.
            .SetAttribute("reference", CStr(CInt(IsRef)))
        End With
        Return eltDataset
    End Function

    Public Function AsXML() As System.Xml.XmlElement
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim eltLocations As System.Xml.XmlElement = xmlDoc.CreateElement("FileLocations")
        ' Booleans are written as lowercase "true" or "false", which Convert.ToBoolean and
        ' Boolean.Parse in ReadSpecsFrom both accept.
        eltLocations.SetAttribute("active", Active.ToString.ToLower)
        eltLocations.SetAttribute("reference", IsReference.ToString.ToLower)
        eltLocations.SetAttribute("ID", TSID.ToString)
        eltLocations.SetAttribute("is_hdf_import", IsHDF5Import.ToString.ToLower)
        Dim eltChild As System.Xml.XmlElement = CType(eltLocations.AppendChild(xmlDoc.CreateElement("Identifier")), System.Xml.XmlElement)
        eltChild.InnerText = TSIdentifier
        eltChild = CType(eltLocations.AppendChild(xmlDoc.CreateElement("TimeSeriesRecordFile")), System.Xml.XmlElement)
        eltChild.InnerText = TSRecordFile
        ' ImportNode is needed because a node from another document cannot be appended here.
        ' DSSinfo is written with the split Flow/Stage attribute names, so reading it back leaves
        ' them as they are.
        If meltDSSinfo IsNot Nothing Then eltLocations.AppendChild(xmlDoc.ImportNode(meltDSSinfo.CloneNode(True), True))
        If IsHDF5Import AndAlso Not IsNothing(HDF5ImportObj) Then eltLocations.AppendChild(xmlDoc.ImportNode(HDF5ImportObj.AsXML().CloneNode(True), True))
        ' The element belongs to a new, unattached document, so a caller must import it before
        ' appending it elsewhere.
        Return eltLocations
    End Function

#End Region

End Class
