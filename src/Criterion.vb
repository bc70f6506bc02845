' Evaluates one ecological criterion against a time-series data set and writes the results out as
' XML attributes and DSS records. The class holds the criterion's settings: a seasonal window, the
' duration-of-inundation and rate-of-change queries, a lazily created TimeSeriesSpec, geographic
' query tags and an owned Options XML element. SetFromXML or Initialize fill these settings, and
' AsXML writes them back in the same layout. Evaluate pushes the settings into a QZData, runs one
' query, records an analysis code and reduces the per-year results to an exceedance lookup or an
' average. The eco-value methods turn a result into an eco value, either by sign or by
' interpolating a hypothesis curve, and ComputeTSEcoValue annotates season elements before
' PostEcoDump writes them to Arrays.dss. The summation methods depend on the analysis code that
' Evaluate last set: they read season values by the element name that code maps to, then write
' running, seasonal and total sums and their frequency curves.
Option Strict Off
Option Explicit On

Imports H5Assist
Imports System.Globalization
Imports EFMEngine.clsDom2Dss
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Linq


''' <summary>
''' ICloneable is met by Clone, which builds a fresh Criterion and copies the specs, options and geo
''' tags into it, so the copy shares no mutable spec object with this instance.
''' </summary>
Public Class Criterion
    Implements ICloneable

    ''' <summary>
    ''' Numeric ID written to and read from the ID attribute of the Criterion element; SetFromXML
    ''' leaves it unchanged when the attribute is absent, and Clone does not carry it over.
    ''' </summary>
    Private mintID As Integer

    'mstrCriterion specifies which criterion number was used
    'to measure this setup.
    Private mstrCriterionName As String = ""

    ''' <summary>
    ''' Written by AsXML as a lower-case "active" attribute; SetFromXML sets it True when that
    ''' attribute is missing, while Initialize sets it False.
    ''' </summary>
    Private mblnActive As Boolean = False


    '----- GEO QUERIES ----
    Private mGeoQueryTags As GeoQueryTags = Nothing
    ''' <summary>
    ''' mGeoQueryTags is the tag collection rebuilt by SetFromXML, Initialize, New and
    ''' GeoQueryTagsUpdate. mGeoQueryTag is a scratch field that AsXML, SetFromXML and
    ''' GeoQueryTagsUpdate reuse as their loop variable, so it holds whichever tag was handled last;
    ''' AsXML resets it to Nothing afterwards.
    ''' </summary>
    Private mGeoQueryTag As GeoQueryTag = Nothing

    'mOutputSelections specifies which outputs should be generated.
    Private mOutputSelections As OutputSelections


    ''' <summary>
    ''' Invariant en-US culture used for every numeric and date parse or format of stored values, so
    ''' XML written on one machine reads back the same on another whose locale uses a comma decimal;
    ''' for example "1,234.5" with NumberStyles.Number parses to 1234.5.
    ''' </summary>
    Dim getCulture As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")

    ''' <summary>
    ''' SetFromXML turns each LF in the stored text back into CRLF; AsXML writes it unchanged into a
    ''' Description child element.
    ''' </summary>
    Public Description As String = ""   'description from the library

    ''' <summary>
    ''' A new Guid is made for each instance; Clone copies it, so a clone carries the same GID as
    ''' its source even though it gets a new object. AsXML does not write it.
    ''' </summary>
    Public Property GID As Guid = Guid.NewGuid

    ''' <summary>
    ''' Index 0 switches the duration-of-inundation query on, index 1 the rate-of-change query. The
    ''' public default property StatisticalQueryWanted maps 1 and 2 onto these, and Evaluate builds
    ''' the analysis code from the pair.
    ''' </summary>
    Private mblnStatisticalQueryWanted() As Boolean = New Boolean(1) {} ' by default, statistical queries are not wanted
    ''' <summary>
    ''' Holds the duration days (read through CInt wherever a day count is needed), the calculation
    ''' type, and two compute types with matching user-defined values at indexes 0 and 1.
    ''' SetDurationOfInundation replaces it with a clone.
    ''' </summary>
    Private mDurationOfInundation As QZData.typDurationSpec = QZData.typDurationSpec.CreateInstance ' use for duration > flow/stage - y axis
    ''' <summary>
    ''' A structure, so plain assignment copies it; SetRateOfChange still goes through Clone.
    ''' Evaluate reads Value, Days, CalcType and ParmSelection when it runs a change query.
    ''' </summary>
    Private mRateOfChangeSpec As typRateOfChangeSpec = typRateOfChangeSpec.CreateInstance ' use for rate of change specification
    ''' <summary>
    ''' Set only by Evaluate and empty until it runs. GetValueNameFromAnalysisCode maps it to the
    ''' element name that the summation methods read, so summations made before any Evaluate find no
    ''' name and write nothing.
    ''' </summary>
    Private mstrAnalysisCode As String = ""

    ''' <summary>
    ''' Entry 0 is the season start and entry 1 the season end. Evaluate fills in 1 October of the
    ''' previous water year to 30 September of the current one when either entry has an empty
    ''' formatted text.
    ''' </summary>
    Private mSeasonalLimit() As MonthDay = Helpers.Utils.ArraysHelper.InitializeArray(Of MonthDay)(2)    'the range of dates to be queried - min/max
    Private mblnSeasonLimitWanted As Boolean    'true if the user wants the analysis
    'to occur within a defined seasonal time range.  For example, if we wished only
    'to consider daily mean flows of stage flow duration records for April through,
    'mblnSeasonLimitWanted should be set to true and mDateLimit() should be
    'set to April and Oct.
    Private _mTimeSeriesSpec As TimeSeriesSpec = Nothing


    ''' <summary>
    ''' Water year to use when the spec type is criterion-defined; Evaluate raises error 700 while
    ''' it is 0, and Initialize resets it to 0.
    ''' </summary>
    Private mlngPriorCritResultWaterYear As Integer

    ''' <summary>
    ''' Options element owned by this criterion. New builds it with EcoHealthOption, HypoCurve,
    ''' Confidence, HypoCurves, IndexesSelected and EcoValueSummation children, and SetFromXML
    ''' replaces it with a deep clone of the stored element. Many properties call SelectSingleNode
    ''' on these children directly, so a missing child turns into a null-reference failure in the
    ''' property that reads it.
    ''' </summary>
    Private meltOptions As System.Xml.XmlElement
    ''' <summary>
    ''' Deep copy of the data set's summary dump taken at the end of the last Evaluate;
    ''' GetSummaryDataDump returns it, and Initialize clears it.
    ''' </summary>
    Private meltDataSetElement As System.Xml.XmlElement

    ''' <summary>
    ''' Lazily creates the spec, so reads never see Nothing. Initialize sets the backing field to
    ''' Nothing so that the next access starts again from a default TimeSeriesSpec.
    ''' </summary>
    Private Property mTimeSeriesSpec As TimeSeriesSpec
        Get
            If IsNothing(_mTimeSeriesSpec) Then
                _mTimeSeriesSpec = New TimeSeriesSpec
            End If
            Return _mTimeSeriesSpec
        End Get
        Set(value As TimeSeriesSpec)
            _mTimeSeriesSpec = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to every clsDom2Dss created here, and tested before each DSS write. When Enabled is
    ''' False every record is written; otherwise only the records whose selection type is enabled
    ''' are written.
    ''' </summary>
    Public Property OutputSelections() As OutputSelections
        Get
            Return mOutputSelections
        End Get
        Set(ByVal Value As OutputSelections)
            mOutputSelections = Value
        End Set
    End Property

    ''' <summary>
    ''' Value returned by SetMissingWYFromQZIn during Evaluate; it is passed into
    ''' GetDataSetSummaryDump and reset to 0 at the start of each evaluation.
    ''' </summary>
    Private mlngValidWY As Integer

    ''' <summary>
    ''' Stored as its integer value in the EcoHealthOption node. As an option, -1 treats a lower
    ''' flow or frequency as better, 1 treats a higher one as better, 2 interpolates the hypothesis
    ''' curve, and 0 is rejected by the EcoHealthOption setter. As a result, the first three values
    ''' give the direction of change.
    ''' </summary>
    Public Enum enuEcoHealthDelta
        ecoHealthDegrade = -1
        ecoHealthNoChange = 0
        ecoHealthEnhance = 1
        ecoHealthUseCurve = 2
    End Enum
    ''' <summary>
    ''' Compares two eco values directly: a higher result is an enhancement. EcoValDeltaPct receives
    ''' the unsigned percentage change against the reference; for example, result 12 and reference
    ''' 10 give Enhance and 20, and result 8 and reference 10 give Degrade and 20.
    ''' </summary>
    Public Function ComputeEcoHealthIndexFromEcovalue(ByVal sngEcoValueResult As Double, ByVal sngEcoValueRef As Double, ByRef EcoValDeltaPct As Double) As enuEcoHealthDelta
        Dim EcoHealthResultIn As enuEcoHealthDelta

        EcoHealthResultIn = enuEcoHealthDelta.ecoHealthDegrade
        If sngEcoValueResult > sngEcoValueRef Then
            EcoHealthResultIn = enuEcoHealthDelta.ecoHealthEnhance
        ElseIf sngEcoValueResult < sngEcoValueRef Then
            EcoHealthResultIn = enuEcoHealthDelta.ecoHealthDegrade
        Else
            EcoHealthResultIn = enuEcoHealthDelta.ecoHealthNoChange
        End If
        ' A zero reference would make the percentage a division by zero, so the delta is reported
        ' as 0 instead.
        If sngEcoValueRef = 0 Then
            EcoValDeltaPct = 0.0#
        Else
            EcoValDeltaPct = Math.Abs(100.0# * (sngEcoValueResult - sngEcoValueRef) / sngEcoValueRef)
        End If
        ComputeEcoHealthIndexFromEcovalue = EcoHealthResultIn
    End Function
    ''' <summary>
    ''' Turns a result and a reference flow or frequency into a health direction according to the
    ''' EcoHealthOption stored in the options. The node must hold integer text for CInt to convert.
    ''' EcoValDeltaPct is returned through ByRef, and bLookup is passed on only for the curve
    ''' option.
    ''' </summary>
    Public Function EcoHealthResult(ByVal dblFlowFreqResult As Double, ByVal dblFlowFreqRef As Double, ByRef sourceQZData As QZData, ByRef EcoValDeltaPct As Double, ByRef bLookup As Boolean) As enuEcoHealthDelta

        Dim EcoHealthResultIn As enuEcoHealthDelta
        Dim EcoHealthOptionIn As enuEcoHealthDelta

        'check to see if the user wants eco health just double checked
        EcoHealthResultIn = enuEcoHealthDelta.ecoHealthDegrade

        EcoHealthOptionIn = CInt(meltOptions.SelectSingleNode("EcoHealthOption").InnerText)

        ' With option Degrade, a lower result counts as an improvement: result 30 and reference 40
        ' give Enhance and 25. With option Enhance the comparison is reversed. Option NoChange
        ' always returns NoChange but still reports the percentage. Any value outside the four
        ' leaves the result at Degrade and does not touch EcoValDeltaPct.
        Select Case EcoHealthOptionIn
            Case enuEcoHealthDelta.ecoHealthDegrade
                If dblFlowFreqResult > dblFlowFreqRef Then
                    EcoHealthResultIn = enuEcoHealthDelta.ecoHealthDegrade
                ElseIf dblFlowFreqResult < dblFlowFreqRef Then
                    EcoHealthResultIn = enuEcoHealthDelta.ecoHealthEnhance
                Else
                    EcoHealthResultIn = enuEcoHealthDelta.ecoHealthNoChange
                End If
                ' Unsigned percentage of the reference; for example, |100 × (30 − 40) / 40| = 25.
                EcoValDeltaPct = Math.Abs(100.0# * (dblFlowFreqResult - dblFlowFreqRef) / dblFlowFreqRef)
            Case enuEcoHealthDelta.ecoHealthNoChange

                EcoHealthResultIn = EcoHealthOptionIn
                EcoValDeltaPct = Math.Abs(100.0# * (dblFlowFreqResult - dblFlowFreqRef) / dblFlowFreqRef)

            Case enuEcoHealthDelta.ecoHealthEnhance
                If dblFlowFreqResult > dblFlowFreqRef Then
                    EcoHealthResultIn = enuEcoHealthDelta.ecoHealthEnhance
                ElseIf dblFlowFreqResult < dblFlowFreqRef Then
                    EcoHealthResultIn = enuEcoHealthDelta.ecoHealthDegrade
                Else
                    EcoHealthResultIn = enuEcoHealthDelta.ecoHealthNoChange
                End If
                EcoValDeltaPct = Math.Abs(100.0# * (dblFlowFreqResult - dblFlowFreqRef) / dblFlowFreqRef)
            ' Interpolates both numbers on the hypothesis curve and compares the resulting eco
            ' values instead of the raw numbers.
            Case enuEcoHealthDelta.ecoHealthUseCurve
                EcoHealthResultIn = ComputeEcoHealthIndex(dblFlowFreqResult, dblFlowFreqRef, sourceQZData, EcoValDeltaPct, bLookup)
            Case Else

        End Select

        EcoHealthResult = EcoHealthResultIn
    End Function

    ''' <summary>
    ''' Runs the criterion on one data set. It validates the settings, sets the season, water-year
    ''' and lookup state on sourceQZData, and runs one of four queries chosen by the two statistical
    ''' flags while building mstrAnalysisCode. It then reduces the per-year results to an exceedance
    ''' lookup or an average, inserts them into the data set's dump, and keeps a deep copy of the
    ''' summary element. Errors are raised with Err.Raise, so any failure leaves the analysis code
    ''' partly built.
    ''' </summary>
    Public Function Evaluate(ByVal sourceQZData As QZData, ByVal DUMMY As String) As List(Of QZ)

        Dim dblFlowFreqResult As List(Of QZ) = New List(Of QZ)
        Dim dblFlowFreq() As QZ = Nothing
        Dim curSeasonQZDataIn As QZData
        CheckSetEFM_RM()
        ' Clears state from a previous evaluation of the same data set, so the missing-water-year
        ' list and the valid-year value describe only this run.
        sourceQZData.mdictMissingWY.Clear()
        mlngValidWY = 0


        ' Raises error 930 for combinations of spec type, queries and exceedance that are not
        ' supported, before any bounds are touched.
        IsValidAnalysis()
        mstrAnalysisCode = ""

        ' This is the same object as sourceQZData, not a copy, so every bound and flag set through
        ' it below is seen by the queries run on sourceQZData later.
        curSeasonQZDataIn = sourceQZData

        ' Removes the bounds left by an earlier evaluation so that the seasonal and water-year
        ' bounds below start from a clean state.
        curSeasonQZDataIn.ClearBounds()

        If mblnSeasonLimitWanted Then
            ' An empty formatted limit means the user never set one, so the whole water year is
            ' used: 1 October of the previous year through 30 September of the current year.
            If mSeasonalLimit(0).Formatted = "" OrElse mSeasonalLimit(1).Formatted = "" Then
                mSeasonalLimit(0).Init(10, 1, MonthDay.enuAsocWY.prevYr)
                mSeasonalLimit(1).Init(9, 30, MonthDay.enuAsocWY.currYr)
            End If

            curSeasonQZDataIn.SetSeasonBounds(mSeasonalLimit(0), mSeasonalLimit(1))
            ' A season of one day has its own rules for duration queries.
            If String.Compare(mSeasonalLimit(0).Formatted, mSeasonalLimit(1).Formatted) = 0 Then IsValidOneDayDurationAnalysis()
        End If

        ' Extra day counts passed to SetWaterYearBounds. They are non-zero only for the
        ' entire-record spec, where they take the rate-of-change days and the duration days of the
        ' queries that are switched on; every other spec type passes 0 for both.
        Dim intMaxDaysDelta As Integer = 0
        Dim intMaxDaysDuration As Integer = 0

        Select Case mTimeSeriesSpec.SpecType
            Case TimeSeriesSpec.enuTsSpecType.tsCritDefined

                ' A criterion-defined spec needs the water year found by an earlier criterion; 0
                ' means none was supplied, so error 700 is raised. Otherwise that single year
                ' becomes both the start and the end bound.
                If mlngPriorCritResultWaterYear = 0 Then Err.Raise(700,,
                                                                   $"{EFM_RM.GetString("01198")}")

                curSeasonQZDataIn.SetWaterYearBounds(CStr(mlngPriorCritResultWaterYear), CStr(mlngPriorCritResultWaterYear), intMaxDaysDelta, intMaxDaysDuration)

            Case TimeSeriesSpec.enuTsSpecType.tsEntireRecord
                If mblnStatisticalQueryWanted(1) Then
                    intMaxDaysDelta = mRateOfChangeSpec.Days
                End If

                If mblnStatisticalQueryWanted(0) Then
                    intMaxDaysDuration = CInt(mDurationOfInundation.DurationOfInundation)
                End If

                ' Empty start and end years leave the whole record in range; only the extra day
                ' counts widen it.
                curSeasonQZDataIn.SetWaterYearBounds("", "", intMaxDaysDelta, intMaxDaysDuration)

            Case TimeSeriesSpec.enuTsSpecType.tsIndividual
                ' The individual spec needs one water year; an empty string raises error 705, and
                ' otherwise that year is both bounds.
                If mTimeSeriesSpec.WaterYearIndividual = "" Then Err.Raise(705,,
                                                                           $"{EFM_RM.GetString("01199")}")

                curSeasonQZDataIn.SetWaterYearBounds(mTimeSeriesSpec.WaterYearIndividual, mTimeSeriesSpec.WaterYearIndividual,
                                                    intMaxDaysDelta, intMaxDaysDuration)
            ' The range spec passes its from and to years as stored, with no emptiness check here.
            Case TimeSeriesSpec.enuTsSpecType.tsRange
                curSeasonQZDataIn.SetWaterYearBounds(mTimeSeriesSpec.WaterYearFrom, mTimeSeriesSpec.WaterYearTo,
                                                    intMaxDaysDelta, intMaxDaysDuration)
        End Select

        ' Copies the lookup settings from the spec onto the data. IsRangeLookup is True only when
        ' lookup is on and the lookup type is a single range or a table of ranges; otherwise it is
        ' forced False.
        curSeasonQZDataIn.FreqLookup = mTimeSeriesSpec.mblnLookup
        curSeasonQZDataIn.IsFlowLookup = mTimeSeriesSpec.IsFlowLookup
        If mTimeSeriesSpec.mblnLookup = True Then
            curSeasonQZDataIn.IsRangeLookup = mTimeSeriesSpec.LookupType = TimeSeriesSpec.enuLookupType.luSingleRange OrElse mTimeSeriesSpec.LookupType = TimeSeriesSpec.enuLookupType.luTableOfRanges
        Else
            curSeasonQZDataIn.IsRangeLookup = False
        End If


        ' Copies the flow-duration option flag and value unchanged.
        curSeasonQZDataIn.IsFlowDurationOption = mTimeSeriesSpec.IsFlowDurationOption
        curSeasonQZDataIn.FlowDurationOptionValue = mTimeSeriesSpec.FlowDurationOptionValue

        ' True only when the second duration compute type is user-defined and the spec asks for an
        ' exceedance percentage.
        curSeasonQZDataIn.IsUserDefineFlowDuration = mDurationOfInundation.DurComputeType(1) = QZData.enuDurCompTypes.dcUserDefined AndAlso Me.TimeSeriesSpec.UseExceedanceFreqPct

        ' Drops only the local alias; sourceQZData keeps every setting made above.
        curSeasonQZDataIn = Nothing
        ' The code is built from parts: "Q", then B (both queries), D (duration), C (change) or P
        ' (plain); then "EF", "EN" or "ED"; then an optional "PQ"/"PZ".
        ' GetValueNameFromAnalysisCode matches these exact strings, so the order of the parts
        ' matters.
        If mblnStatisticalQueryWanted(0) AndAlso mblnStatisticalQueryWanted(1) Then
            ' Both queries on: the code starts "QB". With an exceedance percentage, stage data,
            ' and ParmSelection set to stage, the code becomes "QBEFPZ", which
            ' GetValueNameFromAnalysisCode maps to "trial"; the same setup without an exceedance
            ' percentage gives "QBENPZ", which maps to "delta".
            mstrAnalysisCode = "QB"

            If mTimeSeriesSpec.UseExceedanceFreqPct Then
                mstrAnalysisCode &= "EF"
            Else
                mstrAnalysisCode &= "EN"
            End If

            ' Only data that carry stage can yield "PZ"; without stage the suffix is "PQ" whatever
            ' ParmSelection says.
            If sourceQZData.HasStageData Then
                mstrAnalysisCode &= IIf(mRateOfChangeSpec.ParmSelection = QZData.enuParmSelections.psUseFlow, "PQ", "PZ")
            Else
                mstrAnalysisCode &= "PQ"
            End If

            ' The duration days are rounded to an integer with CInt before the combined query
            ' runs, together with the rate-of-change value, days, calculation type and parameter.
            dblFlowFreq = sourceQZData.QueryByDurationAndChange(CInt(mDurationOfInundation.DurationOfInundation),
                                                            mRateOfChangeSpec.Value, mRateOfChangeSpec.Days,
                                                            mRateOfChangeSpec.CalcType, mRateOfChangeSpec.ParmSelection)

        ElseIf mblnStatisticalQueryWanted(0) Then
            ' Duration only. With an exceedance percentage, ExceedanceIsFrequency picks
            ' QueryByDuration ("EF") or QueryByDurationDays ("ED"); without one, the code gets
            ' "EN" and QueryByDuration runs. Only a stage lookup adds a suffix, and only "PZ": for
            ' example, a duration query with a duration-based exceedance and a stage lookup gives
            ' "QDEDPZ".
            mstrAnalysisCode = "QD"

            If mTimeSeriesSpec.UseExceedanceFreqPct Then
                If mTimeSeriesSpec.ExceedanceIsFrequency Then
                    mstrAnalysisCode &= "EF"
                    dblFlowFreq = sourceQZData.QueryByDuration(mDurationOfInundation)
                Else
                    mstrAnalysisCode &= "ED"
                    dblFlowFreq = sourceQZData.QueryByDurationDays(CInt(mDurationOfInundation.DurationOfInundation), mDurationOfInundation.DurCalcType)
                End If
            Else
                mstrAnalysisCode &= "EN"
                dblFlowFreq = sourceQZData.QueryByDuration(mDurationOfInundation)
            End If
            ' This branch never appends "PQ", so flow lookups leave the code at four characters,
            ' such as "QDEF".
            If mTimeSeriesSpec.mblnLookup Then
                If Not mTimeSeriesSpec.IsFlowLookup Then
                    mstrAnalysisCode &= "PZ"
                End If
            End If

        ElseIf mblnStatisticalQueryWanted(1) Then
            ' Rate of change only: the code is built like the "QB" case, so a frequency exceedance
            ' on flow gives "QCEFPQ", which maps to "delta".
            mstrAnalysisCode = "QC"

            If mTimeSeriesSpec.UseExceedanceFreqPct Then
                mstrAnalysisCode &= "EF"
            Else
                mstrAnalysisCode &= "EN"
            End If

            If sourceQZData.HasStageData Then
                mstrAnalysisCode &= IIf(mRateOfChangeSpec.ParmSelection = QZData.enuParmSelections.psUseFlow, "PQ", "PZ")
            Else
                mstrAnalysisCode &= "PQ"
            End If

            ' Runs the change query with the value, day count, calculation type and flow or stage
            ' choice from the rate-of-change spec.
            dblFlowFreq = sourceQZData.QueryByChange(mRateOfChangeSpec.Value, mRateOfChangeSpec.Days,
                                                 mRateOfChangeSpec.CalcType, mRateOfChangeSpec.ParmSelection)

        Else
            ' No statistical query: the code starts "QP", and no "QP" code has a value name, so
            ' later summations skip this criterion.
            mstrAnalysisCode = "QP"

            If mTimeSeriesSpec.UseExceedanceFreqPct Then
                ' A frequency exceedance runs QueryPlain(True); a duration exceedance reuses the
                ' duration-days query with the stored duration.
                If mTimeSeriesSpec.ExceedanceIsFrequency Then
                    mstrAnalysisCode &= "EF"
                    dblFlowFreq = sourceQZData.QueryPlain(True)
                Else
                    mstrAnalysisCode &= "ED"
                    dblFlowFreq = sourceQZData.QueryByDurationDays(CInt(mDurationOfInundation.DurationOfInundation), mDurationOfInundation.DurCalcType)
                End If
                If mTimeSeriesSpec.mblnLookup Then
                    If Not mTimeSeriesSpec.IsFlowLookup Then
                        mstrAnalysisCode &= "PZ"
                    End If
                End If
            Else
                mstrAnalysisCode &= "EN"
                ' Without an exceedance percentage the plain query runs with False and no lookup
                ' suffix is added, even if lookup is on.
                dblFlowFreq = sourceQZData.QueryPlain(False)
            End If


        End If

        ' Records the water years with no result among the per-year query output; the returned
        ' value is kept for the summary dump.
        mlngValidWY = sourceQZData.SetMissingWYFromQZIn(dblFlowFreq, mTimeSeriesSpec.ExceedanceIsFrequency)

        ' get result from each data set for each code.
        If mTimeSeriesSpec.UseExceedanceFreqPct = True OrElse mTimeSeriesSpec.mblnLookup Then
            ' Either an exceedance percentage or a lookup makes the per-year results pass through
            ' ExceedanceQuery; otherwise they are averaged.
            Dim dblTC As Double
            Dim dblLookupTC As Double
            If mTimeSeriesSpec.mblnLookup Then
                'Single value set. 
                If mTimeSeriesSpec.LookupType = TimeSeriesSpec.enuLookupType.luSingleValue Then
                    ' A single lookup value is parsed with en-US rules, so "1,500.25" becomes
                    ' 1500.25. A blank value raises error 715 with the text "n/a".
                    If mTimeSeriesSpec.LookupValue.Trim.Length > 0 Then
                        sourceQZData.LookupValue = Double.Parse(mTimeSeriesSpec.LookupValue, NumberStyles.Number, getCulture)
                    Else
                        Err.Raise(715, , "n/a")
                    End If
                ElseIf mTimeSeriesSpec.LookupType = TimeSeriesSpec.enuLookupType.luTableOfValues Then 'Table of values
                    'get time series Lookup Value from the table
                    If mTimeSeriesSpec.TableLookupValues.ContainsKey(sourceQZData.TSID) AndAlso (mTimeSeriesSpec.TableLookupValues(sourceQZData.TSID).Trim.Length > 0) Then
                        ' A table lookup reads the entry keyed by this data set's TSID. A missing
                        ' or blank entry raises 715, so every data set evaluated with a table must
                        ' have its own value.
                        sourceQZData.LookupValue = Double.Parse(mTimeSeriesSpec.TableLookupValues(sourceQZData.TSID), NumberStyles.Number, getCulture)
                    Else
                        Err.Raise(715, , "n/a")
                    End If
                ElseIf mTimeSeriesSpec.LookupType = TimeSeriesSpec.enuLookupType.luSingleRange Then ' Frquency or Duration Range
                    If mTimeSeriesSpec.LookupRange.Min IsNot Nothing AndAlso mTimeSeriesSpec.LookupRange.Max IsNot Nothing Then
                        ' The range is cloned so that later edits to the spec's range do not
                        ' change the range already handed to this data set. Both Min and Max must
                        ' be present, or error 715 is raised.
                        sourceQZData.LookupRange = mTimeSeriesSpec.LookupRange.Clone()
                    Else
                        Err.Raise(715, , "n/a")
                    End If
                ElseIf mTimeSeriesSpec.LookupType = TimeSeriesSpec.enuLookupType.luTableOfRanges Then
                    ' A table of ranges is keyed by TSID like the table of values, and the
                    ' selected range is cloned in the same way.
                    If mTimeSeriesSpec.TableLRangeValues.ContainsKey(sourceQZData.TSID) AndAlso
                        (mTimeSeriesSpec.TableLRangeValues(sourceQZData.TSID).Min IsNot Nothing AndAlso mTimeSeriesSpec.TableLRangeValues(sourceQZData.TSID).Max IsNot Nothing) Then
                        sourceQZData.LookupRange = mTimeSeriesSpec.TableLRangeValues(sourceQZData.TSID).Clone()
                    Else
                        Err.Raise(715, , "n/a")
                    End If
                End If

                ' Copies the spec's out-of-range flag onto the data unchanged.
                sourceQZData.HandleOutOfRange0Or100 = mTimeSeriesSpec.HandleOutOfRange0Or100

                ' With a lookup, the exceedance percentage is optional: a value that does not
                ' parse leaves PercentChanceExceedance as it was.
                If Double.TryParse(mTimeSeriesSpec.ExceedanceFreqPct, NumberStyles.Number, getCulture, dblLookupTC) Then
                    sourceQZData.PercentChanceExceedance = dblLookupTC

                End If
            Else
                ' Without a lookup, an exceedance percentage is required; text that does not parse
                ' raises error 713.
                If Double.TryParse(mTimeSeriesSpec.ExceedanceFreqPct, NumberStyles.Number, getCulture, dblTC) Then
                    sourceQZData.PercentChanceExceedance = dblTC
                Else
                    Err.Raise(713,,
                              $"{EFM_RM.GetString("01200")}")
                End If
            End If

            'only one value available with exceedance
            If mTimeSeriesSpec.ExceedanceIsFrequency Then
                ' The plotting position follows ExceedanceIsFrequency: frequency positions when
                ' True, duration positions when False.
                dblFlowFreqResult = sourceQZData.ExceedanceQuery(dblFlowFreq, QZData.enuPlotPosnSelection.ppsUseFrequency)
            Else
                dblFlowFreqResult = sourceQZData.ExceedanceQuery(dblFlowFreq, QZData.enuPlotPosnSelection.ppsUseDuration)
            End If
        Else
            ' An array of length one whose only entry is Nothing means the query produced no data,
            ' and error 710 is raised. Otherwise AverageOf reduces all per-year entries to a
            ' single result.
            If dblFlowFreq.GetUpperBound(0) + 1 = 1 AndAlso IsNothing(dblFlowFreq(0)) Then
                Err.Raise(710,,
                          $"{EFM_RM.GetString("01201")}")
            Else
                dblFlowFreqResult.Add(sourceQZData.AverageOf(dblFlowFreq))
            End If
        End If

        ' The results go into the data set's dump first, and only then does GetDataSetSummaryDump
        ' build the summary element from the dump.
        sourceQZData.InsertResultsInDump(dblFlowFreqResult)

        ' CloneNode(True) makes an independent copy, so later changes to the data set's dump do
        ' not alter the summary this criterion keeps.
        meltDataSetElement = sourceQZData.GetDataSetSummaryDump(mTimeSeriesSpec.SpecType, mstrCriterionName, mlngValidWY, mTimeSeriesSpec).CloneNode(True)

        Return dblFlowFreqResult

    End Function
    ''' <summary>
    ''' Empty until Evaluate has run; the code is rebuilt from scratch on every evaluation.
    ''' </summary>
    Public ReadOnly Property AnalysisCode() As String
        Get
            Return mstrAnalysisCode
        End Get
    End Property
    ''' <summary>
    ''' Needed only for the criterion-defined spec type, where Evaluate treats 0 as not set.
    ''' </summary>
    Public Property PriorCritResultWaterYear() As Integer
        Get
            Return mlngPriorCritResultWaterYear
        End Get
        Set(ByVal Value As Integer)
            mlngPriorCritResultWaterYear = Value
        End Set
    End Property
    ''' <summary>
    ''' Written to the Name attribute. The summation and eco-dump methods also trim it, cut it to 64
    ''' characters and assign it to the b field used by FormPathname.
    ''' </summary>
    Public Property CriterionName() As String
        Get
            Return mstrCriterionName
        End Get
        Set(ByVal Value As String)
            mstrCriterionName = Value
        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Return mblnActive
        End Get
        Set(ByVal Value As Boolean)
            mblnActive = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the lazily created spec itself, not a copy, so callers change this criterion's
    ''' settings in place; Clone copies it into the new criterion with SetFrom.
    ''' </summary>
    Public ReadOnly Property TimeSeriesSpec() As TimeSeriesSpec
        Get
            Return mTimeSeriesSpec
        End Get
    End Property

    ''' <summary>
    ''' 1-based default property: index 1 is the duration query and index 2 the rate-of-change
    ''' query. Any other index falls outside the two-element array and throws; for example, crit(2)
    ''' = True switches on the change query.
    ''' </summary>
    Default Public Property StatisticalQueryWanted(ByVal index As Integer) As Boolean
        Get
            Return mblnStatisticalQueryWanted(index - 1)
        End Get
        Set(value As Boolean)
            mblnStatisticalQueryWanted(index - 1) = value
        End Set
    End Property
    Public Property SeasonalLimitWanted() As Boolean
        Get
            Return mblnSeasonLimitWanted
        End Get
        Set(ByVal Value As Boolean)
            mblnSeasonLimitWanted = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the getter replaces a Nothing entry. The setter needs the entry to exist.
    ''' </summary>
    Public Property SeasonalLimit(ByVal index As Integer) As String
        Get
            If IsNothing(mSeasonalLimit(index - 1)) Then mSeasonalLimit(index - 1) = New MonthDay
            ' Index 1 is the season start and index 2 the season end. The formatted text is what
            ' GetStatsQueries writes to the From and To elements, and what Clone copies.
            Return mSeasonalLimit(index - 1).Formatted()
        End Get
        Set(ByVal Value As String)
            mSeasonalLimit(index - 1).SetMonthDay(Value)
        End Set
    End Property


    ''' <summary>
    ''' The stored duration can be fractional, because SetFromXML reads it with CSng. CInt rounds
    ''' half to even, so 2.5 reads back as 2 and 3.5 as 4.
    ''' </summary>
    Public Property DurationOfInundation() As Integer
        Get
            Return CInt(mDurationOfInundation.DurationOfInundation)
        End Get
        Set(ByVal Value As Integer)
            mDurationOfInundation.DurationOfInundation = Value
        End Set
    End Property

    ''' <summary>
    ''' Val reads only the leading number and ignores the locale, so "12.5 days" stores 12.5 and
    ''' text with no leading digits stores 0. The getter turns the stored number back into text.
    ''' </summary>
    Public Property DurUserDefinedValue(index As Integer) As String
        Get
            Return mDurationOfInundation.DurUserDefine(index)
        End Get
        Set(value As String)
            mDurationOfInundation.DurUserDefine(index) = Val(value)
        End Set
    End Property

    ''' <summary>
    ''' Index 0 and index 1 hold the two compute types that SetFromXML reads from ComputeType and
    ''' ComputeTypeValues.
    ''' </summary>
    Public Property DurComputeType(index As Integer) As QZData.enuDurCompTypes
        Get
            Return mDurationOfInundation.DurComputeType(index)
        End Get
        Set(value As QZData.enuDurCompTypes)
            mDurationOfInundation.DurComputeType(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Used by QueryByDurationDays in Evaluate; SetFromXML may also set it, and in that layout it
    ''' decides both compute types.
    ''' </summary>
    Public Property DurCalcType() As QZData.enuDurCalcTypes
        Get
            Return mDurationOfInundation.DurCalcType
        End Get
        Set(value As QZData.enuDurCalcTypes)
            mDurationOfInundation.DurCalcType = value
        End Set
    End Property

    Public Property RateofChangeValue() As Double
        Get
            Return mRateOfChangeSpec.Value
        End Get
        Set(ByVal Value As Double)
            mRateOfChangeSpec.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Val parses the text and the result is stored into an Integer field, so "3.7" becomes 4 and
    ''' "abc" becomes 0.
    ''' </summary>
    Public Property RateofChangeDays() As String
        Get
            Return mRateOfChangeSpec.Days
        End Get
        Set(ByVal Value As String)
            mRateOfChangeSpec.Days = Val(Value)
        End Set
    End Property

    ''' <summary>
    ''' SetFromXML sets stage for "Z" and flow for anything else; GetStatsQueries writes "Q" only
    ''' for flow and "Z" for every other choice, including none.
    ''' </summary>
    Public Property RateOfChangeParam() As QZData.enuParmSelections
        Get
            Return mRateOfChangeSpec.ParmSelection
        End Get
        Set(ByVal Value As QZData.enuParmSelections)
            mRateOfChangeSpec.ParmSelection = Value
        End Set
    End Property

    Public Property RateOfChangeCalcType() As QZData.enuRecCalcTypes
        Get
            Return mRateOfChangeSpec.CalcType
        End Get
        Set(ByVal Value As QZData.enuRecCalcTypes)
            mRateOfChangeSpec.CalcType = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored on the TimeSeriesSpec, so it follows that spec through SetFromXML, Clone's SetFrom
    ''' and Initialize's reset.
    ''' </summary>
    Public Property PriorCriterionNumber() As Integer
        Get
            Return mTimeSeriesSpec.PriorCriterionNumber
        End Get
        Set(ByVal Value As Integer)
            mTimeSeriesSpec.PriorCriterionNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Boolean flags kept as attributes on the Options element itself: 0 WriteCompArray, 1
    ''' TrackHypotheses, 2 TrackConfidence, 3 EcoValueSummation. Options(0) gates every summation
    ''' DSS write. An index outside 0 to 3 raises error &amp;H80040005 in both the getter and the
    ''' setter.
    ''' </summary>
    Public Property Options(index As Integer) As Boolean
        Get
            Dim retVal As Object = Nothing

            Select Case index
                Case 0
                    If meltOptions.HasAttribute("WriteCompArray") Then retVal = meltOptions.GetAttribute("WriteCompArray")
                Case 1
                    If meltOptions.HasAttribute("TrackHypotheses") Then retVal = meltOptions.GetAttribute("TrackHypotheses")
                Case 2
                    If meltOptions.HasAttribute("TrackConfidence") Then retVal = meltOptions.GetAttribute("TrackConfidence")
                Case 3
                    If meltOptions.HasAttribute("EcoValueSummation") Then retVal = meltOptions.GetAttribute("EcoValueSummation")
                Case Else
                    Err.Raise(&H80040005)
            End Select

            ' A missing attribute reads as False. CBool accepts "true", "True" and "false" alike,
            ' so both what Initialize writes and what the setter writes read back correctly.
            Return If(IsNothing(retVal), False, CBool(retVal))
        End Get
        Set(value As Boolean)
            Select Case index
                Case 0
                    ' Written in lower case, so a flag set here is stored as "true" or "false".
                    meltOptions.SetAttribute("WriteCompArray", CStr(value).ToLower)
                Case 1
                    meltOptions.SetAttribute("TrackHypotheses", CStr(value).ToLower)
                Case 2
                    meltOptions.SetAttribute("TrackConfidence", CStr(value).ToLower)
                Case 3
                    meltOptions.SetAttribute("EcoValueSummation", CStr(value).ToLower)
                Case Else
                    Err.Raise(&H80040005)
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Val of an empty node gives 0, so an options block whose EcoHealthOption was never set reads
    ''' as NoChange here.
    ''' </summary>
    Public Property EcoHealthOption() As enuEcoHealthDelta
        Get
            Return CInt(Val(meltOptions.SelectSingleNode("EcoHealthOption").InnerText & ""))
        End Get
        Set(ByVal Value As enuEcoHealthDelta)
            ' NoChange is refused as an option with error 5, so only Degrade, Enhance and UseCurve
            ' can be stored through this setter.
            If Value = enuEcoHealthDelta.ecoHealthNoChange Then Err.Raise(5)
            meltOptions.SelectSingleNode("EcoHealthOption").InnerText = CInt(Value)
        End Set
    End Property


    ''' <summary>
    ''' Integer kept as the text of the Confidence node; Initialize sets it to 1.
    ''' </summary>
    Public Property Confidence() As Integer
        Get
            Return meltOptions.SelectSingleNode("Confidence").InnerText
        End Get
        Set(value As Integer)
            meltOptions.SelectSingleNode("Confidence").InnerText = value
        End Set
    End Property

    ''' <summary>
    ''' Upper-cased both when stored and when read, so callers always compare against upper-case
    ''' text.
    ''' </summary>
    Public Property IndexesSelected() As String
        Get
            Return meltOptions.SelectSingleNode("IndexesSelected").InnerText.ToUpper()
        End Get
        Set(value As String)
            meltOptions.SelectSingleNode("IndexesSelected").InnerText = value.ToUpper()
        End Set
    End Property

    ''' <summary>
    ''' The type attribute lives on the EcoValueSummation child element, which is a different place
    ''' from the EcoValueSummation flag attribute on the Options element that Options(3) uses.
    ''' Initialize sets the type to 0.
    ''' </summary>
    Public Property EcoValueSummationType() As Integer
        Get
            Dim elmEcoValueSummation As System.Xml.XmlElement = meltOptions.SelectSingleNode("EcoValueSummation")
            Return elmEcoValueSummation.GetAttribute("type")
        End Get
        Set(value As Integer)
            Dim elmEcoValueSummation As System.Xml.XmlElement = meltOptions.SelectSingleNode("EcoValueSummation")
            elmEcoValueSummation.SetAttribute("type", value)

        End Set
    End Property

    ''' <summary>
    ''' Returns the live node inside the options, so edits made by callers change this criterion
    ''' directly.
    ''' </summary>
    Public ReadOnly Property EcoValueSummation() As System.Xml.XmlElement
        Get
            Return meltOptions.SelectSingleNode("EcoValueSummation")
        End Get
    End Property
    ''' <summary>
    ''' Default hypothesis curve; its item children are used when no curve in HypoCurves has an ID
    ''' equal to the data set's TSID.
    ''' </summary>
    Public ReadOnly Property HypoCurve() As System.Xml.XmlElement
        Get
            Return meltOptions.SelectSingleNode("HypoCurve")
        End Get
    End Property

    ''' <summary>
    ''' Container of per-time-series curves; each HypoCurve child is matched to a data set through
    ''' its ID attribute.
    ''' </summary>
    Public ReadOnly Property HypoCurves() As System.Xml.XmlElement
        Get
            Return meltOptions.SelectSingleNode("HypoCurves")
        End Get
    End Property

    ''' <summary>
    ''' Returns the live collection; Clone and GeoQueryTagsUpdate copy tags individually instead of
    ''' sharing this object.
    ''' </summary>
    Public ReadOnly Property GeoQueryTags() As GeoQueryTags
        Get
            Return mGeoQueryTags
        End Get
    End Property

    Public Property ID() As Integer
        Get
            Return mintID
        End Get
        Set(ByVal Value As Integer)
            mintID = Value
        End Set
    End Property

    ''' <summary>
    ''' Keeps a clone, so later changes to the caller's spec do not reach this criterion; Clone uses
    ''' it to fill a new instance.
    ''' </summary>
    Friend Sub SetDurationOfInundation(ByRef rhs As QZData.typDurationSpec)
        mDurationOfInundation = rhs.Clone()
    End Sub

    Friend Sub SetRateOfChange(ByRef rhs As typRateOfChangeSpec)
        mRateOfChangeSpec = rhs.Clone()
    End Sub

    ''' <summary>
    ''' Deep-clones the element. The clone still belongs to the source element's owner document, so
    ''' nodes added to it later must be created from that document.
    ''' </summary>
    Friend Sub SetOptionsFrom(ByRef elt As System.Xml.XmlElement)
        meltOptions = elt.CloneNode(True)
    End Sub

    ''' <summary>
    ''' The copy starts with an empty name. The ID, output selections, prior-criterion water year,
    ''' analysis code and summary dump are not carried over; the GID, description, active flag,
    ''' specs, seasonal limits, query flags, options and tags are.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone

        Dim rhs As New Criterion
        With rhs
            ' copy non-reference types into rhs
            .CriterionName = ""
            ' Copies the flag directly instead of going through the property, so the new instance
            ' gets the same value without depending on property order.
            .SeasonalLimitWanted = mblnSeasonLimitWanted
            .Description = Description
            .Active = Active
            .GID = GID

            ' SetFrom fills the new instance's lazily created spec, so the two criteria hold
            ' separate spec objects.
            .TimeSeriesSpec.SetFrom(mTimeSeriesSpec)
            .SetDurationOfInundation(mDurationOfInundation)
            .SetRateOfChange(mRateOfChangeSpec)

            ' The limits are copied as formatted text and parsed again by the copy's SetMonthDay,
            ' so the copy never shares a MonthDay object with the source.
            For ndx As Integer = 1 To 2
                .SeasonalLimit(ndx) = mSeasonalLimit(ndx - 1).Formatted()
            Next
            ' Copies every query flag, going through the 1-based default property of the new
            ' instance.
            Dim intUB As Integer = mblnStatisticalQueryWanted.GetUpperBound(0)

            For ndx As Integer = 1 To intUB + 1
                .StatisticalQueryWanted(ndx) = mblnStatisticalQueryWanted(ndx - 1)
            Next

            ' Deep-clones the options, so curve and flag edits on either criterion stay separate.
            .SetOptionsFrom(meltOptions)

            ' copy reference types into rhs
            .GeoQueryTagsUpdate(GeoQueryTagsClone())
        End With
        Return rhs


    End Function

    ''' <summary>
    ''' Builds the StatisticalQueries element in its own document: a Seasonal element with From and
    ''' To, DurationOfInundation with both compute-type groups, RateOfChange, and the imported
    ''' TimeSeriesSpecs. SetFromXML reads back exactly these element names.
    ''' </summary>
    Private Function GetStatsQueries() As System.Xml.XmlElement
        GetStatsQueries = Nothing
        Dim elmSeasonsXML As Xml.XmlDocument = New Xml.XmlDocument
        Dim elmStatsQueries As System.Xml.XmlElement
        Dim elmCurrent As System.Xml.XmlElement
        Dim elmCurrentOf As System.Xml.XmlElement

        elmStatsQueries = elmSeasonsXML.CreateElement("StatisticalQueries")
        GetStatsQueries = elmStatsQueries

        With elmStatsQueries

            ' The Checked attributes are written as lower-case "true" or "false" from CStr of a
            ' Boolean.
            elmCurrent = CType(.AppendChild(elmSeasonsXML.CreateElement("Seasonal")), System.Xml.XmlElement)
            elmCurrent.SetAttribute("Checked", CStr(mblnSeasonLimitWanted).ToLower)
            With elmCurrent
                elmCurrentOf = CType(.AppendChild(elmSeasonsXML.CreateElement("From")), System.Xml.XmlElement)
                elmCurrentOf.InnerText = mSeasonalLimit(0).Formatted
                elmCurrentOf = CType(.AppendChild(elmSeasonsXML.CreateElement("To")), System.Xml.XmlElement)
                elmCurrentOf.InnerText = mSeasonalLimit(1).Formatted
            End With    ' seasonal

            elmCurrent = CType(.AppendChild(elmSeasonsXML.CreateElement("DurationOfInundation")), System.Xml.XmlElement)
            elmCurrent.SetAttribute("Checked", CStr(mblnStatisticalQueryWanted(0)).ToLower)
            ' Day counts and user values are formatted with en-US so that the decimal point
            ' survives on any locale.
            elmCurrent.AppendChild(elmSeasonsXML.CreateElement("Days")).InnerText = mDurationOfInundation.DurationOfInundation.ToString(getCulture)
            ' ComputeType holds compute type 0 and its user value, and ComputeTypeValues holds
            ' type 1. SetFromXML reads this layout whenever the element has no direct Type child.
            elmCurrent.AppendChild(elmSeasonsXML.CreateElement("ComputeType"))
            With CType(elmCurrent.SelectSingleNode("ComputeType"), System.Xml.XmlElement)
                .AppendChild(elmSeasonsXML.CreateElement("Type")).InnerText = CInt(mDurationOfInundation.DurComputeType(0))
                .AppendChild(elmSeasonsXML.CreateElement("UserDefinedValue")).InnerText = mDurationOfInundation.DurUserDefine(0).ToString(getCulture)
            End With
            elmCurrent.AppendChild(elmSeasonsXML.CreateElement("ComputeTypeValues"))
            With CType(elmCurrent.SelectSingleNode("ComputeTypeValues"), System.Xml.XmlElement)
                .AppendChild(elmSeasonsXML.CreateElement("Type")).InnerText = CInt(mDurationOfInundation.DurComputeType(1))
                .AppendChild(elmSeasonsXML.CreateElement("UserDefinedValue")).InnerText = mDurationOfInundation.DurUserDefine(1).ToString(getCulture)
            End With

            elmCurrent = CType(.AppendChild(elmSeasonsXML.CreateElement("RateOfChange")), System.Xml.XmlElement)
            elmCurrent.SetAttribute("Checked", CStr(mblnStatisticalQueryWanted(1)).ToLower)
            With elmCurrent.AppendChild(elmSeasonsXML.CreateElement("Param"))
                ' Writes "Q" only for flow; stage and none both become "Z", and SetFromXML reads
                ' "Z" back as stage.
                If mRateOfChangeSpec.ParmSelection = QZData.enuParmSelections.psUseFlow Then
                    .InnerText = "Q"
                Else
                    .InnerText = "Z"
                End If
            End With
            ' Type is the integer value of the calculation type; Days is written as the plain
            ' integer.
            elmCurrent.AppendChild(elmSeasonsXML.CreateElement("Type")).InnerText = CInt(mRateOfChangeSpec.CalcType)
            elmCurrent.AppendChild(elmSeasonsXML.CreateElement("Value")).InnerText = mRateOfChangeSpec.Value.ToString(getCulture)
            elmCurrent.AppendChild(elmSeasonsXML.CreateElement("Days")).InnerText = mRateOfChangeSpec.Days

            ' ImportNode is required because TssElem belongs to another document, and appending a
            ' node from another document throws.
            .AppendChild(elmSeasonsXML.ImportNode(mTimeSeriesSpec.TssElem, True))

        End With    ' elmStatsQueries

    End Function
    ''' <summary>
    ''' Serializes the whole criterion as a Criterion element: ID, Name and active attributes, then
    ''' Description, StatisticalQueries, GeographicalQueriesTags and a copy of the Options element.
    ''' SetFromXML reads this layout back.
    ''' </summary>
    Public Function AsXML() As System.Xml.XmlElement
        AsXML = Nothing
        Dim elmSeasonsXML As Xml.XmlDocument = New Xml.XmlDocument
        Dim topElt As System.Xml.XmlElement
        Dim elmCurrent As System.Xml.XmlElement


        topElt = elmSeasonsXML.CreateElement("Criterion")

        topElt.SetAttribute("ID", mintID)
        topElt.SetAttribute("Name", mstrCriterionName)
        topElt.SetAttribute("active", mblnActive.ToString.ToLower)
        elmCurrent = CType(topElt.AppendChild(elmSeasonsXML.CreateElement("Description")), System.Xml.XmlElement)
        elmCurrent.InnerText = Description

        ' GetStatsQueries builds its element in a separate document, so it has to be imported into
        ' this document before it can be appended.
        topElt.AppendChild(elmSeasonsXML.ImportNode(GetStatsQueries(), True))

        With topElt
            ' A line-break text node placed between children only to make the saved XML easier to
            ' read.
            .AppendChild(elmSeasonsXML.CreateTextNode(Environment.NewLine))

            elmCurrent = CType(.AppendChild(elmSeasonsXML.CreateElement("GeographicalQueriesTags")), System.Xml.XmlElement)
            Dim de As DictionaryEntry
            ' Enumerating the tags yields DictionaryEntry items whose Value is the GeoQueryTag.
            ' Each tag becomes a GeographicalQueriesTag element with ID, Name and a TagDescription
            ' child.
            For Each de In mGeoQueryTags
                mGeoQueryTag = de.Value
                elmCurrent = CType(elmCurrent.AppendChild(elmSeasonsXML.CreateElement("GeographicalQueriesTag")), System.Xml.XmlElement)
                elmCurrent.SetAttribute("ID", mGeoQueryTag.ID)
                elmCurrent.SetAttribute("Name", mGeoQueryTag.Name)
                elmCurrent.AppendChild(elmSeasonsXML.CreateElement("TagDescription")).InnerText = mGeoQueryTag.TagDescription
                ' Steps back to the container, so the next tag is appended as a sibling instead of
                ' being nested inside the previous one.
                elmCurrent = CType(elmCurrent.ParentNode, System.Xml.XmlElement)

            Next
        End With    'top


        ' Clears the scratch field so that it does not keep pointing at the last tag written.
        mGeoQueryTag = Nothing
        ' Appends a copy of the options, so the returned element does not share nodes with this
        ' criterion's live options.
        topElt.AppendChild(elmSeasonsXML.ImportNode(meltOptions.CloneNode(True), True))


        AsXML = topElt

    End Function

    ''' <summary>
    ''' Builds a shell element for result output. The root is FQrelationship for a frequency lookup,
    ''' FDrelationship for a duration lookup and TSrelationship when no lookup is used, and it holds
    ''' the name, description and a copy of the options.
    ''' </summary>
    Public Function OutputShellXML() As System.Xml.XmlElement
        OutputShellXML = Nothing
        Dim elmSeasonsXML As Xml.XmlDocument = New Xml.XmlDocument
        Dim topElt As System.Xml.XmlElement
        Dim elmCurrent As System.Xml.XmlElement
        Dim lineCR As Xml.XmlCharacterData = elmSeasonsXML.CreateTextNode(Environment.NewLine)

        If mTimeSeriesSpec.mblnLookup Then
            If mTimeSeriesSpec.ExceedanceIsFrequency Then
                topElt = elmSeasonsXML.CreateElement("FQrelationship")
            Else
                topElt = elmSeasonsXML.CreateElement("FDrelationship")
            End If
        Else
            topElt = elmSeasonsXML.CreateElement("TSrelationship")
        End If
        elmCurrent = CType(topElt.AppendChild(elmSeasonsXML.CreateElement("name")), System.Xml.XmlElement)
        topElt.AppendChild(lineCR)
        elmCurrent.InnerText = mstrCriterionName
        elmCurrent = CType(topElt.AppendChild(elmSeasonsXML.CreateElement("description")), System.Xml.XmlElement)
        topElt.AppendChild(lineCR)
        elmCurrent.InnerText = Description
        topElt.AppendChild(elmSeasonsXML.ImportNode(meltOptions.CloneNode(True), True))
        topElt.AppendChild(lineCR)


        OutputShellXML = topElt

    End Function


    ''' <summary>
    ''' Loads the criterion from a Criterion element. Description, StatisticalQueries/Seasonal,
    ''' DurationOfInundation, RateOfChange, TimeSeriesSpecs and Options must all be present, because
    ''' each one is dereferenced without a check; GeographicalQueriesTags is optional.
    ''' </summary>
    Public Sub SetFromXML(ByVal eltCrit As System.Xml.XmlElement)
        ' An element without an ID attribute keeps the current mintID.
        If Not eltCrit.HasAttribute("ID") Then
        Else

            mintID = CInt(eltCrit.GetAttribute("ID"))
        End If
        ' GetAttribute returns an empty string when Name is missing, so the name becomes empty
        ' instead of Nothing.
        mstrCriterionName = eltCrit.GetAttribute("Name")

        ' A missing active attribute means the criterion is active.
        If eltCrit.HasAttribute("active") Then
            mblnActive = CBool(eltCrit.GetAttribute("active"))
        Else
            mblnActive = True
        End If


        ' XML parsing turns line breaks into bare LF characters, so they are changed back to CRLF
        ' for display.
        Description = eltCrit.SelectSingleNode("Description").InnerText().Replace(vbLf, vbCrLf)

        Dim elmSeasonal As Xml.XmlElement
        elmSeasonal = CType(eltCrit.SelectSingleNode("StatisticalQueries/Seasonal"), Xml.XmlElement)
        ' CBool needs "true" or "false" in the Checked attribute; any other text fails the
        ' conversion.
        mblnSeasonLimitWanted = CBool(elmSeasonal.GetAttribute("Checked"))

        With elmSeasonal
            mSeasonalLimit(0).SetMonthDay(.SelectSingleNode("From").InnerText)

            mSeasonalLimit(1).SetMonthDay(.SelectSingleNode("To").InnerText)
        End With    'eltSeasonal

        elmSeasonal = CType(eltCrit.SelectSingleNode("StatisticalQueries/DurationOfInundation"), Xml.XmlElement)
        mblnStatisticalQueryWanted(0) = CBool(elmSeasonal.GetAttribute("Checked"))
        ' Both user values are reset before reading, so the layout that has no user values leaves
        ' them at 0.
        mDurationOfInundation.DurUserDefine(0) = Nothing
        mDurationOfInundation.DurUserDefine(1) = Nothing
        With elmSeasonal
            mDurationOfInundation.DurationOfInundation = CSng(.SelectSingleNode("Days").InnerText)
            ' Two layouts are accepted. When there is no direct Type child, the two compute types
            ' and user values come from ComputeType and ComputeTypeValues. Otherwise Type holds a
            ' calculation type, and both compute types are derived from it below.
            If IsNothing(.SelectSingleNode("Type")) Then
                mDurationOfInundation.DurComputeType(0) = CInt(elmSeasonal.SelectSingleNode("ComputeType/Type").InnerText)
                mDurationOfInundation.DurUserDefine(0) = Double.Parse(elmSeasonal.SelectSingleNode("ComputeType/UserDefinedValue").InnerText, NumberStyles.Number, getCulture)
                mDurationOfInundation.DurComputeType(1) = CInt(elmSeasonal.SelectSingleNode("ComputeTypeValues/Type").InnerText)
                mDurationOfInundation.DurUserDefine(1) = Double.Parse(elmSeasonal.SelectSingleNode("ComputeTypeValues/UserDefinedValue").InnerText, NumberStyles.Number, getCulture)
            Else
                mDurationOfInundation.DurCalcType = CInt(.SelectSingleNode("Type").InnerText)

                ' Sustained high gives minimum then maximum; sustained low gives maximum then
                ' minimum; average high gives mean then maximum; average low gives mean then
                ' minimum. Any other calculation type leaves the compute types as they were.
                Select Case mDurationOfInundation.DurCalcType
                    Case QZData.enuDurCalcTypes.dtSustainedHigh
                        mDurationOfInundation.DurComputeType(0) = QZData.enuDurCompTypes.dcMinimum
                        mDurationOfInundation.DurComputeType(1) = QZData.enuDurCompTypes.dcMaximum
                    Case QZData.enuDurCalcTypes.dtSustainedLow
                        mDurationOfInundation.DurComputeType(0) = QZData.enuDurCompTypes.dcMaximum
                        mDurationOfInundation.DurComputeType(1) = QZData.enuDurCompTypes.dcMinimum
                    Case QZData.enuDurCalcTypes.dtAverageHigh
                        mDurationOfInundation.DurComputeType(0) = QZData.enuDurCompTypes.dcMean
                        mDurationOfInundation.DurComputeType(1) = QZData.enuDurCompTypes.dcMaximum
                    Case QZData.enuDurCalcTypes.dtAverageLow
                        mDurationOfInundation.DurComputeType(0) = QZData.enuDurCompTypes.dcMean
                        mDurationOfInundation.DurComputeType(1) = QZData.enuDurCompTypes.dcMinimum
                End Select
            End If
        End With    ' .DurationOfInundation

        elmSeasonal = CType(eltCrit.SelectSingleNode("StatisticalQueries/RateOfChange"), Xml.XmlElement)

        mblnStatisticalQueryWanted(1) = CBool(elmSeasonal.GetAttribute("Checked"))

        Dim strParameter As String = ""

        With elmSeasonal
            ' Upper-cased first, so "z" also selects stage; any other text, including an empty
            ' one, selects flow.
            strParameter = .SelectSingleNode("Param").InnerText.ToUpper()
            If strParameter = "Z" Then
                mRateOfChangeSpec.ParmSelection = QZData.enuParmSelections.psUseStage
            Else
                ' default is Q
                mRateOfChangeSpec.ParmSelection = QZData.enuParmSelections.psUseFlow
            End If
            ' CInt needs integer text in Type and Days, while Value is parsed with en-US rules.
            mRateOfChangeSpec.CalcType = CInt(.SelectSingleNode("Type").InnerText)
            mRateOfChangeSpec.Value = Double.Parse(.SelectSingleNode("Value").InnerText, NumberStyles.Number, getCulture)
            mRateOfChangeSpec.Days = CInt(.SelectSingleNode("Days").InnerText)
        End With    ' .RateOfChange

        ' Goes through the lazy property, so a spec is created when none exists yet.
        mTimeSeriesSpec.SetFromXML(eltCrit.SelectSingleNode("StatisticalQueries/TimeSeriesSpecs"))

        ' A fresh collection replaces any tags loaded earlier, so reloading does not duplicate
        ' tags.
        mGeoQueryTags = New GeoQueryTags
        elmSeasonal = CType(eltCrit.SelectSingleNode("GeographicalQueriesTags"), Xml.XmlElement)
        If Not IsNothing(elmSeasonal) Then
            Dim eltList As System.Xml.XmlNodeList
            eltList = elmSeasonal.SelectNodes("GeographicalQueriesTag")
            For index As Integer = 0 To eltList.Count - 1
                mGeoQueryTag = New GeoQueryTag
                ' The ID attribute is read only when the element has more than one attribute; a
                ' tag stored with just a Name keeps GeoQueryTag's default ID.
                If eltList.Item(index).Attributes.Count > 1 Then
                    mGeoQueryTag.ID = CInt(eltList.Item(index).Attributes.GetNamedItem("ID").InnerText)
                End If
                mGeoQueryTag.Name = eltList.Item(index).Attributes.GetNamedItem("Name").InnerText
                mGeoQueryTag.TagDescription = eltList.Item(index).SelectSingleNode("TagDescription").InnerText

                ' Tags with an empty name are dropped.
                If mGeoQueryTag.Name <> "" Then mGeoQueryTags.Add(mGeoQueryTag)
            Next
        End If
        ' The stored Options element is deep-cloned, so this criterion owns its copy. HypoCurves,
        ' EcoValueSummation and FlowDurationOption are added when absent. EcoHealthOption,
        ' HypoCurve, Confidence and IndexesSelected are not added, so the stored element must
        ' already contain them for the properties that read them.
        meltOptions = CType(eltCrit.SelectSingleNode("Options").CloneNode(True), System.Xml.XmlElement)
        ' New children are created from the clone's own owner document, since a node can only be
        ' appended within the document that created it.
        If IsNothing(meltOptions.SelectSingleNode("HypoCurves")) Then meltOptions.AppendChild(meltOptions.OwnerDocument.CreateElement("HypoCurves"))
        If IsNothing(meltOptions.SelectSingleNode("EcoValueSummation")) Then meltOptions.AppendChild(meltOptions.OwnerDocument.CreateElement("EcoValueSummation"))
        If IsNothing(meltOptions.SelectSingleNode("FlowDurationOption")) Then meltOptions.AppendChild(meltOptions.OwnerDocument.CreateElement("FlowDurationOption"))
    End Sub
    ''' <summary>
    ''' Resets the settings to their defaults: inactive, no queries, zeroed duration and rate of
    ''' change, no seasonal limit, a fresh spec, cleared curves and options flags, and an empty tag
    ''' set. It needs meltOptions to contain HypoCurve, Confidence, IndexesSelected and
    ''' EcoValueSummation, as New creates them. The name, ID, GID and EcoHealthOption are left
    ''' untouched.
    ''' </summary>
    Public Sub Initialize()

        CheckSetEFM_RM()


        'blank out the description
        Description = ""

        Dim ndx As Integer

        'by default, do not evaluate this criterion
        Active = False

        'by default, do not look for any stats queries
        For ndx = 1 To 2
            ' Both query flags are cleared; the 1-to-2 loop mirrors the public property's 1-based
            ' indexes.
            mblnStatisticalQueryWanted(ndx - 1) = False
        Next 'criterion

        'duration of inundation
        With mDurationOfInundation
            ' A zero duration with both compute types set to none.
            .DurationOfInundation = 0
            .DurComputeType(0) = QZData.enuDurCompTypes.dcNone
            .DurComputeType(1) = QZData.enuDurCompTypes.dcNone
        End With

        'rate of change
        With mRateOfChangeSpec
            ' Falling is the default calculation type, and no parameter is chosen.
            .CalcType = QZData.enuRecCalcTypes.rtFalling
            .Days = 0
            .ParmSelection = QZData.enuParmSelections.psUseNone
            .Value = 0
        End With

        'seasonal limit
        'don't use the seasonal limits
        mSeasonalLimit(0) = New MonthDay
        ' Both limits get new empty MonthDay objects, which makes their formatted text empty;
        ' Evaluate reads that as "use the whole water year".
        mSeasonalLimit(1) = New MonthDay
        mblnSeasonLimitWanted = False

        ' Clears the backing field through the property setter; the next read creates a default
        ' spec.
        mTimeSeriesSpec = Nothing

        mlngPriorCritResultWaterYear = 0

        ' CStr(False) stores "False" with a capital letter; the Options getter still reads it as
        ' False.
        meltOptions.SetAttribute("WriteCompArray", CStr(False))
        meltOptions.SetAttribute("TrackHypotheses", CStr(False))
        meltOptions.SetAttribute("TrackConfidence", CStr(False))
        meltOptions.SetAttribute("EcoValueSummation", CStr(False))

        Dim nodeHypoCurve As System.Xml.XmlNode = meltOptions.SelectSingleNode("HypoCurve")
        ' The children are copied into a list first, because removing nodes while walking the live
        ' ChildNodes list would skip every other node.
        For Each nodeCurrent As System.Xml.XmlNode In nodeHypoCurve.ChildNodes.Cast(Of System.Xml.XmlNode).ToList()
            nodeHypoCurve.RemoveChild(nodeCurrent)
        Next

        ' HypoCurves is emptied only when it exists, while HypoCurve is assumed to exist.
        If Not IsNothing(meltOptions.SelectSingleNode("HypoCurves")) Then
            Dim nodeHypoCurves As System.Xml.XmlNode = meltOptions.SelectSingleNode("HypoCurves")
            For Each nodeCurrent As System.Xml.XmlNode In nodeHypoCurves.ChildNodes.Cast(Of System.Xml.XmlNode).ToList()
                nodeHypoCurves.RemoveChild(nodeCurrent)
            Next
        End If

        ' InnerText takes the integer 1 as the text "1" under Option Strict Off.
        meltOptions.SelectSingleNode("Confidence").InnerText = 1

        meltOptions.SelectSingleNode("IndexesSelected").InnerText = ""

        Dim elmEcoValueSummation As System.Xml.XmlElement = meltOptions.SelectSingleNode("EcoValueSummation")
        ' Resets the summation type attribute on the EcoValueSummation child to 0.
        elmEcoValueSummation.SetAttribute("type", 0)

        mGeoQueryTags = New GeoQueryTags

        'criterion has not been evaluated

        meltDataSetElement = Nothing

    End Sub

    ''' <summary>
    ''' Friend, so only code in the same assembly can create criteria. It builds the Options
    ''' skeleton that the properties and Initialize expect.
    ''' </summary>
    Friend Sub New()

        ' Throwaway document used only to create the option nodes.
        Dim docx As Xml.XmlDocument = New Xml.XmlDocument

        ' The element keeps a reference to its owner document, so that document stays alive even
        ' after the local variable is set to Nothing.
        meltOptions = docx.CreateElement("Options")

        ' EcoHealthOption starts empty; the EcoHealthOption getter reads that as 0.
        meltOptions.AppendChild(docx.CreateElement("EcoHealthOption"))
        meltOptions.AppendChild(docx.CreateElement("HypoCurve"))
        meltOptions.AppendChild(docx.CreateElement("Confidence"))
        meltOptions.AppendChild(docx.CreateElement("HypoCurves"))
        meltOptions.AppendChild(docx.CreateElement("IndexesSelected"))
        meltOptions.AppendChild(docx.CreateElement("EcoValueSummation"))
        docx = Nothing
        mstrAnalysisCode = ""
        mGeoQueryTags = New GeoQueryTags

    End Sub

    ''' <summary>
    ''' Places both numbers on a hypothesis curve and compares the eco values found there. It takes
    ''' the curve in HypoCurves whose ID equals the data set's TSID, or otherwise the default
    ''' HypoCurve. x comes from the "flow" attribute or from "flowfreq" (scaled by 0.01 when bLookup
    ''' is set), and y from "value". The curve needs at least two items, and both numbers must lie
    ''' within the first and last x.
    ''' </summary>
    Private Function ComputeEcoHealthIndex(ByVal dblFlowFreqResult As Double, ByVal dblFlowFreqRef As Double, ByRef sourceQZData As QZData,
                                           ByRef EcoValDeltaPct As Double, ByRef bLookup As Boolean) As enuEcoHealthDelta

        Dim EcoHealthResultIn As enuEcoHealthDelta
        Dim dblX(1) As Double
        Dim dblY(1) As Double
        Dim nodeList As System.Xml.XmlNodeList = Nothing
        Dim dblFlowFreq() As Double
        Dim dblEcoVal() As Double

        Dim sngEcoValueRef As Double
        Dim sngEcoValueResult As Double

        CheckSetEFM_RM()
        EcoHealthResultIn = enuEcoHealthDelta.ecoHealthDegrade
        Dim xmlHypoCurve As Xml.XmlElement

        ' TSID is inserted into the XPath without quotes, so the ID attribute is compared as a
        ' number; for example, TSID 7 matches ID="7".
        If Not IsNothing(meltOptions.SelectSingleNode($"HypoCurves/HypoCurve[@ID = {sourceQZData.TSID}]")) Then
            nodeList = meltOptions.SelectNodes($"HypoCurves/HypoCurve[@ID = {sourceQZData.TSID}]/item")
        Else
            nodeList = meltOptions.SelectNodes("HypoCurve/item")
        End If
        ' Count − 1 is the upper bound, so a curve with no items gives empty arrays; the two-point
        ' check below then raises.
        Dim arraySize As Integer = nodeList.Count - 1
        ReDim dblFlowFreq(arraySize)
        ReDim dblEcoVal(arraySize)
        ' Starts at 1 and goes up once per item, so after the loop it equals the item count plus
        ' 1.
        Dim node_counter As Integer = 1

        For Each xmlHypoCurve In nodeList
            ' An item without flowfreq is read on a flow axis; otherwise it is on a frequency
            ' axis. Under lookup, frequencies are scaled by 0.01, so 25 becomes 0.25.
            If Not xmlHypoCurve.HasAttribute("flowfreq") Then
                dblFlowFreq(node_counter - 1) = Double.Parse(xmlHypoCurve.GetAttribute("flow"), getCulture)
            Else
                If Not bLookup Then
                    dblFlowFreq(node_counter - 1) = Double.Parse(xmlHypoCurve.GetAttribute("flowfreq"), getCulture)
                Else
                    dblFlowFreq(node_counter - 1) = Double.Parse(xmlHypoCurve.GetAttribute("flowfreq"), getCulture) * 0.01 ' hard coded placeholder for random flow and time series sensetivity analysis
                End If
            End If

            ' Curve values are parsed with en-US rules; a missing value attribute fails the parse.
            dblEcoVal(node_counter - 1) = Double.Parse(xmlHypoCurve.GetAttribute("value"), getCulture)
            node_counter += 1
        Next

        ' A node_counter of 2 or less means fewer than two curve points, so no segment can be
        ' formed and error 774 is raised.
        If node_counter <= 2 Then Err.Raise(774,,
                                            $"{EFM_RM.GetString("01202")}")

        ' Both numbers must lie between the first and last x values; the curve is taken to be in
        ' ascending x order. For example, with x running from 0 to 30, a result of 35 raises error
        ' 780.
        If (dblFlowFreqResult < dblFlowFreq(dblFlowFreq.GetLowerBound(0))) OrElse
           (dblFlowFreqResult > dblFlowFreq(dblFlowFreq.GetUpperBound(0))) OrElse
           (dblFlowFreqRef < dblFlowFreq(dblFlowFreq.GetLowerBound(0))) OrElse
            (dblFlowFreqRef > dblFlowFreq(dblFlowFreq.GetUpperBound(0))) Then
            Err.Raise(780,,
                      $"{EFM_RM.GetString("01203")}")
            Return EcoHealthResultIn
        End If

        ' Finds the first point whose x is greater than the target, or stops at the last point.
        ' With x = 0, 10, 20, 30 and a target of 15, the loop stops at count 3, so the segment is
        ' 10 to 20. A target of 30 ends at count 4 on the segment 20 to 30. With only two points,
        ' the single segment is used straight away.
        Dim count As Integer = 1
        Do
            count += 1
        Loop Until (dblFlowFreq(count - 1) > dblFlowFreqResult) OrElse (count = node_counter - 1)
        dblX(0) = dblFlowFreq(count - 2)
        dblX(1) = dblFlowFreq(count - 1)
        dblY(0) = dblEcoVal(count - 2)
        dblY(1) = dblEcoVal(count - 1)
        ' InterpIndex gets the bracketing pair of x and y values and the target, and returns the
        ' eco value for the target.
        sngEcoValueResult = InterpIndex(dblX, dblY, dblFlowFreqResult)

        ' The reference is looked up on the same curve with the same search, starting again from
        ' the first segment.
        count = 1
        Do
            count += 1
        Loop Until (dblFlowFreq(count - 1) > dblFlowFreqRef) OrElse (count = node_counter - 1)
        dblX(0) = dblFlowFreq(count - 2)
        dblX(1) = dblFlowFreq(count - 1)
        dblY(0) = dblEcoVal(count - 2)
        dblY(1) = dblEcoVal(count - 1)
        sngEcoValueRef = InterpIndex(dblX, dblY, dblFlowFreqRef)

        ' Same comparison as ComputeEcoHealthIndexFromEcovalue: a higher eco value means
        ' enhancement, and a zero reference eco value gives a delta of 0.
        If sngEcoValueResult > sngEcoValueRef Then
            EcoHealthResultIn = enuEcoHealthDelta.ecoHealthEnhance
        ElseIf sngEcoValueResult < sngEcoValueRef Then
            EcoHealthResultIn = enuEcoHealthDelta.ecoHealthDegrade
        Else
            EcoHealthResultIn = enuEcoHealthDelta.ecoHealthNoChange
        End If
        If sngEcoValueRef = 0 Then
            EcoValDeltaPct = 0.0#
        Else
            EcoValDeltaPct = Math.Abs(100.0# * (sngEcoValueResult - sngEcoValueRef) / sngEcoValueRef)
        End If

        ComputeEcoHealthIndex = EcoHealthResultIn
    End Function


    ''' <summary>
    ''' Rejects unsupported combinations with error 930. For individual or criterion-defined years,
    ''' rate of change cannot use an exceedance at all, and duration or plain queries cannot use a
    ''' frequency exceedance. For the entire record or a range, rate of change needs a frequency
    ''' exceedance and duration needs some exceedance; plain queries are not checked.
    ''' </summary>
    Private Sub IsValidAnalysis()

        CheckSetEFM_RM()
        Select Case mTimeSeriesSpec.SpecType
            ' Per-year spec types: each matching year is reported on its own, so only the
            ' exceedance forms listed below are refused.
            Case TimeSeriesSpec.enuTsSpecType.tsIndividual, TimeSeriesSpec.enuTsSpecType.tsCritDefined

                'By definition, all of the flows of the criteria-defined water years
                'that satisfy the other conditions (seasonal limit, durations, etc.)
                'that were evaluated for this criterion will be returned.  No need
                'to look at averages. If the user selects exceedance, he wants to
                'know which WYs result in an exceedance.  If he averages, what's the
                'point of a criterion-defined WY?  Shouldn't he simply define the
                'same seasonal limit, duration, rate-of-change, etc. as one of the
                'criteria already handled?

                'however, we need to check for rates of change > 1 day

                If mblnStatisticalQueryWanted(1) Then   'rate of change
                    If mTimeSeriesSpec.UseExceedanceFreqPct Then Err.Raise(930,,
                                                                           $"{EFM_RM.GetString("01204")}")
                ElseIf mblnStatisticalQueryWanted(0) Then
                    ' Duration with a duration-based exceedance passes; only the frequency form is
                    ' refused.
                    If mTimeSeriesSpec.UseExceedanceFreqPct Then
                        ' it's possible for an exceedance freq to be specified without Exceedance
                        If mTimeSeriesSpec.ExceedanceIsFrequency Then Err.Raise(930,,
                                                                                $"{EFM_RM.GetString("01205")}")
                    End If
                Else
                    If mTimeSeriesSpec.UseExceedanceFreqPct Then
                        If mTimeSeriesSpec.ExceedanceIsFrequency Then Err.Raise(930,,
                                                                                $"{EFM_RM.GetString("01205")}")
                    End If

                End If

            ' Entire record: a duration or change query needs an exceedance, otherwise the request
            ' has no defined year to answer for.
            Case TimeSeriesSpec.enuTsSpecType.tsEntireRecord

                'If all WYs are looked for, any duration or rate of change must
                'be based on exceedance.  For example, if no WY is specified and
                'the user wants duration, the statement "Give me the longest three
                'consecutive days of flows above 40000 cfs for any WY" makes no sense.
                If mblnStatisticalQueryWanted(1) Then   'rate of change
                    ' Rate of change with an exceedance must use frequency; a duration-based
                    ' exceedance raises 930 with one message, and no exceedance at all raises 930
                    ' with another.
                    If mTimeSeriesSpec.UseExceedanceFreqPct Then
                        'it's possible for an exceedance freq to be specified without Exceedance
                        If Not mTimeSeriesSpec.ExceedanceIsFrequency Then Err.Raise(930,,
                                                                                    $"{EFM_RM.GetString("01206")}")
                    Else
                        Err.Raise(930,,
                                  $"{EFM_RM.GetString("01207")}")
                    End If
                ElseIf mblnStatisticalQueryWanted(0) Then
                    If Not mTimeSeriesSpec.UseExceedanceFreqPct Then Err.Raise(930,,
                                                                               $"{EFM_RM.GetString("01207")}")
                End If

            ' A range of water years follows the same rules as the entire record.
            Case TimeSeriesSpec.enuTsSpecType.tsRange

                'If all WYs are looked for, any duration or rate of change must
                'be based on exceedance.  For example, if no WY is specified and
                'the user wants duration, the statement "Give me the longest three
                'consecutive days of flows above 40000 cfs for any WY" makes no sense.
                If mblnStatisticalQueryWanted(1) Then   'rate of change
                    If mTimeSeriesSpec.UseExceedanceFreqPct Then
                        'it's possible for an exceedance freq to be specified without Exceedance
                        If Not mTimeSeriesSpec.ExceedanceIsFrequency Then Err.Raise(930,,
                                                                                    $"{EFM_RM.GetString("01206")}")
                    Else
                        Err.Raise(930,,
                                  $"{EFM_RM.GetString("01207")}")
                    End If
                ElseIf mblnStatisticalQueryWanted(0) Then
                    If Not mTimeSeriesSpec.UseExceedanceFreqPct Then Err.Raise(930,,
                                                                               $"{EFM_RM.GetString("01207")}")
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Extra rules for a season whose start and end are the same day, applied after
    ''' IsValidAnalysis. Here duration and plain queries with an exceedance must use frequency.
    ''' IsValidAnalysis already refuses the frequency form for individual and criterion-defined
    ''' years, so for those spec types a one-day season cannot use an exceedance with duration or
    ''' plain queries at all.
    ''' </summary>
    Private Sub IsValidOneDayDurationAnalysis()
        CheckSetEFM_RM()

        Select Case mTimeSeriesSpec.SpecType
            Case TimeSeriesSpec.enuTsSpecType.tsIndividual, TimeSeriesSpec.enuTsSpecType.tsCritDefined
                'By definition, all of the data found within the date range
                'specified will be returned.  No need
                'to look at averages. If the user selects exceedance, he wants to
                'know all of the values that occur within that time.
                'If he averages, what's the
                'point of a criterion-defined WY?  Shouldn't he simply define the
                'same seasonal limit, duration, rate-of-change, etc. as one of the
                'criteria already handled?

                'however, we need to check for rates of change > 1 day
                If mblnStatisticalQueryWanted(1) Then   'rate of change
                    'days duration would be irrelevant unless 1 day is
                    'the selected days box,"
                ElseIf mblnStatisticalQueryWanted(0) Then
                    ' Raises 930 when the exceedance is duration-based; a frequency exceedance
                    ' passes this check.
                    If mTimeSeriesSpec.UseExceedanceFreqPct Then
                        If Not mTimeSeriesSpec.ExceedanceIsFrequency Then Err.Raise(930, Nothing,
                                                                                    $"{EFM_RM.GetString("01205")}")
                    End If

                Else
                    If mTimeSeriesSpec.UseExceedanceFreqPct Then
                        If Not mTimeSeriesSpec.ExceedanceIsFrequency Then Err.Raise(930, Nothing,
                                                                                    $"{EFM_RM.GetString("01205")}")
                    End If
                    'Nothing-  Flow and Time Series
                End If

            ' Entire-record and range specs have no one-day restriction.
            Case Else

        End Select

    End Sub


    ''' <summary>
    ''' Builds a new collection holding a clone of each tag, so the result shares no tag objects
    ''' with this criterion.
    ''' </summary>
    Public Function GeoQueryTagsClone() As GeoQueryTags
        GeoQueryTagsClone = Nothing

        GeoQueryTagsClone = New GeoQueryTags
        Dim index As Integer
        ' Item is indexed from 1 to Count here.
        For index = 1 To mGeoQueryTags.Count
            GeoQueryTagsClone.Add(CType(mGeoQueryTags.Item(index).Clone, GeoQueryTag))
        Next
    End Function
    ''' <summary>
    ''' Replaces this criterion's tags with clones of NewTags, reusing the existing collection
    ''' object when there is one, so references already held by callers see the new tags.
    ''' </summary>
    Public Sub GeoQueryTagsUpdate(ByVal NewTags As GeoQueryTags)

        If IsNothing(mGeoQueryTags) Then
            mGeoQueryTags = New GeoQueryTags
        Else
            mGeoQueryTags.Clear()
        End If
        Dim de As DictionaryEntry
        ' Each DictionaryEntry Value is a GeoQueryTag, and each is cloned before it is added.
        For Each de In NewTags
            mGeoQueryTag = de.Value
            mGeoQueryTags.Add(CType(mGeoQueryTag.Clone, GeoQueryTag))
        Next

    End Sub

    ''' <summary>
    ''' Returns the summary saved by the last Evaluate, or Nothing before any evaluation and after
    ''' Initialize.
    ''' </summary>
    Public Function GetSummaryDataDump() As System.Xml.XmlElement
        Return meltDataSetElement
    End Function

    ''' <summary>
    ''' Converts a result into an eco value according to the stored option. UseCurve interpolates
    ''' the hypothesis curve. Degrade negates the value, so that a larger eco value always means
    ''' better; for example, 40 becomes −40. Any other option returns the value unchanged.
    ''' </summary>
    Public Function GetEcoValue(ByVal dblFlowFreqResult As Double, ByRef sourceQZData As QZData, ByRef bLookup As Boolean) As Double

        Dim EcoHealthOptionIn As enuEcoHealthDelta

        ' The EcoHealthOption node must hold integer text, or CInt fails.
        EcoHealthOptionIn = CInt(meltOptions.SelectSingleNode("EcoHealthOption").InnerText)

        If EcoHealthOptionIn = enuEcoHealthDelta.ecoHealthUseCurve Then
            Return ComputeEcoValue(dblFlowFreqResult, sourceQZData, bLookup)
        ElseIf EcoHealthOptionIn = enuEcoHealthDelta.ecoHealthDegrade Then
            Return (dblFlowFreqResult * -1)
        Else
            Return dblFlowFreqResult
        End If

    End Function

    ''' <summary>
    ''' Interpolates one number on the hypothesis curve, picking and reading the curve exactly as
    ''' ComputeEcoHealthIndex does. The error messages add the data set's source name.
    ''' </summary>
    Private Function ComputeEcoValue(ByVal dblFlowFreqResult As Double, ByRef sourceQZData As QZData, ByRef bLookup As Boolean) As Double

        Dim dblEcoValue As Double
        Dim dblX(1) As Double
        Dim dblY(1) As Double
        Dim nodeList As System.Xml.XmlNodeList
        Dim xmlHypoCurve As System.Xml.XmlElement

        CheckSetEFM_RM()

        If Not IsNothing(meltOptions.SelectSingleNode($"HypoCurves/HypoCurve[@ID = {sourceQZData.TSID}]")) Then
            nodeList = meltOptions.SelectNodes($"HypoCurves/HypoCurve[@ID = {sourceQZData.TSID}]/item")
        Else
            nodeList = meltOptions.SelectNodes("HypoCurve/item")
        End If
        Dim arraySize As Integer = nodeList.Count - 1
        Dim dblFlowFreq(arraySize) As Double
        Dim dblEcoVal(arraySize) As Double
        Dim node_counter As Integer = 1

        For Each xmlHypoCurve In nodeList
            If Not xmlHypoCurve.HasAttribute("flowfreq") Then
                dblFlowFreq(node_counter - 1) = Double.Parse(xmlHypoCurve.GetAttribute("flow"), getCulture)
            Else
                If Not bLookup Then
                    dblFlowFreq(node_counter - 1) = Double.Parse(xmlHypoCurve.GetAttribute("flowfreq"), getCulture)
                Else
                    dblFlowFreq(node_counter - 1) = Double.Parse(xmlHypoCurve.GetAttribute("flowfreq"), getCulture) * 0.01 ' hard coded placeholder for random flow and time series sensetivity analysis
                End If


            End If

            dblEcoVal(node_counter - 1) = Double.Parse(xmlHypoCurve.GetAttribute("value"), getCulture)

            node_counter += 1
        Next

        ' Fewer than two points raises error 774 and names the source.
        If node_counter <= 2 Then Err.Raise(774,,
                                            $"{EFM_RM.GetString("01208")} {sourceQZData.SourceName}")

        ' Only the result is checked against the curve's x range here; a value outside it raises
        ' error 780.
        If dblFlowFreqResult < dblFlowFreq(dblFlowFreq.GetLowerBound(0)) OrElse dblFlowFreqResult > dblFlowFreq(dblFlowFreq.GetUpperBound(0)) Then
            dblEcoValue = 0
            Err.Raise(780,,
                      $"{EFM_RM.GetString("01209")} {sourceQZData.SourceName}")
            Return dblEcoValue
        End If

        ' Same bracketing search as ComputeEcoHealthIndex: stop at the first x greater than the
        ' target, or at the last point.
        Dim count As Integer = 1
        Do
            count += 1
        Loop Until (dblFlowFreq(count - 1) > dblFlowFreqResult) OrElse (count = node_counter - 1)
        dblX(0) = dblFlowFreq(count - 2)
        dblX(1) = dblFlowFreq(count - 1)
        dblY(0) = dblEcoVal(count - 2)
        dblY(1) = dblEcoVal(count - 1)
        dblEcoValue = InterpIndex(dblX, dblY, dblFlowFreqResult)

        Return dblEcoValue
    End Function

    ''' <summary>
    ''' Writes eco-value attributes onto the season elements of a result, then calls PostEcoDump.
    ''' When a freqanalysis block exists, each season gets ecovalue, percent, timeshift and days,
    ''' computed from result/val1 (or from the looked-up frequency) and from the reference's season
    ''' with the same wy. Without that block only the summary percent is computed. −901 marks every
    ''' value that could not be found or parsed.
    ''' </summary>
    Public Sub ComputeTSEcoValue(ByRef eltCurrent As System.Xml.XmlElement, ByRef eltReference As System.Xml.XmlElement, ByRef sourceQZData As QZData, ByRef mModelData As ModelData, Optional ByRef Dom2DSSArraysIn As clsDom2Dss = Nothing)

        Dim nodeSeasons As System.Xml.XmlNodeList
        Dim elmResult As System.Xml.XmlElement = Nothing
        Dim elmCurrentSeason As System.Xml.XmlElement
        Dim elmCurrentVal As System.Xml.XmlElement
        Dim elmReferVal As System.Xml.XmlElement
        Dim dblEcoValuein As Double
        Dim dblEcoValue As Double
        Dim dblRefVal As Double
        Dim strWaterYear As String = ""
        Dim dblPercentDeltain As Double
        Dim intDayShiftin As Integer
        Dim dblDaysin As Double
        Dim datEcoVal As DateTime
        Dim datRefVal As DateTime
        Dim blnLookup As Boolean = False


        If Not IsNothing(eltCurrent) AndAlso Not IsNothing(eltCurrent.SelectSingleNode("freqanalysis")) Then
            Dim elmFreqAnalysis As System.Xml.XmlElement = eltCurrent.SelectSingleNode("freqanalysis")
            ' blnLookup becomes True only when the lookup attribute parses as a true Boolean;
            ' otherwise it stays False.
            If elmFreqAnalysis.HasAttribute("lookup") AndAlso Boolean.TryParse(elmFreqAnalysis.GetAttribute("lookup"), blnLookup) Then Boolean.TryParse(elmFreqAnalysis.GetAttribute("lookup"), blnLookup)
            ' GetElementsByTagName matches season elements at any depth below the current element.
            nodeSeasons = eltCurrent.GetElementsByTagName("season")

            For Each elmCurrentSeason In nodeSeasons
                If Not IsNothing(elmCurrentSeason) AndAlso Not IsNothing(elmCurrentSeason.SelectSingleNode("result")) Then
                    ' A season with no result/val1 gets −901 for both the value and the reference.
                    If Not IsNothing(elmCurrentSeason.SelectSingleNode("result/val1")) Then

                        elmCurrentVal = CType(elmCurrentSeason.SelectSingleNode("result/val1"), System.Xml.XmlElement)
                        Dim dblEcoValin As Double
                        ' NumberStyles.Any also accepts thousands separators and currency signs.
                        ' The date is read only when the number parses.
                        If Not Double.TryParse(elmCurrentVal.InnerText, NumberStyles.Any, getCulture, dblEcoValin) Then
                            dblEcoValuein = -901.0#
                        Else
                            dblEcoValuein = dblEcoValin
                            datEcoVal = Date.Parse(elmCurrentVal.GetAttribute("date"), getCulture)
                        End If
                        strWaterYear = elmCurrentSeason.GetAttribute("wy")
                        ' A missing value stays −901; no lookup substitution is attempted.
                        If dblEcoValuein = -901.0# Then
                        ElseIf blnLookup Then
                            ' Under lookup, the season's value is replaced by the freq attribute
                            ' of the freqanalysis/value element with the same wy; with no such
                            ' element, the value becomes −901.
                            If IsNothing(eltCurrent.SelectSingleNode("freqanalysis/value[@wy='" & strWaterYear & "']")) Then
                                dblEcoValuein = -901.0#
                            Else
                                elmCurrentVal = CType(eltCurrent.SelectSingleNode("freqanalysis/value[@wy='" & strWaterYear & "']"), System.Xml.XmlElement)
                                dblEcoValuein = Double.Parse(elmCurrentVal.GetAttribute("freq"), NumberStyles.Any, getCulture)
                            End If
                        End If
                        ' The reference starts as missing and is filled only for non-reference
                        ' data that has a matching reference season.
                        dblRefVal = -901.0#
                        ' A reference data set is never compared with itself, so its percent and
                        ' time shift stay −901.
                        If Not sourceQZData.IsReference Then
                            If Not IsNothing(eltReference) Then
                                ' Reference seasons are matched by the same wy text as the current
                                ' season.
                                If Not IsNothing(eltReference.SelectSingleNode("season[@wy='" & strWaterYear & "']")) Then
                                    elmReferVal = CType(eltReference.SelectSingleNode("season[@wy='" & strWaterYear & "']"), System.Xml.XmlElement)
                                    If Not IsNothing(elmReferVal.SelectSingleNode("result/val1")) Then
                                        elmCurrentVal = CType(elmReferVal.SelectSingleNode("result/val1"), System.Xml.XmlElement)
                                        Dim dblRefValin As Double
                                        If Not Double.TryParse(elmCurrentVal.InnerText, NumberStyles.Number, getCulture, dblRefValin) Then
                                            dblRefVal = -901.0#
                                        Else
                                            dblRefVal = dblRefValin
                                            datRefVal = Date.Parse(elmCurrentVal.GetAttribute("date"), getCulture)
                                        End If
                                        ' The reference goes through the same lookup substitution
                                        ' as the current value.
                                        If dblRefVal = -901.0# Then
                                        ElseIf blnLookup Then

                                            If IsNothing(eltReference.SelectSingleNode("freqanalysis/value[@wy='" & strWaterYear & "']")) Then
                                                dblRefVal = -901.0#
                                            Else
                                                elmCurrentVal = CType(eltReference.SelectSingleNode("freqanalysis/value[@wy='" & strWaterYear & "']"), System.Xml.XmlElement)
                                                dblRefVal = Double.Parse(elmCurrentVal.GetAttribute("freq"), NumberStyles.Any, getCulture)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        dblEcoValuein = -901.0#
                        dblRefVal = -901.0#
                    End If
                Else
                    dblEcoValuein = -901.0#
                    dblRefVal = -901.0#
                End If

                ' Only seasons with a value get an eco value, day of year, percent and time shift.
                If dblEcoValuein <> -901.0# Then

                    dblEcoValue = GetEcoValue(dblEcoValuein, sourceQZData, blnLookup)


                    ' Day of year of the result date, counted from 1 January: 1 January gives 1,
                    ' and 1 March 2021 gives 60.
                    dblDaysin = DateAndTime.DateDiff("d", Date.Parse("1/1/" & datEcoVal.Year, getCulture), datEcoVal, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
                    dblPercentDeltain = -901.0#
                    intDayShiftin = -901
                    ' Percent and time shift need both values; otherwise they stay −901.
                    If dblRefVal <> -901.0# Then
                        Dim dblCurVal As Double = dblEcoValue
                        ' The reference is converted with the same option, so a Degrade option
                        ' negates both values before they are compared.
                        dblRefVal = GetEcoValue(dblRefVal, sourceQZData, blnLookup)
                        ' A zero reference cannot divide, so the percent is the negated current
                        ' eco value; for example, current 5 gives −5.
                        If dblRefVal = 0.0# Then
                            dblPercentDeltain = dblCurVal * -1.0#
                        Else
                            ' Signed change relative to the size of the reference. Dividing by the
                            ' absolute value keeps the sign meaningful when Degrade made values
                            ' negative: current −8 against reference −10 gives +20, an
                            ' improvement. Current 12 against 10 also gives +20.
                            dblPercentDeltain = (dblCurVal - dblRefVal) / Math.Abs(dblRefVal) * 100.0#
                        End If
                        ' Days from the reference date to the current date; positive when the
                        ' current result falls later in the year.
                        intDayShiftin = CInt(DateAndTime.DateDiff("d", datRefVal, datEcoVal, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                    End If
                Else
                    ' −901 is written to all four attributes so that PostEcoDump and later readers
                    ' skip the season.
                    dblEcoValue = -901.0#
                    dblPercentDeltain = -901.0#
                    intDayShiftin = -901
                    dblDaysin = -901.0#
                End If
                ' Attributes are written with en-US formatting, so PostEcoDump can parse them back
                ' with the same culture.
                elmCurrentSeason.SetAttribute("ecovalue", dblEcoValue.ToString(getCulture))
                elmCurrentSeason.SetAttribute("percent", dblPercentDeltain.ToString(getCulture))
                elmCurrentSeason.SetAttribute("timeshift", intDayShiftin.ToString(getCulture))
                elmCurrentSeason.SetAttribute("days", dblDaysin.ToString(getCulture))

            Next    'season
        Else
            ' Summary mode: both elements already carry an ecovalue attribute on their result
            ' child, so only the percent is derived.
            dblEcoValuein = -901.0#
            dblPercentDeltain = -901.0#
            dblRefVal = -901.0#
            ' The reference is read only for non-reference data; an ecovalue that does not parse
            ' stays −901.
            If Not sourceQZData.IsReference Then
                If Not IsNothing(eltReference) Then
                    If Not IsNothing(eltReference.SelectSingleNode("result")) Then
                        elmResult = CType(eltReference.SelectSingleNode("result"), System.Xml.XmlElement)
                        Dim dblRefValin As Double
                        If Double.TryParse(elmResult.GetAttribute("ecovalue"), NumberStyles.Number, getCulture, dblRefValin) Then
                            dblRefVal = dblRefValin
                        End If
                    End If
                End If
            End If
            If Not IsNothing(eltCurrent) Then
                If Not IsNothing(eltCurrent.SelectSingleNode("result")) Then
                    elmResult = CType(eltCurrent.SelectSingleNode("result"), System.Xml.XmlElement)
                    Dim dblEcoValuein1 As Double
                    If Double.TryParse(elmResult.GetAttribute("ecovalue"), NumberStyles.Number, getCulture, dblEcoValuein1) Then
                        dblEcoValuein = dblEcoValuein1
                    End If

                End If
            End If
            ' Percent = (current − reference) / |reference| × 100, only when both values exist;
            ' for example, 9 against 12 gives −25.
            If dblEcoValuein <> -901.0# Then
                If dblRefVal <> -901.0# Then
                    dblPercentDeltain = (dblEcoValuein - dblRefVal) / Math.Abs(dblRefVal) * 100.0#
                End If
            End If
            If Not IsNothing(elmResult) Then elmResult.SetAttribute("percent", dblPercentDeltain.ToString(getCulture))

        End If
        ' Runs in both modes, so the DSS records are always refreshed after the attributes are
        ' updated.
        PostEcoDump(eltCurrent, sourceQZData, mModelData, Dom2DSSArraysIn)


    End Sub

    ''' <summary>
    ''' Writes the eco-value attributes from ComputeTSEcoValue into Arrays.dss under the working
    ''' folder. It opens the file, purges eight record kinds for this data set and criterion, then
    ''' writes per-season time series of eco value, day of year, percent and time shift, followed by
    ''' frequency curves of each. In summary mode it writes only the summary eco value and percent.
    ''' </summary>
    Private Sub PostEcoDump(ByRef eltCurrent As System.Xml.XmlElement, ByRef sourceQZData As QZData, ByRef mModelData As ModelData, Optional ByRef Dom2DSSin As clsDom2Dss = Nothing)

        CheckSetEFM_RM()

        ' Only its date separator is used, to build the M/d/yyyy pattern that reads result dates.
        Dim curUICulture As CultureInfo = CultureInfo.CurrentUICulture
        Dim nodeSeasons As System.Xml.XmlNodeList
        Dim nodeValues As System.Xml.XmlNodeList
        Dim elmCurrentCrit As System.Xml.XmlElement
        Dim elmSummary As System.Xml.XmlElement
        Dim elmResult As System.Xml.XmlElement = Nothing
        Dim intResponse As System.Windows.Forms.DialogResult
        Dim typDSSinfo As clsDom2Dss.typPathname = clsDom2Dss.typPathname.CreateInstance()
        Dim strPBaseEcoValue As String = ""
        Dim Adate As Date
        Dim dblOutFreq() As Double = New Double() {}
        Dim dblEcoValue() As Double = New Double() {}
        Dim dblPlotPosn() As Double = New Double() {}
        Dim dblDays() As Double = New Double() {}
        Dim intPP() As Integer = Nothing
        Dim intAllocate As Integer
        Dim intLoc As Integer
        Dim strUnits As String
        Dim strType As String
        Dim strChrLabels As String
        Dim strParamLabel As String
        Dim intOption As Integer
        Dim intYr1 As Integer
        Dim intNbrLabels As Integer
        Dim strLabels() As String = New String(1) {}
        Dim intStartYear As Integer
        Dim intEndYear As Integer

        ' Arrays folder under the working folder, created when missing, so that opening the file
        ' does not fail on a missing directory.
        Dim curSourceEcoDir As String = mModelData.WorkingFolder & Path.DirectorySeparatorChar & "Arrays"
        If Not Directory.Exists(curSourceEcoDir) Then
            Directory.CreateDirectory(curSourceEcoDir)
        End If

        ' Three-character buffer that ZINQIR fills with the file's status text.
        Dim strFileStatus As FixedLengthString = New FixedLengthString(3)
        Dim Iflags As Integer
        Dim HecDssFile As HecDssFile = New HecDssFile
        Dim fileAlreadyIsOpen As Boolean = False

        CheckSetEFM_RM()
        Dim irca As Integer

        ' Without a caller-supplied clsDom2Dss, a new one is created, the file is opened and its
        ' catalog filled. Because the parameter is ByRef, a caller that passed a variable holding
        ' Nothing gets this object back.
        If IsNothing(Dom2DSSin) Then
            Dom2DSSin = New clsDom2Dss
            Dom2DSSin.HecDssFile = New HecDssFile
            Dom2DSSin.WorkingFolder = mModelData.WorkingFolder
            Dom2DSSin.OutputSelections = mOutputSelections
            irca = Dom2DSSin.HecDssFile.ZOPEN(curSourceEcoDir & "\Arrays.dss")
            Dom2DSSin.FillDSSCatRS(curSourceEcoDir & "\Arrays.dss")
        Else
            ' A supplied clsDom2Dss is reused, but its output selections and working folder are
            ' replaced by this criterion's.
            Dom2DSSin.OutputSelections = mOutputSelections
            Dom2DSSin.WorkingFolder = mModelData.WorkingFolder

        End If

        ' Guarantees there is a HecDssFile to open before the retry loop.
        If IsNothing(Dom2DSSin.HecDssFile) Then Dom2DSSin.HecDssFile = New HecDssFile
        HecDssFile = Dom2DSSin.HecDssFile
        ' Using disposes this HecDssFile, which is the same object Dom2DSSin holds, when the
        ' method ends, including the early exit on Abort.
        Using HecDssFile
            'open the file for read and write
            Do

                ' When the first entry of Ifltab() is not 6, the file is opened again; otherwise
                ' the open is taken as already done.
                If HecDssFile.Ifltab()(0) <> 6 Then
                    irca = HecDssFile.ZOPEN(curSourceEcoDir & "\Arrays.dss")
                    strFileStatus.Value = "OFF"
                Else
                    irca = 0
                End If

                ' ZINQIR is asked for its READ setting into the status buffer; anything other than
                ' "OFF" counts as a failed open.
                HecDssFile.ZINQIR("READ", strFileStatus.Value, Iflags)
                If strFileStatus.Value <> "OFF" Then irca = -1

                ' On failure the user chooses: Abort leaves the method without writing, while
                ' Retry and Ignore both go around the loop again, because only a successful check
                ' ends it.
                If irca <> 0 Then
                    intResponse = System.Windows.Forms.MessageBox.Show($"{EFM_RM.GetString("01210")}.", $"{EFM_RM.GetString("01211")}", System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore)

                    If (intResponse = System.Windows.Forms.DialogResult.Abort) Then
                        Exit Sub
                    ElseIf intResponse = System.Windows.Forms.DialogResult.Retry Then
                        fileAlreadyIsOpen = False
                    End If
                Else
                    fileAlreadyIsOpen = True
                End If
            Loop Until fileAlreadyIsOpen = True

            ' The identifier is trimmed, cut to 64 characters and trimmed again on the right, so a
            ' 70-character name keeps its first 64 characters without trailing spaces. Unlike the
            ' summation methods, this method does not upper-case it.
            typDSSinfo.a = sourceQZData.TSIdentifier.Trim
            If typDSSinfo.a.Length > 64 Then
                typDSSinfo.a = typDSSinfo.a.Substring(0, Math.Min(64, typDSSinfo.a.Length))
                typDSSinfo.a = typDSSinfo.a.TrimEnd
            End If
            ' The criterion name goes into the b field with the same 64-character limit.
            typDSSinfo.b = mstrCriterionName.Trim

            If typDSSinfo.b.Length > 64 Then
                typDSSinfo.b = typDSSinfo.b.Substring(0, Math.Min(64, typDSSinfo.b.Length))
                typDSSinfo.b = typDSSinfo.b.TrimEnd
            End If

            ' Each purge sets the c, e and f fields and passes the same fixed date as both date
            ' arguments; the d field is left as CreateInstance made it.
            typDSSinfo.c = "ECOVALUE"
            typDSSinfo.e = "1DAY"
            typDSSinfo.f = "E - ECOVALUE"
            Dom2DSSin.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)
            '' Purge D parts
            typDSSinfo.c = "DATE"
            typDSSinfo.e = "1DAY"
            typDSSinfo.f = "E - DATE"

            Dom2DSSin.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)


            typDSSinfo.c = "ECOVALUE SHIFT"
            typDSSinfo.e = "1DAY"
            typDSSinfo.f = "E - ECOVALUE SHIFT"
            Dom2DSSin.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)


            typDSSinfo.c = "DATE SHIFT"
            typDSSinfo.e = "1DAY"
            typDSSinfo.f = "E - DATE SHIFT"
            Dom2DSSin.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            ' Frequency records use an empty e field, matching the paired-data records written
            ' later.
            typDSSinfo.c = "FREQ-ECOVALUE"
            typDSSinfo.e = ""
            typDSSinfo.f = "EX - ECOVALUE"
            Dom2DSSin.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            ' Purge D parts
            typDSSinfo.c = "FREQ-DATE"
            typDSSinfo.e = ""
            typDSSinfo.f = "EX - DATE"
            Dom2DSSin.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)


            typDSSinfo.c = "FREQ-ECOVALUE SHIFT"
            typDSSinfo.e = ""
            typDSSinfo.f = "EX - ECOVALUE SHIFT"
            Dom2DSSin.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)


            typDSSinfo.c = "FREQ-DATE SHIFT"
            typDSSinfo.e = ""
            typDSSinfo.f = "EX - DATE SHIFT"
            Dom2DSSin.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            ' One-element arrays, because ZSRTS stores an array; each season writes one value at
            ' its own date.
            Dim dblResults() As Double = New Double() {0.0#}
            Dim dblResults2() As Double = New Double() {0.0#}

            strPBaseEcoValue = ""

            nodeSeasons = Nothing
            If Not IsNothing(eltCurrent) Then
                nodeSeasons = eltCurrent.GetElementsByTagName("season")
            End If

            ' With a freqanalysis block, every season writes its own records; otherwise only the
            ' summary values below are written.
            If Not IsNothing(eltCurrent) AndAlso Not IsNothing(eltCurrent.SelectSingleNode("freqanalysis")) Then


                For Each elmCurrentYear As System.Xml.XmlElement In nodeSeasons
                    elmCurrentCrit = elmCurrentYear
                    If Not IsNothing(elmCurrentCrit) AndAlso Not IsNothing(elmCurrentCrit.SelectSingleNode("result")) Then

                        If Not IsNothing(elmCurrentCrit.SelectSingleNode("result/val1")) Then
                            elmResult = CType(elmCurrentCrit.SelectSingleNode("result/val1"), System.Xml.XmlElement)
                        End If

                        ' Reset to −901 so that a season whose ecovalue does not parse writes −901
                        ' instead of the previous season's value.
                        dblResults(0) = -901.0#
                        dblResults2(0) = -901.0#
                        Dim dblEcoValue0 As Double
                        ' Dates are read as M/d/yyyy with the current UI culture's separator, so
                        ' "3/15/2020" works where the separator is "/". A date that does not parse
                        ' leaves Adate at DateTime.MinValue.
                        System.DateTime.TryParseExact(elmResult.GetAttribute("date"), $"M{curUICulture.DateTimeFormat.DateSeparator}d{curUICulture.DateTimeFormat.DateSeparator}yyyy", getCulture, DateTimeStyles.None, Adate)
                        ' Every stored date is shifted one day later, so 3/15/2020 is written at
                        ' 3/16/2020; the summation methods apply the same shift.
                        Adate = Adate.AddDays(1.0#)
                        If Double.TryParse(elmCurrentCrit.GetAttribute("ecovalue"), NumberStyles.Number, getCulture, dblEcoValue0) Then

                            dblResults(0) = dblEcoValue0
                            ' The days attribute must be integer text; Integer.Parse throws on a
                            ' fractional value.
                            dblResults2(0) = Integer.Parse(elmCurrentCrit.GetAttribute("days"), NumberStyles.Integer, getCulture)
                        End If


                        ' Eco values are written when output selection is off entirely, or when
                        ' the OtherEcovalues selection is enabled.
                        If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherEcovalues).Enabled Then
                            typDSSinfo.c = "ECOVALUE"
                            typDSSinfo.e = "1DAY"
                            typDSSinfo.f = "E - ECOVALUE"
                            strPBaseEcoValue = "ECOVALUE"

                            HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), Adate, Array.ConvertAll(dblResults, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irca)
                        End If

                        ' Day-of-year values follow the OtherDates selection instead.
                        If mOutputSelections.Enabled = False OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherDates).Enabled Then
                            typDSSinfo.c = "DATE"
                            typDSSinfo.e = "1DAY"
                            typDSSinfo.f = "E - DATE"
                            strPBaseEcoValue = "DAYS"
                            HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), Adate, Array.ConvertAll(dblResults2, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irca)

                        End If

                        ' Percent and time-shift series exist only for non-reference data and are
                        ' skipped for seasons marked −901.
                        If Not sourceQZData.IsReference Then
                            If Not IsNothing(elmCurrentCrit.SelectSingleNode("result/val1")) Then
                                elmResult = CType(elmCurrentCrit.SelectSingleNode("result/val1"), System.Xml.XmlElement)
                            End If
                            dblResults(0) = -901.0#
                            Dim dblPercent As Double
                            If Double.TryParse(elmCurrentCrit.GetAttribute("percent"), NumberStyles.Number, getCulture, dblPercent) Then
                                dblResults(0) = dblPercent
                            End If
                            System.DateTime.TryParseExact(elmResult.GetAttribute("date"), $"M{curUICulture.DateTimeFormat.DateSeparator}d{curUICulture.DateTimeFormat.DateSeparator}yyyy", getCulture, DateTimeStyles.None, Adate)
                            Adate = Adate.AddDays(1.0#)
                            If dblResults(0) <> -901.0# Then
                                typDSSinfo.c = "ECOVALUE SHIFT"
                                typDSSinfo.e = "1DAY"
                                typDSSinfo.f = "E - ECOVALUE SHIFT"
                                strPBaseEcoValue = "PERCENT"

                                If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherEcovalues).Enabled Then
                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), Adate, Array.ConvertAll(dblResults, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irca)
                                End If
                            End If


                            If Not IsNothing(elmCurrentCrit.SelectSingleNode("result/val1")) Then
                                elmResult = CType(elmCurrentCrit.SelectSingleNode("result/val1"), System.Xml.XmlElement)
                            End If
                            dblResults(0) = -901.0#
                            Dim dblTimeShift As Double
                            If Double.TryParse(elmCurrentCrit.GetAttribute("timeshift"), NumberStyles.Number, getCulture, dblTimeShift) Then
                                dblResults(0) = dblTimeShift
                            End If
                            System.DateTime.TryParseExact(elmResult.GetAttribute("date"), $"M{curUICulture.DateTimeFormat.DateSeparator}d{curUICulture.DateTimeFormat.DateSeparator}yyyy", getCulture, DateTimeStyles.None, Adate)
                            Adate = Adate.AddDays(1.0#)
                            If dblResults(0) <> -901.0# Then
                                typDSSinfo.c = "DATE SHIFT"
                                typDSSinfo.e = "1DAY"
                                typDSSinfo.f = "E - DATE SHIFT"
                                strPBaseEcoValue = "DAYS"

                                If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherDates).Enabled Then
                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), Adate, Array.ConvertAll(dblResults, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irca)
                                End If

                            End If

                        End If
                    End If

                Next        'elmCurrentCrit

                ' Second pass: collects every season that has an eco value and its day of year, to
                ' build frequency curves. The first and last years seen become the d field, as
                ' "start-end".
                elmCurrentCrit = Nothing
                intAllocate = 0
                typDSSinfo.c = "FREQ-ECOVALUE"
                typDSSinfo.e = ""
                typDSSinfo.f = "EX - ECOVALUE"

                Dim dblEcoValueIn As Double
                nodeSeasons = eltCurrent.GetElementsByTagName("season")
                For Each elmCurrentYear As System.Xml.XmlElement In nodeSeasons
                    elmCurrentCrit = elmCurrentYear
                    If Not IsNothing(elmCurrentCrit.SelectSingleNode("result")) AndAlso Not IsNothing(elmCurrentCrit.SelectSingleNode("result").SelectSingleNode("val1")) Then

                        elmResult = CType(elmCurrentCrit.SelectSingleNode("result").SelectSingleNode("val1"), System.Xml.XmlElement)

                        If Double.TryParse(elmCurrentCrit.GetAttribute("ecovalue"), NumberStyles.Number, getCulture, dblEcoValueIn) Then

                            If Not dblEcoValueIn = -901.0# Then
                                System.DateTime.TryParseExact(elmResult.GetAttribute("date"), $"M{curUICulture.DateTimeFormat.DateSeparator}d{curUICulture.DateTimeFormat.DateSeparator}yyyy", getCulture, DateTimeStyles.None, Adate)
                                Adate = Adate.AddDays(1.0#)
                                intAllocate = intAllocate + 1
                                If intAllocate = 1 Then
                                    intStartYear = Adate.Year
                                    intEndYear = intStartYear
                                Else
                                    intEndYear = Adate.Year
                                End If

                                ' The arrays grow by one element per kept season.
                                ReDim Preserve dblEcoValue(intAllocate - 1)
                                ReDim Preserve dblDays(intAllocate - 1)
                                dblEcoValue(intAllocate - 1) = dblEcoValueIn
                                dblDays(intAllocate - 1) = Double.Parse(elmCurrentCrit.GetAttribute("days"), NumberStyles.Any, getCulture)
                            End If
                        End If
                    End If
                Next            'elmCurrentCrit
                elmCurrentCrit = Nothing

                ' No curves are written when no season has an eco value.
                If intAllocate > 0 Then
                    intLoc = intAllocate
                    ReDim dblPlotPosn(intLoc - 1)
                    If IsNothing(intPP) Then intPP = New Integer() {}

                    ' ComputeEcovaluePP fills dblPlotPosn and intPP, and intPP entries are then
                    ' used as 1-based indexes into the value and position arrays.
                    sourceQZData.ComputeEcovaluePP(dblEcoValue, dblPlotPosn, intPP, intLoc)

                    ' The paired array is 2 × n long: plotting positions in the first half and
                    ' values in the second.
                    ReDim dblOutFreq(intLoc * 2 - 1)

                    For intAllocate = intLoc To 1 Step -1
                        ' Walks intPP from its last entry to its first. With n = 3, positions go
                        ' to slots 0, 1 and 2 from intPP(2), intPP(1) and intPP(0), and the
                        ' matching values go to slots 3, 4 and 5.
                        dblOutFreq(intLoc - intAllocate) = dblPlotPosn(intPP(intAllocate - 1) - 1)
                        dblOutFreq(2 * intLoc - intAllocate) = dblEcoValue(intPP(intAllocate - 1) - 1)
                    Next    'intAllocate

                    ' One curve with unit labels, passed to ZSPD with EXCEED_FREQ as the curve
                    ' label.
                    strUnits = "UNT"
                    strType = " "
                    strChrLabels = "UNT"
                    strParamLabel = "ECOVALUE"
                    intOption = 1
                    intYr1 = 0 'Exposure start date compatibility
                    intNbrLabels = 1 'Exposure start date compatibility
                    strLabels(0) = ""
                    strLabels(1) = "EXCEED_FREQ"

                    ' For example, seasons dated 2001 through 2010 give "2001-2010".
                    typDSSinfo.d = CStr(intStartYear) & "-" & CStr(intEndYear)
                    If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherEcovalues).Enabled Then
                        HecDssFile.ZSPD(HecDssFile.FormPathname(typDSSinfo), intLoc, intNbrLabels, intOption, strType, strUnits, strParamLabel, strChrLabels, Array.ConvertAll(dblOutFreq, AddressOf SingleConverter), strLabels, intYr1, irca)
                    End If

                    ' The day-of-year curve reuses the plotting-position and index arrays, which
                    ' are refilled for dblDays.
                    sourceQZData.ComputeEcovaluePP(dblDays, dblPlotPosn, intPP, intLoc)

                    For intAllocate = intLoc To 1 Step -1
                        dblOutFreq(intLoc - intAllocate) = dblPlotPosn(intPP(intAllocate - 1) - 1)
                        dblOutFreq(2 * intLoc - intAllocate) = dblDays(intPP(intAllocate - 1) - 1)
                    Next    'intAllocate

                    typDSSinfo.c = "FREQ-DATE"
                    typDSSinfo.e = ""
                    typDSSinfo.f = "EX - DATE"

                    strUnits = "UNT"
                    strType = " "
                    strChrLabels = "UNT"
                    strParamLabel = "DAYS"
                    intOption = 1
                    intYr1 = 0 'Exposure start date compatibility
                    intNbrLabels = 1 'Exposure start date compatibility
                    strLabels(1) = "EXCEED_FREQ"

                    typDSSinfo.d = CStr(intStartYear) & "-" & CStr(intEndYear)

                    If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherDates).Enabled Then
                        HecDssFile.ZSPD(HecDssFile.FormPathname(typDSSinfo), intLoc, intNbrLabels, intOption, strType, strUnits, strParamLabel, strChrLabels, Array.ConvertAll(dblOutFreq, AddressOf SingleConverter), strLabels, intYr1, irca)
                    End If

                    ' Non-reference data also gets percent and time-shift curves; dblEcoValue is
                    ' reused to collect those values.
                    If Not sourceQZData.IsReference Then
                        intAllocate = 0
                        typDSSinfo.c = "FREQ-ECOVALUE SHIFT"
                        typDSSinfo.f = "EX - ECOVALUE SHIFT"
                        strParamLabel = "PERCENT"

                        Dim dblPercent As Double
                        nodeSeasons = eltCurrent.GetElementsByTagName("season")
                        For Each elmCurrentYear As System.Xml.XmlElement In nodeSeasons
                            elmCurrentCrit = elmCurrentYear

                            If Not IsNothing(elmCurrentCrit) AndAlso Not IsNothing(elmCurrentCrit.SelectSingleNode("result/val1")) Then
                                elmResult = CType(elmCurrentCrit.SelectSingleNode("result/val1"), System.Xml.XmlElement)
                                If Double.TryParse(elmCurrentCrit.GetAttribute("percent"), NumberStyles.Number, getCulture, dblPercent) Then
                                    If Not dblPercent = -901.0# Then
                                        System.DateTime.TryParseExact(elmResult.GetAttribute("date"), $"M{curUICulture.DateTimeFormat.DateSeparator}d{curUICulture.DateTimeFormat.DateSeparator}yyyy", getCulture, DateTimeStyles.None, Adate)
                                        Adate = Adate.AddDays(1.0#)
                                        intAllocate = intAllocate + 1
                                        If intAllocate = 1 Then
                                            intStartYear = Adate.Year
                                            intEndYear = intStartYear
                                        Else
                                            intEndYear = Adate.Year
                                        End If

                                        ReDim Preserve dblEcoValue(intAllocate - 1)
                                        dblEcoValue(intAllocate - 1) = dblPercent
                                    End If
                                End If
                            End If
                        Next            'elmCurrentCrit
                        elmCurrentCrit = Nothing

                        ' The year span is taken from the seasons that had a percent value.
                        typDSSinfo.d = CStr(intStartYear) & "-" & CStr(intEndYear)
                        intLoc = intAllocate
                        If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherEcovalues).Enabled Then
                            If intLoc > 0 Then

                                sourceQZData.ComputeEcovaluePP(dblEcoValue, dblPlotPosn, intPP, intLoc)

                                For intAllocate = intLoc To 1 Step -1
                                    dblOutFreq(intLoc - intAllocate) = dblPlotPosn(intPP(intAllocate - 1) - 1)
                                    dblOutFreq(2 * intLoc - intAllocate) = dblEcoValue(intPP(intAllocate - 1) - 1)
                                Next    'intAllocate
                                HecDssFile.ZSPD(HecDssFile.FormPathname(typDSSinfo), intLoc, intNbrLabels, intOption, strType, strUnits, strParamLabel, strChrLabels, Array.ConvertAll(dblOutFreq, AddressOf SingleConverter), strLabels, intYr1, irca)

                            End If
                        End If


                        ' The time-shift curve is collected and written the same way as the
                        ' percent curve, gated by the OtherDates selection.
                        intAllocate = 0
                        strParamLabel = "DAYS"
                        typDSSinfo.c = "FREQ-DATE SHIFT"
                        typDSSinfo.e = ""
                        typDSSinfo.f = "EX - DATE SHIFT"

                        Dim dblTimeShift As Double
                        nodeSeasons = eltCurrent.GetElementsByTagName("season")
                        For Each elmCurrentYear As System.Xml.XmlElement In nodeSeasons
                            elmCurrentCrit = elmCurrentYear

                            If Not IsNothing(elmCurrentCrit) AndAlso Not IsNothing(elmCurrentCrit.SelectSingleNode("result/val1")) Then
                                elmResult = CType(elmCurrentCrit.SelectSingleNode("result/val1"), System.Xml.XmlElement)
                                If Double.TryParse(elmCurrentCrit.GetAttribute("timeshift"), NumberStyles.Number, getCulture, dblTimeShift) Then

                                    If Not dblTimeShift = -901.0# Then

                                        System.DateTime.TryParseExact(elmResult.GetAttribute("date"), $"M{curUICulture.DateTimeFormat.DateSeparator}d{curUICulture.DateTimeFormat.DateSeparator}yyyy", getCulture, DateTimeStyles.None, Adate)
                                        Adate = Adate.AddDays(1.0#)

                                        intAllocate = intAllocate + 1

                                        If intAllocate = 1 Then
                                            intStartYear = Adate.Year
                                            intEndYear = intStartYear
                                        Else
                                            intEndYear = Adate.Year
                                        End If

                                        ReDim Preserve dblEcoValue(intAllocate - 1)
                                        dblEcoValue(intAllocate - 1) = dblTimeShift
                                    End If
                                End If
                            End If



                        Next            'elmCurrentCrit
                        elmCurrentCrit = Nothing
                        intLoc = intAllocate

                        If intLoc > 0 Then
                            typDSSinfo.d = CStr(intStartYear) & "-" & CStr(intEndYear)

                            sourceQZData.ComputeEcovaluePP(dblEcoValue, dblPlotPosn, intPP, intLoc)

                            For intAllocate = intLoc To 1 Step -1
                                dblOutFreq(intLoc - intAllocate) = dblPlotPosn(intPP(intAllocate - 1) - 1)
                                dblOutFreq(2 * intLoc - intAllocate) = dblEcoValue(intPP(intAllocate - 1) - 1)
                            Next    'intAllocate

                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherDates).Enabled Then
                                HecDssFile.ZSPD(HecDssFile.FormPathname(typDSSinfo), intLoc, intNbrLabels, intOption, strType, strUnits, strParamLabel, strChrLabels, Array.ConvertAll(dblOutFreq, AddressOf SingleConverter), strLabels, intYr1, irca)
                            End If
                        End If

                    End If
                End If
            Else
                'no freq analysis block. If this is a summary node, there are two
                'values - result (the summary value) and percent.
                'If this is the reference, only do result; if not, do result and percent.

                If Not IsNothing(eltCurrent) Then

                    ' Summary mode: writes one eco value and, for non-reference data, one percent,
                    ' both dated by the first value element of the first season.
                    dblResults(0) = -901.0#

                    elmSummary = CType(eltCurrent.SelectSingleNode("result"), System.Xml.XmlElement)
                    Dim dblEcoValue0 As Double
                    If Not IsNothing(elmSummary) AndAlso Double.TryParse(elmSummary.GetAttribute("ecovalue"), NumberStyles.Number, getCulture, dblEcoValue0) Then dblResults(0) = dblEcoValue0

                    ' Needs at least one season element holding a value element with a date
                    ' attribute.
                    elmCurrentCrit = CType(nodeSeasons.Item(0), System.Xml.XmlElement)
                    nodeValues = elmCurrentCrit.GetElementsByTagName("value")
                    elmResult = CType(nodeValues.Item(0), System.Xml.XmlElement)
                    System.DateTime.TryParseExact(elmResult.GetAttribute("date"), $"M{curUICulture.DateTimeFormat.DateSeparator}d{curUICulture.DateTimeFormat.DateSeparator}yyyy", getCulture, DateTimeStyles.None, Adate)
                    Adate = Adate.AddDays(1.0#)

                    typDSSinfo.c = "ECOVALUE"
                    typDSSinfo.e = "1DAY"
                    typDSSinfo.f = "E - ECOVALUE"
                    strPBaseEcoValue = "ECOVALUE"


                    If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherEcovalues).Enabled Then
                        ' A missing summary eco value (−901) is not written.
                        If Not dblResults(0) = -901.0# Then

                            HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), Adate, Array.ConvertAll(dblResults, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irca)
                        End If
                    End If


                    If Not sourceQZData.IsReference Then
                        If Not IsNothing(eltCurrent.SelectSingleNode("result")) Then
                            elmResult = CType(eltCurrent.SelectSingleNode("result"), System.Xml.XmlElement)
                        End If
                        dblResults(0) = -901.0#

                        Dim dblPercent0 As Double
                        ' The percent comes from the result element's percent attribute, as set by
                        ' ComputeTSEcoValue.
                        If Double.TryParse(elmResult.GetAttribute("percent"), NumberStyles.Number, getCulture, dblPercent0) Then dblResults(0) = dblPercent0
                        If Not dblResults(0) = -901.0# Then
                            typDSSinfo.c = "ECOVALUE SHIFT"
                            typDSSinfo.e = "1DAY"
                            typDSSinfo.f = "E - ECOVALUE SHIFT"
                            strPBaseEcoValue = "PERCENT"

                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherEcovalues).Enabled Then
                                HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), Adate, Array.ConvertAll(dblResults, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irca)
                            End If

                        End If
                    End If
                End If


            End If

        End Using
    End Sub

    ''' <summary>
    ''' Collects this criterion's per-season values, keyed by water year and then by date, from the
    ''' element named by the current analysis code; each value has already been converted to an eco
    ''' value. When the data set uses a paired-data multiplier, each value that is not missing is
    ''' multiplied by it.
    ''' </summary>
    Public Function GetSummationSeasonalSeries(ByRef eltCurrent As System.Xml.XmlElement, ByRef eltReference As System.Xml.XmlElement, ByRef sourceQZData As QZData, ByRef mModelData As ModelData) As SortedDictionary(Of Integer, SortedDictionary(Of Date, Double))
        ' Depends on mstrAnalysisCode from the last Evaluate.
        Dim ValueName As String = GetValueNameFromAnalysisCode(mstrAnalysisCode)

        Dim dictSeasons As SortedDictionary(Of Integer, SortedDictionary(Of Date, Double)) = Nothing


        Dim np As HDF5Import = sourceQZData.HDF5ImportObj
        Dim dictMissingVal As IDictionary = Nothing
        With np
            If Not IsNothing(np) Then
                ' Missing-data identifiers are gathered only when the import says to use them and
                ' the list is not empty; each identifier maps to itself.
                If .InputTimeSeriesValues.UseMissingDataIdentifiers AndAlso .InputTimeSeriesValues.MissingDataIdentifiers.Count > 0 Then
                    dictMissingVal = .InputTimeSeriesValues.MissingDataIdentifiers.ToDictionary(Function(p) p, Function(p) p)
                End If
            End If

        End With


        ' An analysis code without a value name (every "QP*" code) gives Nothing, so the summation
        ' methods write nothing.
        If ValueName <> "" Then dictSeasons = GetAllSeasonValuesByName(eltCurrent, sourceQZData, ValueName)


        If Not IsNothing(dictSeasons) Then

            Dim curKeys As List(Of Integer) = dictSeasons.Keys.ToList

            ' −901 as the multiplier means no paired value applies, so the values are left as they
            ' are.
            If sourceQZData.IsUsePairedDataSet AndAlso sourceQZData.ValuePairedDataSet <> -901 Then

                For Each WYKey As Integer In curKeys
                    Dim curDateKeys As List(Of Date) = dictSeasons(WYKey).Keys.ToList
                    For Each curDate As DateTime In curDateKeys
                        Dim ValueMultiply As Double = sourceQZData.ValuePairedDataSet
                        Dim ValueCheck As Double = dictSeasons(WYKey)(curDate)
                        ' Both numbers pass through CheckSetMissingValue with the identifier
                        ' dictionary before the −901 test.
                        If Not IsNothing(dictMissingVal) Then
                            ValueMultiply = ModHDF5.CheckSetMissingValue(ValueMultiply, dictMissingVal)
                            ValueCheck = ModHDF5.CheckSetMissingValue(ValueCheck, dictMissingVal)
                        End If

                        If ValueMultiply <> -901 AndAlso ValueCheck <> -901 Then
                            ' For example, a value of 3.5 with a multiplier of 2 becomes 7; −901
                            ' entries stay as they are.
                            dictSeasons(WYKey)(curDate) = dictSeasons(WYKey)(curDate) * sourceQZData.ValuePairedDataSet
                        End If

                    Next
                Next
            End If
        End If

        GetSummationSeasonalSeries = dictSeasons

    End Function

    ''' <summary>
    ''' Removes this data set's summation records from Arrays.dss. It returns at once when the file
    ''' does not exist, and otherwise opens it with the same retry dialog, purges the summation and
    ''' shift records, and closes the file.
    ''' </summary>
    Public Sub DeleteSummations(ByRef eltReference As System.Xml.XmlElement, ByRef sourceQZData As QZData, ByRef mModelData As ModelData, Optional ByRef Dom2DSSArraysIn As clsDom2Dss = Nothing)

        Dim irc As Integer
        Dim HecDssFile As HecDssFile = New HecDssFile
        Dim strFileStatus As FixedLengthString = New FixedLengthString(3)
        Dim Iflags As Integer
        Dim intResponse As System.Windows.Forms.DialogResult
        Dim fileAlreadyIsOpen As Boolean = False
        Dim typDSSinfo As clsDom2Dss.typPathname = clsDom2Dss.typPathname.CreateInstance()
        Dim curSourceEcoDir As String = mModelData.WorkingFolder & Path.DirectorySeparatorChar & "Arrays"

        If Not Directory.Exists(curSourceEcoDir) Then
            Directory.CreateDirectory(curSourceEcoDir)
        End If

        ' With no file there is nothing to purge, so the method returns without creating one.
        If Not File.Exists(curSourceEcoDir & "\Arrays.dss") Then
            Exit Sub
        End If

        If IsNothing(Dom2DSSArraysIn) Then
            Dom2DSSArraysIn = New clsDom2Dss
            Dom2DSSArraysIn.HecDssFile = HecDssFile
            Dom2DSSArraysIn.WorkingFolder = mModelData.WorkingFolder
            Dom2DSSArraysIn.OutputSelections = mOutputSelections
            irc = Dom2DSSArraysIn.HecDssFile.ZOPEN(curSourceEcoDir & "\Arrays.dss")
            Dom2DSSArraysIn.FillDSSCatRS(curSourceEcoDir & "\Arrays.dss")

        Else
            Dom2DSSArraysIn.OutputSelections = mOutputSelections
            Dom2DSSArraysIn.WorkingFolder = mModelData.WorkingFolder

        End If

        If IsNothing(Dom2DSSArraysIn.HecDssFile) Then Dom2DSSArraysIn.HecDssFile = New HecDssFile
        HecDssFile = Dom2DSSArraysIn.HecDssFile
        'open the file for read and write

        With HecDssFile
            Do

                If .Ifltab()(0) <> 6 Then
                    irc = .ZOPEN(curSourceEcoDir & "\Arrays.dss")
                    strFileStatus.Value = "OFF"
                Else
                    irc = 0
                End If
                ' The status buffer is set to "OFF" on both branches before ZINQIR overwrites it.
                strFileStatus.Value = "OFF"
                .ZINQIR("READ", strFileStatus.Value, Iflags)
                If strFileStatus.Value <> "OFF" Then irc = -1

                If irc <> 0 Then
                    intResponse = System.Windows.Forms.MessageBox.Show($"{EFM_RM.GetString("01210")}.", $"{EFM_RM.GetString("01211")}", System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore)

                    If (intResponse = System.Windows.Forms.DialogResult.Abort) Then
                        Exit Sub
                    ElseIf intResponse = System.Windows.Forms.DialogResult.Retry Then
                        fileAlreadyIsOpen = False
                    End If
                Else
                    fileAlreadyIsOpen = True
                End If
            Loop Until fileAlreadyIsOpen = True

            'Purge D parts
            typDSSinfo.a = sourceQZData.TSIdentifier.ToUpper.Trim

            ' This method and the summation writers upper-case the identifier and name, so they
            ' purge the same names they write.
            If typDSSinfo.a.Length > 64 Then
                typDSSinfo.a = typDSSinfo.a.Substring(0, Math.Min(64, typDSSinfo.a.Length))
                typDSSinfo.a = typDSSinfo.a.TrimEnd
            End If
            typDSSinfo.b = mstrCriterionName.ToUpper.Trim

            If typDSSinfo.b.Length > 64 Then
                typDSSinfo.b = typDSSinfo.b.Substring(0, Math.Min(64, typDSSinfo.b.Length))
                typDSSinfo.b = typDSSinfo.b.TrimEnd
            End If


            ' Purges the series, tally, tally result, seasonal tally, seasonal result and total
            ' records under SUMMATION, the same set under SUMMATION SHIFT, and the two frequency
            ' records.
            typDSSinfo.c = "SUMMATION"
            typDSSinfo.e = "1DAY"
            typDSSinfo.f = "E - SERIES"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TALLY"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TALLY RESULTS"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TALLY SEASONAL"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TALLY SEASONAL RESULTS"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TOTAL"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.c = "SUMMATION SHIFT"
            typDSSinfo.f = "E - SERIES"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TOTAL"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TALLY"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TALLY SEASONAL"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TALLY SEASONAL RESULTS"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.f = "E - TALLY RESULTS"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.c = "SUMMATION SHIFT"
            typDSSinfo.f = "E - TALLY SEASONAL RESULTS"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.c = "FREQ-SUMMATION"
            typDSSinfo.e = ""
            typDSSinfo.f = "EX - TALLY SEASONAL RESULTS"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

            typDSSinfo.c = "FREQ-SUMMATION SHIFT"
            typDSSinfo.e = ""
            typDSSinfo.f = "EX - TALLY SEASONAL RESULTS"
            Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)
            ' The file is closed explicitly here, because this method has no Using block.
            .ZCLOSE()

        End With
    End Sub

    ''' <summary>
    ''' Writes the summation records for one data set from dictSeasons, which
    ''' GetSummationSeasonalSeries produces. For each season it writes the values, a tally that runs
    ''' across seasons, the tally at season end, a tally within the season and the season total. It
    ''' then writes the grand total and a frequency curve of the season totals. For non-reference
    ''' data with reference seasons, it repeats all of this under SUMMATION SHIFT for the
    ''' current-minus-reference differences.
    ''' </summary>
    Public Sub ComputeTSSummation(ByRef eltCurrent As System.Xml.XmlElement, ByRef eltReference As System.Xml.XmlElement,
ByRef sourceQZData As QZData, ByRef mModelData As ModelData, dictSeasons As SortedDictionary(Of Integer, SortedDictionary(Of Date, Double)), Optional ByRef Dom2DSSArraysIn As clsDom2Dss = Nothing)


        Dim irc As Integer
        Dim intResponse As System.Windows.Forms.DialogResult
        Dim strFileStatus As FixedLengthString = New FixedLengthString(3)
        Dim fileAlreadyIsOpen As Boolean = False
        Dim Iflags As Integer
        Dim HecDssFile As HecDssFile = New HecDssFile
        Dim typDSSinfo As clsDom2Dss.typPathname = clsDom2Dss.typPathname.CreateInstance()
        Dim strPBaseEcoValue As String = ""
        Dim intNYears As Integer = 1

        ' A single curve label, passed to ZSPD.
        Dim vValue() As String = New String(intNYears - 1) {}

        ' Nothing is written when there is no result element or no season data.
        If IsNothing(eltCurrent) OrElse IsNothing(dictSeasons) Then
            Exit Sub
        End If

        ' The label follows the exceedance type: EXCEED_FREQ for frequency, EXCEED_DUR for
        ' duration.
        If mTimeSeriesSpec.ExceedanceIsFrequency Then
            vValue(0) = "EXCEED_FREQ"
        Else
            vValue(0) = "EXCEED_DUR"
        End If

        Dim strDirectory As String = mModelData.WorkingFolder & Path.DirectorySeparatorChar & "Arrays"

        If Not Directory.Exists(strDirectory) Then
            Directory.CreateDirectory(strDirectory)
        End If

        If IsNothing(Dom2DSSArraysIn) Then
            Dom2DSSArraysIn = New clsDom2Dss
            Dom2DSSArraysIn.HecDssFile = HecDssFile
            Dom2DSSArraysIn.WorkingFolder = mModelData.WorkingFolder
            Dom2DSSArraysIn.OutputSelections = mOutputSelections
            irc = Dom2DSSArraysIn.HecDssFile.ZOPEN(strDirectory & "\Arrays.dss")
            Dom2DSSArraysIn.FillDSSCatRS(strDirectory & "\Arrays.dss")
        Else
            Dom2DSSArraysIn.OutputSelections = mOutputSelections
            Dom2DSSArraysIn.WorkingFolder = mModelData.WorkingFolder

        End If

        If IsNothing(Dom2DSSArraysIn.HecDssFile) Then Dom2DSSArraysIn.HecDssFile = New HecDssFile
        ' A clsDom2Dss whose table is not initialized gets the file opened and its catalog filled
        ' before use.
        If Not Dom2DSSArraysIn.IsDatTableInit() Then
            irc = Dom2DSSArraysIn.HecDssFile.ZOPEN(strDirectory & "\Arrays.dss")
            Dom2DSSArraysIn.FillDSSCatRS(strDirectory & "\Arrays.dss")
        End If

        HecDssFile = Dom2DSSArraysIn.HecDssFile


        ' As in PostEcoDump, Using disposes the shared HecDssFile when the method ends.
        Using HecDssFile
            'open the file for read and write
            Do

                If HecDssFile.Ifltab()(0) <> 6 Then
                    irc = HecDssFile.ZOPEN(strDirectory & "\Arrays.dss")
                    strFileStatus.Value = "OFF"
                Else
                    irc = 0
                End If
                strFileStatus.Value = "OFF"
                HecDssFile.ZINQIR("READ", strFileStatus.Value, Iflags)
                If strFileStatus.Value <> "OFF" Then irc = -1

                If irc <> 0 Then
                    intResponse = System.Windows.Forms.MessageBox.Show($"{EFM_RM.GetString("01210")}.", $"{EFM_RM.GetString("01211")}", System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore)

                    If (intResponse = System.Windows.Forms.DialogResult.Abort) Then
                        Exit Sub
                    ElseIf intResponse = System.Windows.Forms.DialogResult.Retry Then
                        fileAlreadyIsOpen = False
                    End If
                Else
                    fileAlreadyIsOpen = True
                End If

            Loop Until fileAlreadyIsOpen = True

            Dim strValBname As String = GetValueNameFromAnalysisCode(mstrAnalysisCode)
            ' Without a value name (for example, any "QP" code) nothing further happens.
            If strValBname.Trim.Length > 0 Then

                typDSSinfo.a = sourceQZData.TSIdentifier.ToUpper.Trim
                If typDSSinfo.a.Length > 64 Then
                    typDSSinfo.a = typDSSinfo.a.Substring(0, Math.Min(64, typDSSinfo.a.Length))
                    typDSSinfo.a = typDSSinfo.a.TrimEnd
                End If
                typDSSinfo.b = mstrCriterionName.ToUpper.Trim
                If typDSSinfo.b.Length > 64 Then
                    typDSSinfo.b = typDSSinfo.b.Substring(0, Math.Min(64, typDSSinfo.b.Length))
                    typDSSinfo.b = typDSSinfo.b.TrimEnd
                End If

                ' Upper-cased and cut to 64 characters exactly as in DeleteSummations.
                typDSSinfo.c = "SUMMATION"
                typDSSinfo.e = "1DAY"
                ' Same gate before every write in this method: either the data set is not set to
                ' output paired-data totals, or it also reports parts; WriteCompArray (Options(0))
                ' is on; the arrays format includes DSS; OtherSummations is selected or selection
                ' is off; and for an HDF5 import with limited output, the BpartFlow attribute's
                ' number must be in the selected list.
                If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                    If Options(0) Then
                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then

                                    typDSSinfo.f = "E - SERIES"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)


                                    typDSSinfo.f = "E - TALLY"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.f = "E - TALLY RESULTS"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.f = "E - TALLY SEASONAL"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.f = "E - TALLY SEASONAL RESULTS"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.f = "E - TOTAL"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.f = "E - SERIES"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.f = "E - TOTAL"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.f = "E - TALLY"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.f = "E - TALLY SEASONAL"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.f = "E - TALLY SEASONAL RESULTS"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.f = "E - TALLY RESULTS"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.f = "E - TALLY SEASONAL RESULTS"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.c = "FREQ-SUMMATION"
                                    typDSSinfo.e = ""
                                    typDSSinfo.f = "EX - TALLY SEASONAL RESULTS"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)

                                    typDSSinfo.c = "FREQ-SUMMATION SHIFT"
                                    typDSSinfo.e = ""
                                    typDSSinfo.f = "EX - TALLY SEASONAL RESULTS"
                                    Dom2DSSArraysIn.PurgeTSData(typDSSinfo, #12/30/1899#, #12/30/1899#)
                                    ' The file is closed after purging; the Ifltab check further
                                    ' down reopens it before any write.
                                    HecDssFile.ZCLOSE()
                                End If
                            End If

                        End If
                    End If
                End If

                strPBaseEcoValue = ""
                ' The units label follows the text in the c field: FLOW gives CMS or CFS, STAGE
                ' gives METERS or FEET depending on UseSI, and any other text gives ECOVALUE.
                If typDSSinfo.c.IndexOf("FLOW") >= 0 Then
                    If mModelData.UseSI Then
                        strPBaseEcoValue = "CMS"
                    Else
                        strPBaseEcoValue = "CFS"
                    End If
                ElseIf typDSSinfo.c.IndexOf("STAGE") >= 0 Then
                    If mModelData.UseSI Then
                        strPBaseEcoValue = "METERS"
                    Else
                        strPBaseEcoValue = "FEET"
                    End If
                Else
                    strPBaseEcoValue = "ECOVALUE"
                End If

                Dim dictSeasonsREF As SortedDictionary(Of Integer, SortedDictionary(Of Date, Double)) = Nothing
                Dim dictTotalSummationsRef As New SortedDictionary(Of Date, Double)

                ' Reference seasons are read with the same value name, and only for non-reference
                ' data.
                If Not sourceQZData.IsReference AndAlso Not IsNothing(eltReference) AndAlso Not IsNothing(eltReference) Then
                    dictSeasonsREF = GetAllSeasonValuesByName(eltReference, sourceQZData, strValBname)
                End If

                ' Single-element array holding the running grand total across seasons, kept as an
                ' array because ZSRTS takes one.
                Dim dblTotalSummation() As Double = New Double(0) {}

                Dim datLastDayEndDate As Date = Nothing

                If Options(0) Then

                    ' Reopens the file when the Ifltab check shows it is not in the expected
                    ' state, for example after the purge closed it.
                    If Not HecDssFile.Ifltab()(0) = 6 Then irc = HecDssFile.ZOPEN(strDirectory & "\Arrays.dss")
                End If

                ' Seasons are visited in ascending water-year order, because the dictionary is
                ' sorted.
                For Each indSeason As Integer In dictSeasons.Keys
                    Dim dictCurSeason As SortedDictionary(Of Date, Double) = dictSeasons(indSeason)
                    ' A season without values (no events that year) has nothing to store or add.
                    If dictCurSeason.Count = 0 Then Continue For
                    ' Both season dates are shifted one day later, as in PostEcoDump; values from
                    ' 10/1/2020 through 9/30/2021 are stored from 10/2/2020, with season-end
                    ' records at 10/1/2021.
                    Dim StartDaySeason As Date = dictCurSeason.First.Key.AddDays(1)
                    Dim EndDaySeason As Date = dictCurSeason.Last.Key.AddDays(1)
                    Dim dblValue() As Double = New Double() {}

                    dblValue = dictCurSeason.Values.ToArray

                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"

                    typDSSinfo.f = "E - SERIES"


                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                        If Options(0) Then
                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                    If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                        HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblValue, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Running tally seeded with the total of all earlier seasons; for example, a
                    ' prior total of 10 and values 2, −901, 3 give 12, −901, 15.
                    Dim dblOUTTally As Double() = SummationTally(dblValue, dblTotalSummation(0), 0)
                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"

                    typDSSinfo.f = "E - TALLY"

                    'seasons and totals

                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                        If Options(0) Then
                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                    If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                        HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblOUTTally, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    Dim dblOUTTallyRes() As Double = New Double(0) {}
                    ' The last tally entry is the running total at the end of this season. It is
                    ' stored at the day after the season's last date; the next season starts from
                    ' the total of the values present, so a missing last day (-901) does not seed it.
                    dblOUTTallyRes(0) = dblOUTTally(UBound(dblOUTTally))

                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"

                    ' The tally result is the last tally entry, written at the season's end date.
                    typDSSinfo.f = "E - TALLY RESULTS"

                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                        If Options(0) Then
                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                    If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                        HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), EndDaySeason, Array.ConvertAll(dblOUTTallyRes, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                    End If
                                End If
                            End If
                        End If
                    End If


                    ' seasons end totals 
                    Dim dblOutSum() As Double = SummationTally(dblValue, 0, 0)

                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"

                    ' The seasonal tally starts from 0, so 2, −901, 3 give 2, −901, 5.
                    typDSSinfo.f = "E - TALLY SEASONAL"

                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                        If Options(0) Then
                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                    If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                        HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblOutSum, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The season total is the last seasonal-tally entry. If the last day is
                    ' missing, the total is −901, and the season is then left out of the frequency
                    ' curve even though the other days summed.
                    Dim SummValue() As Double = New Double() {dblOutSum.Last}


                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"


                    typDSSinfo.f = "E - TALLY SEASONAL RESULTS"

                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                        If Options(0) Then
                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                    If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                        HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), EndDaySeason, Array.ConvertAll(SummValue, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Only seasons whose total is not missing feed the frequency curve of season
                    ' totals.
                    If SummValue(0) <> -901.0# Then
                        dictTotalSummationsRef.Add(EndDaySeason, SummValue(0))
                    End If

                    datLastDayEndDate = EndDaySeason
                    ' Adds every non-missing value of the season to the grand total; a prior total
                    ' of 10 with values 2, −901, 3 gives 15.
                    dblTotalSummation(0) = SummationTallyBySeason(dblValue, dblTotalSummation(0), 0, UBound(dblValue))
                Next            'season

                ' Written with en-US formatting and up to fifteen decimals, so 15.5 is stored as
                ' "15.5" and 15 as "15".
                eltCurrent.SetAttribute("summation_total", dblTotalSummation(0).ToString("0.###############", getCulture))
                sourceQZData.SummationTotal = dblTotalSummation(0)
                typDSSinfo.c = "SUMMATION"
                typDSSinfo.e = "1DAY"


                ' The grand total is written once, at the last season's end date.
                typDSSinfo.f = "E - TOTAL"

                'program totals

                If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                    If Options(0) Then
                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), datLastDayEndDate, Array.ConvertAll(dblTotalSummation, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                End If
                            End If
                        End If
                    End If
                End If

                ' With no season totals, every array here is empty and the loop below does not
                ' run.
                Dim vTotalsVar() As Double = dictTotalSummationsRef.Values.ToArray
                Dim intTotalSumIndexADJ() As Integer = New Integer(vTotalsVar.GetUpperBound(0)) {}
                Dim LongCountTotal As Long = intTotalSumIndexADJ.LongCount
                Dim count As Integer = 1
                Dim delyr As Integer = 0
                Dim valType As String = " "
                Dim ChrLabelTotal As String = "UNT"
                Dim unitsTotal As String = "UNT"
                Dim dblValueTotalSum(intTotalSumIndexADJ.LongCount - 1) As Double

                Dim dblOutSummationTotal() As Double = Nothing

                vTotalsVar = dictTotalSummationsRef.Values.ToArray
                ' ComputeSummationPP fills the plotting positions and 1-based indexes for the
                ' season totals, which are then laid out as positions first and values second.
                ComputeSummationPP(vTotalsVar, dblValueTotalSum, intTotalSumIndexADJ, LongCountTotal)
                ReDim dblOutSummationTotal((LongCountTotal * 2) - 1)

                For Index As Integer = LongCountTotal To 1 Step -1
                    ' Reversed index order as in PostEcoDump: slot k in the first half takes the
                    ' position of the total that intPP puts at entry n − k.
                    dblOutSummationTotal(LongCountTotal - Index) = dblValueTotalSum(intTotalSumIndexADJ(Index - 1) - 1)
                    dblOutSummationTotal((LongCountTotal * 2) - Index) = vTotalsVar(intTotalSumIndexADJ(Index - 1) - 1)
                Next    'index
                typDSSinfo.c = "FREQ-SUMMATION"
                typDSSinfo.e = ""

                ' The d field spans the first and last water-year keys, for example "2001-2010".
                typDSSinfo.d = dictSeasons.Keys.First & "-" & dictSeasons.Keys.Last

                typDSSinfo.f = "EX - TALLY SEASONAL RESULTS"
                If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                    If Options(0) Then
                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                    HecDssFile.ZSPD(HecDssFile.FormPathname(typDSSinfo), LongCountTotal, intNYears, count, valType, unitsTotal, strPBaseEcoValue, ChrLabelTotal, Array.ConvertAll(dblOutSummationTotal, AddressOf SingleConverter), vValue, delyr, irc)
                                End If
                            End If
                        End If
                    End If
                End If

                ' The grand total is reset so the shift pass sums only the differences.
                dblTotalSummation(0) = 0.0#

                'seasonal summation
                If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                    ' The shift pass needs non-reference data and reference seasons; it is gated
                    ' by the output selection, not by the HDF5 limits alone.
                    If Not sourceQZData.IsReference AndAlso Not IsNothing(dictSeasonsREF) AndAlso Not IsNothing(dictSeasons) Then
                        Dim dictSummationsAdjusted As New SortedDictionary(Of Date, Double)

                        For Each indSeason As Integer In dictSeasons.Keys
                            Dim dictCurSeasonADJ As New SortedDictionary(Of Date, Double)
                            ' Only water years present in both sets are differenced.
                            If dictSeasonsREF.ContainsKey(indSeason) Then
                                For Each stDate As Date In dictSeasons(indSeason).Keys
                                    Dim valCurrent As String = -901
                                    Dim valNewValue As String = -901
                                    ' A date missing from the reference, or a −901 on either side,
                                    ' gives −901; otherwise the difference is current minus
                                    ' reference, so 5 against 3 gives 2.
                                    If dictSeasonsREF(indSeason).ContainsKey(stDate) Then
                                        valCurrent = dictSeasonsREF(indSeason)(stDate)

                                    End If
                                    Dim valAdjust As Double = dictSeasons(indSeason)(stDate)
                                    If valAdjust <> -901 AndAlso valCurrent <> -901 Then
                                        valNewValue = valAdjust - valCurrent
                                    End If

                                    dictCurSeasonADJ.Add(stDate, valNewValue)

                                Next
                                ' Seasons with no dates write nothing, but each date of the
                                ' current season gets an entry, even when that entry is −901.
                                If dictCurSeasonADJ.Count > 0 Then
                                    Dim StartDaySeason As Date = dictCurSeasonADJ.First.Key.AddDays(1)
                                    Dim EndDaySeason As Date = dictCurSeasonADJ.Last.Key.AddDays(1)
                                    Dim dblValue() As Double = New Double() {}

                                    dblValue = dictCurSeasonADJ.Values.ToArray

                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"

                                    typDSSinfo.f = "E - SERIES"

                                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                                        If Options(0) Then
                                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                                If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblValue, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' The shift tally runs across seasons, in the same way as the
                                    ' plain tally.
                                    Dim dblOUTTally As Double() = SummationTally(dblValue, dblTotalSummation(0), 0)

                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"

                                    typDSSinfo.f = "E - TALLY"

                                    'seasons and totals

                                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                                        If Options(0) Then
                                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                                If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblOUTTally, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                                End If
                                            End If
                                        End If
                                    End If

                                    Dim dblOUTTallyRes() As Double = New Double(0) {}
                                    dblOUTTallyRes(0) = dblOUTTally(UBound(dblOUTTally))

                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"

                                    typDSSinfo.f = "E - TALLY RESULTS"


                                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                                        If Options(0) Then
                                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                                If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), EndDaySeason, Array.ConvertAll(dblOUTTallyRes, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' seasons end totals 
                                    Dim dblOutSum() As Double = SummationTally(dblValue, 0, 0)

                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"

                                    typDSSinfo.f = "E - TALLY SEASONAL"

                                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                                        If Options(0) Then
                                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                                If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblOutSum, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                                End If
                                            End If
                                        End If
                                    End If

                                    Dim SummValue() As Double = New Double() {dblOutSum.Last}


                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"


                                    typDSSinfo.f = "E - TALLY SEASONAL RESULTS"

                                    If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                                        If Options(0) Then
                                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                                If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), EndDaySeason, Array.ConvertAll(SummValue, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' As in the plain pass, a shift season total of −901 is left
                                    ' out of the frequency curve.
                                    If SummValue(0) <> -901.0# Then
                                        dictSummationsAdjusted.Add(EndDaySeason, SummValue(0))
                                    End If
                                    dblTotalSummation(0) = SummationTallyBySeason(dblValue, dblTotalSummation(0), 0, UBound(dblValue))

                                End If
                            End If
                        Next


                        '' program totals
                        typDSSinfo.c = "SUMMATION SHIFT"
                        typDSSinfo.e = "1DAY"

                        ' The shift grand total is dated by the last end date from the plain pass.
                        typDSSinfo.f = "E - TOTAL"

                        If Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet) Then
                            If Options(0) Then
                                If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                    If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                        HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), datLastDayEndDate, Array.ConvertAll(dblTotalSummation, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                    End If
                                End If
                            End If
                        End If

                        ' The frequency curve is rebuilt from the difference totals, reusing and
                        ' resizing the same arrays.
                        vTotalsVar = dictSummationsAdjusted.Values.ToArray
                        ReDim intTotalSumIndexADJ(vTotalsVar.GetUpperBound(0))
                        LongCountTotal = intTotalSumIndexADJ.LongCount
                        ReDim dblValueTotalSum(intTotalSumIndexADJ.LongCount - 1)
                        ComputeSummationPP(vTotalsVar, dblValueTotalSum, intTotalSumIndexADJ, LongCountTotal)
                        ReDim dblOutSummationTotal((LongCountTotal * 2) - 1)
                        For Index As Integer = LongCountTotal To 1 Step -1
                            dblOutSummationTotal(LongCountTotal - Index) = dblValueTotalSum(intTotalSumIndexADJ(Index - 1) - 1)
                            dblOutSummationTotal((LongCountTotal * 2) - Index) = vTotalsVar(intTotalSumIndexADJ(Index - 1) - 1)
                        Next    'index
                        typDSSinfo.c = "FREQ-SUMMATION SHIFT"
                        typDSSinfo.e = ""

                        typDSSinfo.d = dictSeasons.Keys.First & "-" & dictSeasons.Keys.Last

                        typDSSinfo.f = "EX - TALLY SEASONAL RESULTS"
                        ' The shift curve is written only when at least one difference total
                        ' exists.
                        If dblOutSummationTotal.Count > 0 AndAlso (Not sourceQZData.IsOutputTotalsPairedDataSet OrElse (sourceQZData.IsOutputTotalsPairedDataSet AndAlso sourceQZData.IsReportPartsPairedDataSet)) Then
                            If Options(0) Then
                                If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                    If Not (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput) OrElse (sourceQZData.IsHDF5Import AndAlso sourceQZData.HDF5ImportObj.LimitArraysOuput AndAlso sourceQZData.HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(sourceQZData.DSSInfo.GetAttribute("BpartFlow")))) Then
                                        HecDssFile.ZSPD(HecDssFile.FormPathname(typDSSinfo), LongCountTotal, intNYears, count, valType, unitsTotal, strPBaseEcoValue, ChrLabelTotal, Array.ConvertAll(dblOutSummationTotal, AddressOf SingleConverter), vValue, delyr, irc)
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes the same summation records as ComputeTSSummation for an identifier and season data
    ''' supplied by the caller, without purging first and without the paired-data or HDF5 gates. It
    ''' returns the grand total over all seasons, with missing values skipped, or −901 when the user
    ''' aborts the open or the analysis code has no value name.
    ''' </summary>
    Public Function ComputeTSSummationTotals(ByVal TSIdentifier As String, ByRef mModelData As ModelData, dictSeasons As SortedDictionary(Of Integer, SortedDictionary(Of Date, Double)), ByVal IsReference As Boolean, Optional ByRef Dom2DSSArraysIn As clsDom2Dss = Nothing) As Double

        Dim irc As Integer
        Dim intResponse As System.Windows.Forms.DialogResult
        Dim strFileStatus As FixedLengthString = New FixedLengthString(3)
        Dim fileAlreadyIsOpen As Boolean = False
        Dim Iflags As Integer
        Dim HecDssFile As HecDssFile = New HecDssFile
        Dim typDSSinfo As clsDom2Dss.typPathname = clsDom2Dss.typPathname.CreateInstance()
        Dim strPBaseEcoValue As String = ""
        Dim intNYears As Integer = 1
        Dim vValue() As String = New String(intNYears - 1) {}


        ' −901 is returned when nothing is summed.
        Dim dblTotalUpToYR As Double = -901

        If mTimeSeriesSpec.ExceedanceIsFrequency Then
            vValue(0) = "EXCEED_FREQ"
        Else
            vValue(0) = "EXCEED_DUR"
        End If

        Dim strDirectory As String = mModelData.WorkingFolder & Path.DirectorySeparatorChar & "Arrays"

        If Not Directory.Exists(strDirectory) Then
            Directory.CreateDirectory(strDirectory)
        End If

        If IsNothing(Dom2DSSArraysIn) Then
            Dom2DSSArraysIn = New clsDom2Dss
            Dom2DSSArraysIn.HecDssFile = HecDssFile
            Dom2DSSArraysIn.WorkingFolder = mModelData.WorkingFolder
            Dom2DSSArraysIn.OutputSelections = mOutputSelections
            irc = Dom2DSSArraysIn.HecDssFile.ZOPEN(strDirectory & "\Arrays.dss")
            Dom2DSSArraysIn.FillDSSCatRS(strDirectory & "\Arrays.dss")

        Else
            Dom2DSSArraysIn.OutputSelections = mOutputSelections
            Dom2DSSArraysIn.WorkingFolder = mModelData.WorkingFolder

        End If

        If IsNothing(Dom2DSSArraysIn.HecDssFile) Then Dom2DSSArraysIn.HecDssFile = New HecDssFile
        HecDssFile = Dom2DSSArraysIn.HecDssFile

        With HecDssFile
            'open the file for read and write
            Do

                If .Ifltab()(0) <> 6 Then
                    irc = .ZOPEN(strDirectory & "\Arrays.dss")
                    strFileStatus.Value = "OFF"
                Else
                    irc = 0
                End If
                strFileStatus.Value = "OFF"
                .ZINQIR("READ", strFileStatus.Value, Iflags)
                If strFileStatus.Value <> "OFF" Then irc = -1

                If irc <> 0 Then
                    intResponse = System.Windows.Forms.MessageBox.Show($"{EFM_RM.GetString("01210")}.", $"{EFM_RM.GetString("01211")}", System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore)

                    If (intResponse = System.Windows.Forms.DialogResult.Abort) Then
                        Return dblTotalUpToYR
                    ElseIf intResponse = System.Windows.Forms.DialogResult.Retry Then
                        fileAlreadyIsOpen = False
                    End If
                Else
                    fileAlreadyIsOpen = True
                End If

            Loop Until fileAlreadyIsOpen = True

            ' Depends on mstrAnalysisCode from the last Evaluate, as the other summation methods
            ' do.
            Dim strValBname As String = GetValueNameFromAnalysisCode(mstrAnalysisCode)

            If strValBname.Trim.Length > 0 Then

                typDSSinfo.a = TSIdentifier.ToUpper.Trim

                If typDSSinfo.a.Length > 64 Then
                    typDSSinfo.a = typDSSinfo.a.Substring(0, Math.Min(64, typDSSinfo.a.Length))
                    typDSSinfo.a = typDSSinfo.a.TrimEnd
                End If

                typDSSinfo.b = mstrCriterionName.ToUpper.Trim
                If typDSSinfo.b.Length > 64 Then
                    typDSSinfo.b = typDSSinfo.b.Substring(0, Math.Min(64, typDSSinfo.b.Length))
                    typDSSinfo.b = typDSSinfo.b.TrimEnd
                End If

                If typDSSinfo.c.IndexOf("FLOW") >= 0 Then
                    If mModelData.UseSI Then
                        strPBaseEcoValue = "CMS"
                    Else
                        strPBaseEcoValue = "CFS"
                    End If
                ElseIf typDSSinfo.c.IndexOf("STAGE") >= 0 Then
                    If mModelData.UseSI Then
                        strPBaseEcoValue = "METERS"
                    Else
                        strPBaseEcoValue = "FEET"
                    End If
                Else
                    strPBaseEcoValue = "ECOVALUE"
                End If
                Dim dictSeasonsIn As SortedDictionary(Of Integer, SortedDictionary(Of Date, Double)) = Nothing
                Dim dictTotalSummationsIn As New SortedDictionary(Of Date, Double)

                Dim dblTotalSummation() As Double = New Double(0) {}

                Dim datLastDayEndDate As Date = Nothing

                If Options(0) Then


                    If Not HecDssFile.Ifltab()(0) = 6 Then irc = HecDssFile.ZOPEN(strDirectory & "\Arrays.dss")
                End If

                For Each indSeason As Integer In dictSeasons.Keys
                    Dim dictCurSeason As SortedDictionary(Of Date, Double) = dictSeasons(indSeason)
                    ' Seasons with no values are skipped, just as in ComputeTSSummation.
                    If dictCurSeason.Count = 0 Then Continue For
                    Dim StartDaySeason As Date = dictCurSeason.First.Key.AddDays(1)
                    Dim EndDaySeason As Date = dictCurSeason.Last.Key.AddDays(1)
                    Dim dblValue() As Double = New Double() {}

                    dblValue = dictCurSeason.Values.ToArray


                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"

                    typDSSinfo.f = "E - SERIES"

                    If Options(0) Then
                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblValue, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                            End If
                        End If
                    End If

                    ' The running tally is seeded with the total of all earlier seasons.
                    Dim dblOUTTally As Double() = SummationTally(dblValue, dblTotalSummation(0), 0)

                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"

                    typDSSinfo.f = "E - TALLY"

                    'seasons and totals
                    If Options(0) Then
                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblOUTTally, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                            End If
                        End If
                    End If

                    ' Last gives the same entry that UBound indexes in ComputeTSSummation.
                    Dim dblOUTTallyRes() As Double = New Double() {dblOUTTally.Last}

                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"

                    typDSSinfo.f = "E - TALLY RESULTS"

                    If Options(0) Then
                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), EndDaySeason, Array.ConvertAll(dblOUTTallyRes, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                            End If
                        End If
                    End If


                    ' seasons end totals 
                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"

                    typDSSinfo.f = "E - TALLY SEASONAL"

                    ' The tally within the season starts from 0; its last entry is the season
                    ' total.
                    Dim dblOutSum() As Double = SummationTally(dblValue, 0, 0)


                    If Options(0) Then
                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblOutSum, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                            End If
                        End If
                    End If

                    Dim SummValue() As Double = New Double() {dblOutSum.Last}

                    typDSSinfo.c = "SUMMATION"
                    typDSSinfo.e = "1DAY"

                    typDSSinfo.f = "E - TALLY SEASONAL RESULTS"

                    If Options(0) Then
                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                            If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                                HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), EndDaySeason, Array.ConvertAll(SummValue, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                            End If
                        End If
                    End If

                    ' Only non-missing season totals enter the frequency curve.
                    If SummValue(0) <> -901.0# Then
                        dictTotalSummationsIn.Add(EndDaySeason, SummValue(0))
                    End If

                    datLastDayEndDate = EndDaySeason
                    dblTotalSummation(0) = SummationTallyBySeason(dblValue, dblTotalSummation(0), 0, UBound(dblValue))

                Next

                ' The return value is the grand total; for example, seasons with values 2, 3 and
                ' 4, −901 give 9.
                dblTotalUpToYR = dblTotalSummation(0)

                typDSSinfo.c = "SUMMATION"
                typDSSinfo.e = "1DAY"

                typDSSinfo.f = "E - TOTAL"

                'program totals

                If Options(0) Then
                    If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                        If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                            HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), datLastDayEndDate, Array.ConvertAll(dblTotalSummation, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                        End If
                    End If
                End If


                ' Curve of season totals built as in ComputeTSSummation; an empty set leaves every
                ' array empty.
                Dim vTotalsVar() As Double = dictTotalSummationsIn.Values.ToArray
                Dim intTotalSumIndexADJ() As Integer = New Integer(vTotalsVar.GetUpperBound(0)) {}
                Dim LongCountTotal As Long = intTotalSumIndexADJ.LongCount
                Dim count As Integer = 1
                Dim delyr As Integer = 0
                Dim valType As String = " "
                Dim ChrLabelTotal As String = "UNT"
                Dim unitsTotal As String = "UNT"
                Dim dblValueTotalSum(intTotalSumIndexADJ.LongCount - 1) As Double

                Dim dblOutSummationTotal() As Double = Nothing
                vTotalsVar = dictTotalSummationsIn.Values.ToArray
                ComputeSummationPP(vTotalsVar, dblValueTotalSum, intTotalSumIndexADJ, LongCountTotal)
                ReDim dblOutSummationTotal((LongCountTotal * 2) - 1)

                For Index As Integer = LongCountTotal To 1 Step -1
                    dblOutSummationTotal(LongCountTotal - Index) = dblValueTotalSum(intTotalSumIndexADJ(Index - 1) - 1)
                    dblOutSummationTotal((LongCountTotal * 2) - Index) = vTotalsVar(intTotalSumIndexADJ(Index - 1) - 1)
                Next    'index
                typDSSinfo.c = "FREQ-SUMMATION"
                typDSSinfo.e = ""
                ' The d field spans the first and last water years of the supplied data.
                typDSSinfo.d = dictSeasons.Keys.First & "-" & dictSeasons.Keys.Last
                typDSSinfo.f = "EX - TALLY SEASONAL RESULTS"
                If Options(0) Then
                    If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                        If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                            HecDssFile.ZSPD(HecDssFile.FormPathname(typDSSinfo), LongCountTotal, intNYears, count, valType, unitsTotal, strPBaseEcoValue, ChrLabelTotal, Array.ConvertAll(dblOutSummationTotal, AddressOf SingleConverter), vValue, delyr, irc)
                        End If
                    End If
                End If


                ' seasonal summation
                dblTotalSummation(0) = 0.0#

                If Not mOutputSelections.Enabled OrElse mOutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.OtherSummations).Enabled Then
                    If Not IsReference AndAlso Not IsNothing(dictSeasonsIn) AndAlso Not IsNothing(dictSeasons) Then
                        Dim dictSummationsAdjusted As New SortedDictionary(Of Date, Double)

                        For Each indSeason As Integer In dictSeasons.Keys
                            Dim dictCurSeasonADJ As New SortedDictionary(Of Date, Double)
                            If dictSeasonsIn.ContainsKey(indSeason) Then
                                For Each stDate As Date In dictSeasons(indSeason).Keys
                                    Dim valCurrent As String = -901
                                    Dim valNewValue As String = -901
                                    If dictSeasonsIn(indSeason).ContainsKey(stDate) Then
                                        valCurrent = dictSeasonsIn(indSeason)(stDate)

                                    End If
                                    Dim valAdjust As Double = dictSeasons(indSeason)(stDate)
                                    If valAdjust <> -901 AndAlso valCurrent <> -901 Then
                                        valNewValue = valAdjust - valCurrent
                                    End If

                                    dictCurSeasonADJ.Add(stDate, valNewValue)

                                Next
                                If dictCurSeasonADJ.Count > 0 Then
                                    Dim StartDaySeason As Date = dictCurSeasonADJ.First.Key.AddDays(1)
                                    Dim EndDaySeason As Date = dictCurSeasonADJ.Last.Key.AddDays(1)
                                    Dim dblValue() As Double = New Double() {}

                                    dblValue = dictCurSeasonADJ.Values.ToArray
                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"

                                    typDSSinfo.f = "E - SERIES"

                                    If Options(0) Then
                                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                            HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblValue, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                        End If
                                    End If
                                    Dim dblOUTTally As Double() = SummationTally(dblValue, dblTotalSummation(0), 0)

                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"

                                    typDSSinfo.f = "E - TALLY"

                                    'seasons and totals
                                    If Options(0) Then
                                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                            HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblOUTTally, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                        End If
                                    End If

                                    Dim dblOUTTallyRes() As Double = New Double() {dblOUTTally.Last}


                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"

                                    typDSSinfo.f = "E - TALLY RESULTS"


                                    If Options(0) Then
                                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                            HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), EndDaySeason, Array.ConvertAll(dblOUTTallyRes, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                        End If
                                    End If

                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"

                                    ' seasons end totals 
                                    Dim dblOutSum() As Double = SummationTally(dblValue, 0, 0)


                                    typDSSinfo.f = "E - TALLY SEASONAL"

                                    If Options(0) Then
                                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                            HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), StartDaySeason, Array.ConvertAll(dblOutSum, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                        End If
                                    End If

                                    Dim SummValue() As Double = New Double() {dblOutSum.Last}


                                    typDSSinfo.c = "SUMMATION SHIFT"
                                    typDSSinfo.e = "1DAY"


                                    typDSSinfo.f = "E - TALLY SEASONAL RESULTS"

                                    If Options(0) Then
                                        If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                            HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), EndDaySeason, Array.ConvertAll(SummValue, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                                        End If
                                    End If

                                    If SummValue(0) <> -901.0# Then
                                        dictSummationsAdjusted.Add(EndDaySeason, SummValue(0))
                                    End If
                                    dblTotalSummation(0) = SummationTallyBySeason(dblValue, dblTotalSummation(0), 0, UBound(dblValue))
                                End If
                            End If
                        Next


                        'end seasons
                        '' program totals
                        typDSSinfo.c = "SUMMATION SHIFT"
                        typDSSinfo.e = "1DAY"


                        typDSSinfo.f = "E - TOTAL"

                        If Options(0) Then
                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                HecDssFile.ZSRTS(HecDssFile.FormPathname(typDSSinfo), datLastDayEndDate, Array.ConvertAll(dblTotalSummation, AddressOf SingleConverter), strPBaseEcoValue, "PER-AVER", 0, irc)
                            End If
                        End If

                        vTotalsVar = dictSummationsAdjusted.Values.ToArray
                        ReDim intTotalSumIndexADJ(vTotalsVar.GetUpperBound(0))
                        LongCountTotal = intTotalSumIndexADJ.LongCount
                        ReDim dblValueTotalSum(intTotalSumIndexADJ.LongCount - 1)
                        ComputeSummationPP(vTotalsVar, dblValueTotalSum, intTotalSumIndexADJ, LongCountTotal)
                        ReDim dblOutSummationTotal((LongCountTotal * 2) - 1)

                        For Index As Integer = LongCountTotal To 1 Step -1
                            dblOutSummationTotal(LongCountTotal - Index) = dblValueTotalSum(intTotalSumIndexADJ(Index - 1) - 1)
                            dblOutSummationTotal((LongCountTotal * 2) - Index) = vTotalsVar(intTotalSumIndexADJ(Index - 1) - 1)
                        Next    'index
                        typDSSinfo.c = "FREQ-SUMMATION SHIFT"
                        typDSSinfo.e = ""
                        typDSSinfo.d = dictSeasons.Keys.First & "-" & dictSeasons.Keys.Last
                        typDSSinfo.f = "EX - TALLY SEASONAL RESULTS"

                        If Options(0) Then
                            If mModelData.ArraysFormat = QZData.enuArraysFormat.afDSS OrElse mModelData.ArraysFormat = QZData.enuArraysFormat.afBoth Then
                                HecDssFile.ZSPD(HecDssFile.FormPathname(typDSSinfo), LongCountTotal, intNYears, count, valType, unitsTotal, strPBaseEcoValue, ChrLabelTotal, Array.ConvertAll(dblOutSummationTotal, AddressOf SingleConverter), vValue, delyr, irc)
                            End If
                        End If

                    End If
                End If
            End If


        End With

        ' Callers receive the grand total even when WriteCompArray is off, because the sums are
        ' computed whether or not they are written.
        Return dblTotalUpToYR

    End Function
    ''' <summary>
    ''' Maps an analysis code to the season child element holding its values: change codes and the
    ''' "QBEN" codes give "delta"; duration codes and the "QBEF" codes give "trial". Any other code,
    ''' including every "QP" code, gives an empty string.
    ''' </summary>
    Private Function GetValueNameFromAnalysisCode(ByVal strAnalysisCode As String) As String
        GetValueNameFromAnalysisCode = ""
        Select Case strAnalysisCode
            ' For example, "QCEFPQ" → "delta" and "QBENPZ" → "delta".
            Case "QCENPQ", "QCENPZ", "QCEFPQ", "QCEFPZ", "QBENPQ", "QBENPZ"
                GetValueNameFromAnalysisCode = "delta"
            ' For example, "QDEDPZ" → "trial" and "QBEFPQ" → "trial".
            Case "QDEN", "QDENPZ", "QDEF", "QDEFPZ", "QDED", "QDEDPZ", "QBEFPZ", "QBEFPQ"
                GetValueNameFromAnalysisCode = "trial"
        End Select

    End Function

    ''' <summary>
    ''' Reads each season element that has a numeric wy attribute into a dictionary keyed by that
    ''' year; when the same year appears twice, the first season wins. Returns Nothing instead of an
    ''' empty dictionary, and callers test for that.
    ''' </summary>
    Private Function GetAllSeasonValuesByName(elmCurrent As System.Xml.XmlElement, sourceQZData As QZData, Optional ElemName As String = "trial") As SortedDictionary(Of Integer, SortedDictionary(Of Date, Double))
        Dim retSeasonValuesbyYr As New SortedDictionary(Of Integer, SortedDictionary(Of Date, Double))
        For Each elmSeason As System.Xml.XmlElement In elmCurrent.SelectNodes("season")
            ' IsNumeric guards Convert.ToInt32, so seasons without a usable year are skipped.
            If elmSeason.HasAttribute("wy") AndAlso IsNumeric(elmSeason.GetAttribute("wy")) AndAlso Not retSeasonValuesbyYr.ContainsKey(Convert.ToInt32(elmSeason.GetAttribute("wy"))) Then
                retSeasonValuesbyYr.Add(Convert.ToInt32(elmSeason.GetAttribute("wy")), GetSeasonValues(elmSeason, sourceQZData, ElemName))
            End If
        Next

        If retSeasonValuesbyYr.Count = 0 Then retSeasonValuesbyYr = Nothing

        Return retSeasonValuesbyYr
    End Function
    ''' <summary>
    ''' Reads the values of one season from child elements with the given name. Each value is parsed
    ''' with en-US rules and converted by GetEcoValue with bLookup False; text that does not parse
    ''' becomes −901 without conversion. Entries are keyed by the end date, and a repeated date
    ''' keeps its first value.
    ''' </summary>
    Private Function GetSeasonValues(eltSeason As System.Xml.XmlElement, sourceQZData As QZData, ValueName As String) As SortedDictionary(Of Date, Double)

        Dim retValueDic As New SortedDictionary(Of Date, Double)
        Dim SummValue As Double = -901
        Dim curDateTag As Date
        Dim curUICulture As CultureInfo = CultureInfo.CurrentUICulture

        For Each elmCurrentValue As System.Xml.XmlElement In eltSeason.SelectNodes(ValueName)
            If Not Double.TryParse(elmCurrentValue.InnerText, NumberStyles.Number, getCulture, SummValue) Then
                SummValue = -901
            Else
                ' A Degrade option negates the value here, so summations of such criteria add up
                ' negative numbers. The curve option raises error 780 when a value lies outside
                ' the curve.
                SummValue = GetEcoValue(SummValue, sourceQZData, False)
            End If

            ' Same M/d/yyyy pattern with the UI culture's separator as in PostEcoDump.
            Date.TryParseExact(elmCurrentValue.GetAttribute("end"), $"M{curUICulture.DateTimeFormat.DateSeparator}d{curUICulture.DateTimeFormat.DateSeparator}yyyy", getCulture, DateTimeStyles.None, curDateTag)
            ' A failed parse leaves curDateTag at the default date, which equals Nothing, so that
            ' value is skipped.
            If curDateTag <> Nothing Then
                If Not retValueDic.ContainsKey(curDateTag) Then
                    retValueDic.Add(curDateTag, SummValue)
                End If
            End If
        Next

        Return retValueDic

    End Function
    ''' <summary>
    ''' Like GetAllSeasonValuesByName, but reads raw numbers from value (or value2) elements and
    ''' always returns a dictionary, which can be empty.
    ''' </summary>
    Private Function GetAllSeasons(elmCurrent As System.Xml.XmlElement, Optional UseValue2 As Boolean = False) As SortedDictionary(Of Integer, SortedDictionary(Of Date, Double))
        Dim retSeasonValuesbyYr As New SortedDictionary(Of Integer, SortedDictionary(Of Date, Double))

        For Each elmSeason As System.Xml.XmlElement In elmCurrent.SelectNodes("season")
            If elmSeason.HasAttribute("wy") AndAlso IsNumeric(elmSeason.GetAttribute("wy")) AndAlso Not retSeasonValuesbyYr.ContainsKey(Convert.ToInt32(elmSeason.GetAttribute("wy"))) Then
                retSeasonValuesbyYr.Add(Convert.ToInt32(elmSeason.GetAttribute("wy")), GetSeason(elmSeason, UseValue2))
            End If
        Next

        Return retSeasonValuesbyYr

    End Function
    Private Function GetSeason(eltSeason As System.Xml.XmlElement, Optional UseValue2 As Boolean = False) As SortedDictionary(Of Date, Double)

        Dim retValueDic As New SortedDictionary(Of Date, Double)
        Dim EcoValue As Double
        Dim xmlValueName As String = "value"
        Dim curDateTag As Date
        If UseValue2 Then xmlValueName = "value2"
        For Each elmCurrentValue As System.Xml.XmlElement In eltSeason.SelectNodes(xmlValueName)
            ' Blank text is skipped; NumberStyles.Any accepts thousands separators, signs and
            ' currency symbols.
            If elmCurrentValue.InnerText.Trim.Length > 0 AndAlso Double.TryParse(elmCurrentValue.InnerText, NumberStyles.Any, getCulture, EcoValue) Then
                ' Unlike the other readers, this parses the date with the current culture's
                ' default rules.
                Date.TryParse(elmCurrentValue.GetAttribute("date"), curDateTag)
                If curDateTag <> Nothing Then
                    If Not retValueDic.ContainsKey(curDateTag) Then
                        retValueDic.Add(curDateTag, EcoValue)
                    End If
                End If
            End If
        Next
        Return retValueDic
    End Function
    ''' <summary>
    ''' Returns one running sum for each input from indexStart on, seeded with dblValin. A −901
    ''' entry is copied through as −901 and does not change the sum: seed 10 with 2, −901, 3 gives
    ''' 12, −901, 15.
    ''' </summary>
    Private Function SummationTally(ByVal dblValue() As Double, ByVal dblValin As Double, ByVal indexStart As Long) As Double()
        Dim dblSumTotals As New List(Of Double)
        Dim dblSumValue As Double = dblValin
        For i As Long = indexStart To dblValue.GetUpperBound(0)
            If dblValue(i) <> -901 Then
                dblSumValue = dblSumValue + dblValue(i)
                dblSumTotals.Add(dblSumValue)
            Else
                dblSumTotals.Add(-901)
            End If

        Next

        Return dblSumTotals.ToArray

    End Function

    ''' <summary>
    ''' Sum of the entries from indexStart to indexStop, starting from 0.
    ''' </summary>
    Private Function SummationTotal(ByVal dblValue() As Double, ByVal indexStart As Long, ByVal indexStop As Long) As Double
        Return SummationTallyBySeason(dblValue, 0.0#, indexStart, indexStop)
    End Function
    ''' <summary>
    ''' Adds the non-missing entries between the two indexes, both included, to initVal; initVal 10
    ''' with 2, −901, 3 over indexes 0 to 2 gives 15.
    ''' </summary>
    Private Function SummationTallyBySeason(ByVal dblValue() As Double, ByVal initVal As Double, ByVal indexStartSeason As Long, ByVal indexStopEndSeason As Long) As Double
        Dim dblSumValue As Double = initVal
        For i As Long = indexStartSeason To indexStopEndSeason
            If dblValue(i) <> -901 Then
                dblSumValue = dblSumValue + dblValue(i)
            End If
        Next
        Return dblSumValue
    End Function

    ''' <summary>
    ''' Rate-of-change settings; as a structure it is copied on assignment, and Clone returns a
    ''' boxed copy that callers unbox under Option Strict Off.
    ''' </summary>
    Public Structure typRateOfChangeSpec
        Implements ICloneable
        Public Property Value As Double
        Public Property Days As Integer
        Public Property ParmSelection As QZData.enuParmSelections
        Public Property CalcType As QZData.enuRecCalcTypes

        ''' <summary>
        ''' Returns default values: a value of 0, 0 days, and the enums at 0.
        ''' </summary>
        Public Shared Function CreateInstance() As typRateOfChangeSpec
            Return New typRateOfChangeSpec()
        End Function

        Public Function Clone() As Object Implements ICloneable.Clone
            Dim rhs As New typRateOfChangeSpec()
            rhs.Value = Value
            rhs.Days = Days
            rhs.ParmSelection = ParmSelection
            rhs.CalcType = CalcType
            Return rhs
        End Function

    End Structure
    ''' <summary>
    ''' Relationship record: a position, name and ID, with its own GeoQueryTags reference.
    ''' </summary>
    Public Structure Relationship
        Public Property index As Integer
        Public Property Name As String
        Public Property ID As Integer

        Public Property GeoQueryTags As GeoQueryTags

        ''' <summary>
        ''' Sets Name to an empty string, so that Name is not Nothing; GeoQueryTags stays Nothing.
        ''' </summary>
        Public Shared Function CreateInstance() As Relationship

            Dim Result As New Relationship()
            Result.Name = String.Empty
            Return Result
        End Function
    End Structure

End Class
