''' <summary>
''' Writes the results of a seasonal flow (Q) and stage (Z) analysis, held in an XML document, into
''' a DSS file through the HecDssFile wrapper, deleting old records before each write.
''' SetOutputCodes is the entry point. For each criterion element it runs a fixed sequence of
''' writers chosen by the analysis code. Each writer fills a typPathname, purges the matching
''' records found in the catalog table, then stores a regular time series with ZSRTS or paired data
''' with ZSPD. FillDSSCatRS must load the catalog, and HecDssFile, OutputSelections and the
''' write-only settings must be assigned, before SetOutputCodes runs. Pathnames are Structures, so
''' every assignment passes a copy, and writers freely change the d, e and f parts of the copy they
''' receive.
''' </summary>
Public Class clsDom2Dss

    Private mProjectName As String = ""
    Private mWorkingFolder As String = ""
    ''' <summary>
    ''' Set through HasStageData. When True, a Z series is written beside each Q series in the
    ''' extracts, differences, trials and annual values. AnnualSeasonalExtract can also force the Z
    ''' extract through its third argument when this is False.
    ''' </summary>
    Private mblnHasStageData As Boolean
    ''' <summary>
    ''' Set through HasRatingCurve and read only by PartC. When True, PartC swaps the second label
    ''' for the fixed text STAGE, and that text then makes every units lookup pick FEET or METERS.
    ''' </summary>
    Private mblnRatingCurve As Boolean
    ''' <summary>
    ''' Both labels are stored trimmed and cut to 64 characters by their setters. The first label
    ''' names the Q records. Through PartC, the second label names the Z records.
    ''' </summary>
    Private mDataLabel1 As String = ""
    Private mDataLabel2 As String = ""
    ''' <summary>
    ''' SetOutputCodes matches this code exactly, in spelling and case, against its Case list. Any
    ''' other value only raises a message box for each criterion.
    ''' </summary>
    Private mstrAnalysisCode As String = ""
    ''' <summary>
    ''' Catalog snapshot loaded by FillDSSCatRS, with columns RecNum, Tag and A to F. PurgeTSData
    ''' and PurgePPData filter it on A and B to find the records to delete, so it must be loaded
    ''' before any writer runs. No method in this class adds or removes rows after writes or
    ''' deletes, so purges see the file as it was when the catalog was last loaded.
    ''' </summary>
    Private mDatTable As DataTable ' catalog table of existing pathnames
    ''' <summary>
    ''' Selects the units: with True, a c part containing FLOW gets CMS and one containing STAGE
    ''' gets METERS. With False they get CFS and FEET.
    ''' </summary>
    Private mblnUseSI As Boolean
    ''' <summary>
    ''' Two plotting-position choices filled by SetPlotPostionOptions. The writers read element 1:
    ''' in WritePPOrdered it picks the formula, and in WriteDurationOptionValues a value from 0 to 5
    ''' picks the constant that QZData supplies.
    ''' </summary>
    Private mlngPPuserSetting(1) As QZData.enuPlotPosns
    ''' <summary>
    ''' When True, the QDEF and QDEFPZ branches also write ordered values and plotting positions
    ''' through WritePPOrdered. Their seasonal results are then named T5 instead of T3.
    ''' </summary>
    Public IsUserDefineFlowDuration As Boolean = False  ' default this to false
    ''' <summary>
    ''' Receives the statistic value written at the end of WriteDurationOptionValues. It starts at
    ''' the -901 missing marker and is never reset, so it keeps its last value whenever that method
    ''' writes nothing.
    ''' </summary>
    Public Property FlowDurationExceedanceResult As Double = -901.0
    ''' <summary>
    ''' Fixed en-US culture used for every numeric parse, so '.' is always the decimal mark and ','
    ''' a group separator whatever the machine locale. For example, '1,234.5' parses to 1234.5.
    ''' Dates are parsed separately with the invariant culture.
    ''' </summary>
    Private getCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

    ''' <summary>
    ''' PP1 goes into element 1, which WritePPOrdered and WriteDurationOptionValues read when they
    ''' compute plotting positions.
    ''' </summary>
    Public Sub SetPlotPostionOptions(ByVal PP0 As QZData.enuPlotPosns, ByVal PP1 As QZData.enuPlotPosns)

        mlngPPuserSetting(0) = PP0
        mlngPPuserSetting(1) = PP1

    End Sub

    ''' <summary>
    ''' Passed unchanged to ReverseLookupValues each time WriteDurationOptionValues looks up a
    ''' seasonal value or the average. It therefore governs how those lookups treat targets outside
    ''' the curve.
    ''' </summary>
    Public Property HandleOutOfRange0Or100 As Boolean = False

    ''' <summary>
    ''' The constant a in the plotting-position formula (i - a) / (n + 1 - 2a), used when neither
    ''' ppCalifornia nor ppMedian applies. With the default 0, rank 1 of 9 trials gives 1 / 10 =
    ''' 0.1. With 0.4 it gives 0.6 / 9.2, about 0.065.
    ''' </summary>
    Public PPGenConst As Double = 0.0 ' HEC 1602 or user defined

    ''' <summary>
    ''' True only when the catalog table exists and holds at least one row, so a DSS file with an
    ''' empty catalog also reports False.
    ''' </summary>
    Public Function IsDatTableInit() As Boolean

        Return Not IsNothing(mDatTable) AndAlso
            mDatTable.Rows.Count > 0

    End Function


    ''' <summary>
    ''' Must be assigned before SetOutputCodes runs, because nearly every writer reads its Enabled
    ''' flag. When Enabled is False, every output group is written. When it is True, each group is
    ''' written only if its own selection is enabled.
    ''' </summary>
    Public Property OutputSelections As OutputSelections = Nothing

    WriteOnly Property ProjectName() As String
        Set(ByVal value As String)
            mProjectName = value
        End Set

    End Property

    WriteOnly Property UseSI() As Boolean
        Set(ByVal value As Boolean)
            mblnUseSI = value
        End Set
    End Property

    WriteOnly Property WorkingFolder() As String
        Set(ByVal Value As String)
            mWorkingFolder = Value
        End Set
    End Property

    WriteOnly Property HasRatingCurve() As Boolean
        Set(ByVal Value As Boolean)
            mblnRatingCurve = Value
        End Set
    End Property

    WriteOnly Property HasStageData() As Boolean
        Set(ByVal Value As Boolean)
            mblnHasStageData = Value
        End Set
    End Property

    WriteOnly Property DataLabel1() As String
        Set(ByVal Value As String)
            ' The value is trimmed first and then cut, so a 70-character label keeps its first 64
            ' characters. A Nothing value fails at Trim.
            mDataLabel1 = Value.Trim
            If mDataLabel1.Length > 64 Then mDataLabel1 = mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length))
        End Set
    End Property

    WriteOnly Property DataLabel2() As String
        Set(ByVal Value As String)
            ' Same trim-then-cut rule as DataLabel1. PartC may still replace this label with STAGE
            ' when a rating curve is flagged.
            mDataLabel2 = Value.Trim
            If mDataLabel2.Length > 64 Then mDataLabel2 = mDataLabel2.Substring(0, Math.Min(64, mDataLabel2.Length))
        End Set
    End Property

    WriteOnly Property AnalysisCode() As String
        Set(ByVal value As String)
            ' Read once per criterion by the Select Case in SetOutputCodes. The PZ-suffixed codes
            ' also switch the exceedance work to Z and the second label.
            mstrAnalysisCode = value
        End Set
    End Property

    ' dll reference
    Public Property HecDssFile() As HecDssFile

    ''' <summary>
    ''' Six-part DSS pathname held as plain strings a to f. Because it is a Structure, assigning one
    ''' variable to another copies all six parts, and later edits to the copy leave the source
    ''' alone. SetOutputCodes relies on this each time it assigns pnbase to pnConst before a writer
    ''' changes pnConst.
    ''' </summary>
    Public Structure typPathname
         Implements ICloneable
        Dim a As String
        Dim b As String
        Dim c As String
        Dim d As String
        Dim e As String
        Dim f As String

        ''' <summary>
        ''' A plain New typPathname() leaves every part as Nothing. This factory sets each part to
        ''' an empty string, so callers can use Length, ToUpper, Replace and IndexOf on any part
        ''' without checking first.
        ''' </summary>
        Public Shared Function CreateInstance() As typPathname
            Return New typPathname() With
                {
                    .a = String.Empty,
                    .b = String.Empty,
                    .c = String.Empty,
                    .d = String.Empty,
                    .e = String.Empty,
                    .f = String.Empty
                }
        End Function

        ''' <summary>
        ''' Joins the parts with slashes, including a leading and a trailing one. Parts A1, B1, C1,
        ''' empty, 1DAY and F1 give /A1/B1/C1//1DAY/F1/.
        ''' </summary>
        Public Function ToString() As String
            Return String.Format("{0}{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{0}", "/", Me.a, Me.b, Me.c, Me.d, Me.e, Me.f)
        End Function

        ''' <summary>
        ''' Copies each part into a new instance. For a Structure of strings this equals a plain
        ''' assignment, so Clone and = are interchangeable in the callers.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return New typPathname() With
                {
                    .a = Me.a,
                    .b = Me.b,
                    .c = Me.c,
                    .d = Me.d,
                    .e = Me.e,
                    .f = Me.f
                }
        End Function
    End Structure

    ''' <summary>
    ''' Deletes the range-mode records for a pathname: the X3 - STATISTICAL RESULT and X2 - RANGE
    ''' variants, with e cleared, under every d the catalog lists for the same A and B.
    ''' WriteFreqAndRangeResult calls it when range lookup is off, so old range output does not stay
    ''' beside the new single statistic.
    ''' </summary>
    Private Sub PurgeRangeData(ByVal pnin As typPathname)

        Dim pnbase As typPathname = typPathname.CreateInstance()

        pnbase = CType(pnin.Clone(), typPathname)
        ' PurgePPData keeps e from the pathname it receives, so e is cleared here to match records
        ' stored by WritePPConst, which also clears e.
        pnbase.e = "" ' val1.val2
        pnbase.f = "X3 - STATISTICAL RESULT"

        PurgePPData(pnbase, 0, 0)

        pnbase.f = "X2 - RANGE"

        PurgePPData(pnbase, 0, 0)

    End Sub

    ''' <summary>
    ''' Entry point. It walks every criterion element and, by mstrAnalysisCode, writes that
    ''' criterion's extracts, differences, trials, seasonal results and exceedance curves. a and b
    ''' come from the criterion's attributes, while c, e and f are set for each output. After most
    ''' writer calls, a non-zero status ends the loop over criteria. HecDssFile, OutputSelections
    ''' and the catalog table must be set beforehand.
    ''' </summary>
    Sub SetOutputCodes(eltArrays As Xml.XmlElement, ByVal lngIoStat As Integer)
        '*******************************************************************************

        ' Purpose:  Put gridded data in dss file.

        '*******************************************************************************

        Dim eltCriterion As Xml.XmlElement
        Dim strAnalysis As String = ""
        Dim strDeltaVar As String = ""
        Dim datStartDate As Date, datEndDate As Date
        Dim pnbase As typPathname = typPathname.CreateInstance()
        Dim pnConst As typPathname = typPathname.CreateInstance()
        Dim eltChild As Xml.XmlElement

        ' Sets the PROGRAM option on the DSS file once, before any record of this run is written.
        Me.HecDssFile.ZSET("PROGRAM", "EFM")

        Dim lngIStat As Integer = 0

        ' GetElementsByTagName searches all descendants, so criterion elements at any depth under
        ' eltArrays are processed, in document order.
        For Each eltCriterion In eltArrays.GetElementsByTagName("criterion")

            ' The criterion's first child supplies the parmselection attribute used by the
            ' exceedance steps. DirectCast needs that child to be an element or absent, so a
            ' leading text or comment node would throw here.
            eltChild = DirectCast(eltCriterion.FirstChild, System.Xml.XmlElement)
            ' Parts a and b come from the qzdata and name attributes. Each is trimmed, cut to 64
            ' characters, and trimmed again at the end so the cut leaves no trailing blanks.
            pnbase.a = eltCriterion.GetAttribute("qzdata").Trim                 ' mid legend
            If pnbase.a.Length > 64 Then
                pnbase.a = pnbase.a.Substring(0, Math.Min(64, pnbase.a.Length))
                pnbase.a = pnbase.a.TrimEnd()
            End If
            pnbase.b = eltCriterion.GetAttribute("name").Trim
            If pnbase.b.Length > 64 Then
                pnbase.b = pnbase.b.Substring(0, Math.Min(64, pnbase.b.Length))
                pnbase.b = pnbase.b.TrimEnd()
            End If
            ' d is cleared so nothing from the previous criterion carries over. The purge routines
            ' take d from catalog rows, and the paired-data writers set d themselves.
            pnbase.d = ""

            ' Each code selects a fixed order of writes. In the codes ending in PZ, the exceedance
            ' steps use Z and the second label in place of Q and the first label.
            Select Case mstrAnalysisCode

                Case "QPEN"

                    ' Gate pattern used throughout: with OutputSelections disabled everything is
                    ' written, and otherwise only an enabled seasonal-extract selection allows
                    ' this block.
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalExtract).Enabled Then

                        ' c takes the first label, at most 64 characters, and e is 1DAY for every
                        ' daily series written in this branch.
                        pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                        pnbase.e = "1DAY"
                        pnbase.f = "T1 - SEASONAL EXTRACTS"
                        ' The assignment copies the Structure, so WriteObserved may change pnConst
                        ' without disturbing pnbase, which the next block reuses.
                        pnConst = pnbase
                        WriteObserved(eltCriterion.GetElementsByTagName("season"), pnConst, "Q", False, lngIStat)
                        ' Exit For leaves the criterion loop entirely, so later criteria are not
                        ' written once a write reports a non-zero status.
                        If lngIStat <> 0 Then Exit For

                        If mblnHasStageData Then
                            ' PartC supplies the second label, or STAGE when a rating curve is
                            ' flagged.
                            pnbase.c = PartC(mDataLabel2, 64)
                            pnConst = pnbase
                            WriteObserved(eltCriterion.GetElementsByTagName("season"), pnConst, "Z", False, lngIStat)
                            If lngIStat <> 0 Then Exit For
                        End If

                    End If

                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then

                        pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                        pnbase.e = "1DAY"
                        pnbase.f = "T2 - SEASONAL RESULTS"
                        pnConst = pnbase
                        ' The span runs from the first value element of the first season to the
                        ' last value element of the last season. The purge and the constant result
                        ' below both use it.
                        GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                        ' Existing seasonal-result records for this A and B are deleted before the
                        ' constant series is stored over them.
                        PurgeTSData(pnConst, datStartDate, datEndDate)
                        ' ResultTSConst repeats the criterion's single result value for every day
                        ' of the span.
                        ResultTSConst(DirectCast(eltCriterion.SelectSingleNode("result"), Xml.XmlElement), pnConst, "Q", datStartDate, datEndDate, lngIStat)
                        If lngIStat <> 0 Then Exit For

                        If mblnHasStageData Then
                            pnbase.c = PartC(mDataLabel2, 64)
                            pnConst = pnbase
                            GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                            PurgeTSData(pnConst, datStartDate, datEndDate)
                            ResultTSConst(DirectCast(eltCriterion.SelectSingleNode("result"), Xml.XmlElement), pnConst, "Z", datStartDate, datEndDate, lngIStat)
                            If lngIStat <> 0 Then Exit For
                        End If

                    End If

                ' QPEF and QPEFPZ write extracts, per-season peaks as seasonal results, then a
                ' frequency curve plus range or statistic output for Q or Z.
                Case "QPEF", "QPEFPZ"

                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalExtract).Enabled Then

                        pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                        pnbase.e = "1DAY"
                        pnbase.f = "T1 - SEASONAL EXTRACTS"
                        pnConst = pnbase
                        WriteObserved(eltCriterion.GetElementsByTagName("season"), pnConst, "Q", False, lngIStat)
                        If lngIStat <> 0 Then Exit For

                        If mblnHasStageData Then
                            pnbase.c = PartC(mDataLabel2, 64)
                            pnConst = pnbase
                            WriteObserved(eltCriterion.GetElementsByTagName("season"), pnConst, "Z", False, lngIStat)
                            If lngIStat <> 0 Then Exit For
                        End If

                    End If

                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then

                        pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                        pnbase.e = "1DAY"
                        pnbase.f = "T2 - SEASONAL RESULTS"
                        pnConst = pnbase
                        ' Here the seasonal result is each season's peak child, one value per
                        ' season, instead of a constant over the span.
                        SeasTSConst(eltCriterion.GetElementsByTagName("season"), pnConst, "Q", "peak", lngIStat)
                        If lngIStat <> 0 Then Exit For

                        If mblnHasStageData Then
                            pnbase.c = PartC(mDataLabel2, 64)
                            pnConst = pnbase
                            SeasTSConst(eltCriterion.GetElementsByTagName("season"), pnConst, "Z", "peak", lngIStat)
                            If lngIStat <> 0 Then Exit For
                        End If

                    End If

                    ' For QPEFPZ, strLabel and strDeltaVar switch to the second label and Z. Both
                    ' feed the curve's c part and the range/statistic writer.
                    Dim strLabel As String = mDataLabel1
                    strDeltaVar = "Q"
                    If mstrAnalysisCode = "QPEFPZ" Then
                        strDeltaVar = "Z"
                        strLabel = mDataLabel2
                    End If

                    If Not IsNothing(eltCriterion) Then
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled Then

                            strAnalysis = "FREQ"
                            ' A non-empty parmselection on the criterion's first child overrides
                            ' the Q or Z choice. Its lower-cased text names the child element that
                            ' holds the curve values.
                            If eltChild.GetAttribute("parmselection") <> "" Then strDeltaVar = eltChild.GetAttribute("parmselection")
                            ' FREQ- plus at most 59 label characters keeps c within 64: a
                            ' 70-character label gives 5 + 59 = 64.
                            pnbase.c = "FREQ-" & Microsoft.VisualBasic.IIf(strLabel.Length > 59, strLabel.Substring(0, Math.Min(59, strLabel.Length)), strLabel)
                            pnbase.f = "X1 - FREQUENCY CURVE"
                            pnConst = pnbase
                            ' WriteFreq2 sets d and e on pnConst only, so pnbase still has the d
                            ' and e that were set earlier in this case.
                            WriteFreq2(DirectCast(eltCriterion.SelectSingleNode("freqanalysis"), Xml.XmlElement), pnConst, strAnalysis, strDeltaVar, lngIStat)
                            If lngIStat <> 0 Then Exit For

                        End If
                    End If

                    If Not IsNothing(eltCriterion) Then
                        strAnalysis = "FREQ"
                        ' Writes either the range and X3 statistic or the single X2 statistic,
                        ' depending on the analysis element's israngelookup flag, and purges the
                        ' other mode's records. pnbase goes in by value, so the changes it makes
                        ' to c and f do not come back.
                        lngIStat = CInt(WriteFreqAndRangeResult(eltCriterion, pnbase, strAnalysis, strLabel, strDeltaVar))
                        If lngIStat <> 0 Then Exit For
                    End If

                ' QPED and QPEDPZ write extracts and then a duration curve with range or statistic
                ' output. No seasonal-result series is written here.
                Case "QPED", "QPEDPZ"

                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalExtract).Enabled Then

                        pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                        pnbase.e = "1DAY"
                        pnbase.f = "T1 - SEASONAL EXTRACTS"
                        pnConst = pnbase
                        WriteObserved(eltCriterion.GetElementsByTagName("season"), pnConst, "Q", False, lngIStat)
                        If lngIStat <> 0 Then Exit For

                        If mblnHasStageData Then
                            pnbase.c = PartC(mDataLabel2, 64)
                            pnConst = pnbase
                            WriteObserved(eltCriterion.GetElementsByTagName("season"), pnConst, "Z", False, lngIStat)
                            If lngIStat <> 0 Then Exit For
                        End If

                    End If

                    Dim strLabel As String = mDataLabel1
                    strDeltaVar = "Q"
                    If mstrAnalysisCode = "QPEDPZ" Then
                        strDeltaVar = "Z"
                        strLabel = mDataLabel2
                    End If

                    If Not IsNothing(eltCriterion) Then
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled Then

                            strAnalysis = "DUR"
                            If eltChild.GetAttribute("parmselection") <> "" Then strDeltaVar = eltChild.GetAttribute("parmselection")
                            ' DUR- plus at most 60 label characters also caps c at 64.
                            pnbase.c = "DUR-" & Microsoft.VisualBasic.IIf(strLabel.Length > 60, strLabel.Substring(0, Math.Min(60, strLabel.Length)), strLabel)
                            pnbase.f = "X1 - DURATION CURVE"
                            pnConst = pnbase
                            WriteFreq2(DirectCast(eltCriterion.SelectSingleNode("duranalysis"), Xml.XmlElement), pnConst, strAnalysis, strDeltaVar, lngIStat)
                            If lngIStat <> 0 Then Exit For

                        End If
                    End If

                    If Not IsNothing(eltCriterion) Then
                        strAnalysis = "DUR"
                        lngIStat = CInt(WriteFreqAndRangeResult(eltCriterion, pnbase, strAnalysis, strLabel, strDeltaVar))
                        If lngIStat <> 0 Then Exit For
                    End If

                ' QCENPQ writes the extracts, then a difference series under a -DIF name, then
                ' annual seasonal results. The Q extract is written whenever the selection allows,
                ' and Z only with stage data.
                Case "QCENPQ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    ' AnnualSeasonalExtract takes pnbase by value and returns a Long status, which
                    ' CInt narrows to the Integer status checked here.
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, False))
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T2 - DIFFERENCE"
                    ' 60 label characters plus -DIF keeps c at 64 at most.
                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 60, mDataLabel1.Substring(0, Math.Min(60, mDataLabel1.Length)), mDataLabel1) & "-DIF"
                    pnConst = pnbase
                    WriteDeltas(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat)
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T3 - SEASONAL RESULTS"
                    pnConst = pnbase
                    ' Seasonal results are purged under both labels before WriteAnnuals2 rewrites
                    ' them, because WriteAnnuals2 writes the first label and, with stage data, the
                    ' second.
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    pnConst.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    pnConst.c = PartC(mDataLabel2, 64)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        ' WriteAnnuals2 sets c and e itself, so only a, b and f of pnConst matter
                        ' for its pathnames.
                        WriteAnnuals2(DirectCast(eltCriterion.SelectSingleNode("annual"), Xml.XmlElement), pnConst, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                ' QCENPZ passes True as the fourth argument, so the extracts swap the value and
                ' value2 elements. The difference series takes its name from the second label.
                Case "QCENPZ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, True))
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T2 - DIFFERENCE"
                    pnbase.c = PartC(mDataLabel2, 60) & "-DIF"
                    pnConst = pnbase
                    WriteDeltas(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat)
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T3 - SEASONAL RESULTS"
                    pnConst = pnbase
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    pnConst.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    pnConst.c = PartC(mDataLabel2, 64)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        WriteAnnuals2(DirectCast(eltCriterion.SelectSingleNode("annual"), Xml.XmlElement), pnConst, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                ' QCEFPQ adds, after the annual results, a frequency curve and a single X2
                ' statistic written directly by WritePPConst, without the range handling.
                Case "QCEFPQ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, False))
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T2 - DIFFERENCE"
                    ' Clone has the same effect here as the plain assignment used in the other
                    ' branches.
                    pnConst = CType(pnbase.Clone(), typPathname)
                    pnConst.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 60, mDataLabel1.Substring(0, Math.Min(60, mDataLabel1.Length)), mDataLabel1) & "-DIF"
                    WriteDeltas(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat)
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T3 - SEASONAL RESULTS"
                    pnConst = CType(pnbase.Clone(), typPathname)
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    pnConst.c = PartC(mDataLabel2, 64)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        WriteAnnuals2(DirectCast(eltCriterion.SelectSingleNode("annual"), Xml.XmlElement), pnConst, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                    If Not IsNothing(eltCriterion) Then
                        strAnalysis = "FREQ"
                        strDeltaVar = "Q"
                        If eltChild.GetAttribute("parmselection") <> "" Then strDeltaVar = eltChild.GetAttribute("parmselection")
                        pnConst = CType(pnbase.Clone(), typPathname)
                        ' The curve's c is FREQ- followed by pnbase.c, which at this point is
                        ' still the first label set at the top of this case.
                        pnConst.c = String.Format("{0}-{1}", "FREQ", pnbase.c)
                        pnConst.f = "X1 - FREQUENCY CURVE"
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled Then
                            WriteFreq2(DirectCast(eltCriterion.SelectSingleNode("freqanalysis"), Xml.XmlElement), pnConst, strAnalysis, strDeltaVar, lngIStat)
                        End If
                        If lngIStat <> 0 Then Exit For
                    End If

                    If Not IsNothing(eltCriterion) Then
                        pnConst = CType(pnbase.Clone(), typPathname)
                        ' The statistic goes straight to WritePPConst under X2 - STATISTICAL
                        ' RESULT, so this branch never writes X2 - RANGE or X3 records and never
                        ' purges them.
                        pnConst.c = "FREQ-" & Microsoft.VisualBasic.IIf(mDataLabel1.Length > 59, mDataLabel1.Substring(0, Math.Min(59, mDataLabel1.Length)), mDataLabel1)
                        pnConst.f = "X2 - STATISTICAL RESULT"
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceStatisticalResults).Enabled Then
                            WritePPConst(eltCriterion, pnConst, strAnalysis, strDeltaVar, lngIStat)
                        End If
                        If lngIStat <> 0 Then Exit For
                    End If

                ' QCEFPZ follows QCEFPQ with swapped extracts and with Z and the second label for
                ' the difference, curve and statistic names.
                Case "QCEFPZ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, True))
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T2 - DIFFERENCE"
                    pnbase.c = PartC(mDataLabel2, 60) & "-DIF"
                    pnConst = pnbase
                    WriteDeltas(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat)
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T3 - SEASONAL RESULTS"
                    pnConst = pnbase
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    pnConst.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    pnConst.c = PartC(mDataLabel2, 64)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        WriteAnnuals2(DirectCast(eltCriterion.SelectSingleNode("annual"), Xml.XmlElement), pnConst, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                    If Not IsNothing(eltCriterion) Then
                        strAnalysis = "FREQ"
                        strDeltaVar = "Z"
                        If eltChild.GetAttribute("parmselection") <> "" Then strDeltaVar = eltChild.GetAttribute("parmselection")
                        ' c is rebuilt from the second label cut to 59 characters, so FREQ- plus
                        ' the label stays within 64.
                        pnbase.c = "FREQ-" & PartC(mDataLabel2, 59)
                        pnbase.f = "X1 - FREQUENCY CURVE"
                        pnConst = pnbase
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled Then
                            WriteFreq2(DirectCast(eltCriterion.SelectSingleNode("freqanalysis"), Xml.XmlElement), pnConst, strAnalysis, strDeltaVar, lngIStat)
                        End If
                        If lngIStat <> 0 Then Exit For
                    End If

                    If Not IsNothing(eltCriterion) Then
                        pnbase.c = "FREQ-" & PartC(mDataLabel2, 59)
                        pnbase.f = "X2 - STATISTICAL RESULT"
                        pnConst = pnbase
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceStatisticalResults).Enabled Then
                            WritePPConst(eltCriterion, pnConst, strAnalysis, strDeltaVar, lngIStat)
                        End If
                        If lngIStat <> 0 Then Exit For
                    End If

                ' QDEN writes the extracts, the trial statistics under base f T2, and one
                ' seasonal-result point taken from the criterion's result element.
                Case "QDEN"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, False))
                    If lngIStat <> 0 Then Exit For

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    ' WriteTrials appends a statistic suffix to this f, giving names such as T2 -
                    ' MEANS.
                    pnbase.f = "T2"
                    pnConst = pnbase
                    WriteTrials(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, "")
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T3 - SEASONAL RESULTS"
                    pnConst = pnbase
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        ' ResultTSPoint writes a single value dated from the result element. When
                        ' the result has no date, the first annual value supplies both date and
                        ' value.
                        ResultTSPoint(DirectCast(eltCriterion.SelectSingleNode("result"), Xml.XmlElement), pnConst, "Q", datStartDate, datEndDate, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                Case "QDENPZ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    ' QDENPZ passes True as the third argument, which forces the Z extract even
                    ' when no stage data was flagged.
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, True, False))
                    If lngIStat <> 0 Then Exit For

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.f = "T2"
                    pnConst = pnbase
                    WriteTrials(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, "")
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T3 - SEASONAL RESULTS"
                    pnConst = pnbase
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        ResultTSPoint(DirectCast(eltCriterion.SelectSingleNode("result"), Xml.XmlElement), pnConst, "Z", datStartDate, datEndDate, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                ' QDEF and QDEFPZ write extracts, trials, per-season result points and a frequency
                ' curve with range or statistic output, optionally adding the ordered and
                ' plotting-position series.
                Case "QDEF", "QDEFPZ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, False))
                    If lngIStat <> 0 Then Exit For

                    Dim strLabel As String = mDataLabel1
                    strDeltaVar = "Q"
                    If mstrAnalysisCode = "QDEFPZ" Then
                        strDeltaVar = "Z"
                        strLabel = mDataLabel2
                    End If

                    ' Trials take the label that matches strDeltaVar. Passing strDeltaVar as the
                    ' override forces the Z branch for QDEFPZ, while Q still lets each parent's
                    ' parmselection decide.
                    pnbase.c = Microsoft.VisualBasic.IIf(strLabel.Length > 64, strLabel.Substring(0, Math.Min(64, strLabel.Length)), strLabel)
                    pnbase.f = "T2"
                    pnConst = pnbase
                    WriteTrials(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, strDeltaVar)
                    ' With a user-defined flow duration, ordered values and plotting positions are
                    ' written as well. Both writers change pnConst.f, which does no harm because
                    ' pnbase is copied again below.
                    If IsUserDefineFlowDuration Then WritePPOrdered(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, strDeltaVar)
                    If lngIStat <> 0 Then Exit For

                    ' In that mode WritePPOrdered's output already holds the T3 and T4 names, so
                    ' the seasonal results go to T5.
                    If IsUserDefineFlowDuration Then
                        pnbase.f = "T5 - SEASONAL RESULTS"
                    Else
                        pnbase.f = "T3 - SEASONAL RESULTS"
                    End If
                    pnConst = pnbase
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        ' SeasTSPoint reads each season's result/val1 for Q, or result/val2 for
                        ' anything else.
                        SeasTSPoint(eltCriterion.GetElementsByTagName("season"), pnConst, strDeltaVar, "result", lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                    If Not IsNothing(eltCriterion) Then
                        strAnalysis = "FREQ"
                        ' An absent or empty parmselection keeps the Q or Z chosen from the
                        ' analysis code.
                        If eltChild.HasAttribute("parmselection") AndAlso eltChild.GetAttribute("parmselection").Length > 0 Then strDeltaVar = eltChild.GetAttribute("parmselection")
                        pnbase.c = "FREQ-" & Microsoft.VisualBasic.IIf(strLabel.Length > 59, strLabel.Substring(0, Math.Min(59, strLabel.Length)), strLabel)
                        pnbase.f = "X1 - FREQUENCY CURVE"
                        pnConst = pnbase
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled Then
                            WriteFreq2(DirectCast(eltCriterion.SelectSingleNode("freqanalysis"), Xml.XmlElement), pnConst, strAnalysis, strDeltaVar, lngIStat)
                        End If
                        If lngIStat <> 0 Then Exit For
                    End If

                    If Not IsNothing(eltCriterion) Then
                        ' strAnalysis was set to FREQ just above. eltCriterion from the loop is
                        ' never Nothing, so that assignment always runs before this call.
                        lngIStat = CInt(WriteFreqAndRangeResult(eltCriterion, pnbase, strAnalysis, strLabel, strDeltaVar))
                        If lngIStat <> 0 Then Exit For
                    End If

                ' QDED and QDEDPZ write extracts and trials, then either the user-defined duration
                ' values or a duration curve with range or statistic output.
                Case "QDED", "QDEDPZ"

                    Dim strLabel As String = mDataLabel1
                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, False))
                    If lngIStat <> 0 Then Exit For

                    strDeltaVar = "Q"
                    If mstrAnalysisCode = "QDEDPZ" Then
                        strDeltaVar = "Z"
                        strLabel = mDataLabel2
                    End If

                    pnbase.c = Microsoft.VisualBasic.IIf(strLabel.Length > 64, strLabel.Substring(0, Math.Min(64, strLabel.Length)), strLabel)
                    pnbase.f = "T2"
                    pnConst = pnbase
                    WriteTrials(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, strDeltaVar)
                    If lngIStat <> 0 Then Exit For

                    ' When the duration element carries isflowdurationoption set to true, one
                    ' user-defined duration value per season replaces the duration curve and the
                    ' range/statistic output.
                    Dim eltDurAnalysis As Xml.XmlElement = DirectCast(eltCriterion.SelectSingleNode("duranalysis"), Xml.XmlElement)
                    ' The HasAttribute check keeps CBool from seeing an empty string. CBool
                    ' accepts True or False text and numeric text.
                    If Not IsNothing(eltCriterion) AndAlso Not IsNothing(eltDurAnalysis) AndAlso
                        eltDurAnalysis.HasAttribute("isflowdurationoption") AndAlso
                        CBool(eltDurAnalysis.GetAttribute("isflowdurationoption")) Then

                        ' pnConst still carries the trial label in c and the f last set by
                        ' WriteTrials. WriteDurationOptionValues sets its own f values and builds
                        ' FREQ-<c>-DUR from that c.
                        WriteDurationOptionValues(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, strDeltaVar)

                    Else

                        If Not IsNothing(eltCriterion) Then
                            strAnalysis = "DUR"
                            If eltChild.GetAttribute("parmselection") <> "" Then strDeltaVar = eltChild.GetAttribute("parmselection")
                            pnbase.c = "DUR-" & Microsoft.VisualBasic.IIf(strLabel.Length > 60, strLabel.Substring(0, Math.Min(60, strLabel.Length)), strLabel)
                            pnbase.f = "X1 - DURATION CURVE"
                            pnConst = pnbase
                            If Not OutputSelections.Enabled OrElse
                                OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled Then
                                WriteFreq2(DirectCast(eltCriterion.SelectSingleNode("duranalysis"), Xml.XmlElement), pnConst, strAnalysis, strDeltaVar, lngIStat)
                            End If
                            If lngIStat <> 0 Then Exit For
                        End If

                        If Not IsNothing(eltCriterion) Then
                            lngIStat = CInt(WriteFreqAndRangeResult(eltCriterion, pnbase, strAnalysis, strLabel, strDeltaVar))
                            If lngIStat <> 0 Then Exit For
                        End If

                    End If

                ' QBENPQ writes trials first under T2, then the difference as T3 and seasonal
                ' results as T4, one step later in numbering than the QCEN codes.
                Case "QBENPQ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, False))
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T2"
                    pnConst = pnbase
                    WriteTrials(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, "")
                    If lngIStat <> 0 Then Exit For

                    ' The difference name reuses pnbase, whose f WriteTrials never touched,
                    ' because WriteTrials received the pnConst copy.
                    pnbase.f = "T3 - DIFFERENCE"
                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 60, mDataLabel1.Substring(0, Math.Min(60, mDataLabel1.Length)), mDataLabel1) & "-DIF"
                    pnConst = pnbase
                    WriteDeltas(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat)
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T4 - SEASONAL RESULTS"
                    pnConst = pnbase
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    pnConst.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    pnConst.c = PartC(mDataLabel2, 64)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        WriteAnnuals2(DirectCast(eltCriterion.SelectSingleNode("annual"), Xml.XmlElement), pnConst, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                ' QBENPZ mirrors QBENPQ but names the trials and differences from the second label
                ' and swaps the extract elements.
                Case "QBENPZ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, True))

                    pnbase.c = PartC(mDataLabel2, 64)
                    pnbase.f = "T2"
                    pnConst = pnbase
                    WriteTrials(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, "")
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T3 - DIFFERENCE"
                    pnbase.c = PartC(mDataLabel2, 60) & "-DIF"
                    pnConst = pnbase
                    WriteDeltas(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat)
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T4 - SEASONAL RESULTS"
                    pnConst = pnbase
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    pnConst.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    pnConst.c = PartC(mDataLabel2, 64)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        WriteAnnuals2(DirectCast(eltCriterion.SelectSingleNode("annual"), Xml.XmlElement), pnConst, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                ' QBEFPQ adds a frequency curve and a single X2 statistic to the QBENPQ sequence.
                Case "QBEFPQ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, False))

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.f = "T2"
                    pnConst = pnbase
                    WriteTrials(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, "")
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T3 - DIFFERENCE"
                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 60, mDataLabel1.Substring(0, Math.Min(60, mDataLabel1.Length)), mDataLabel1) & "-DIF"
                    pnConst = pnbase
                    WriteDeltas(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat)
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T4 - SEASONAL RESULTS"
                    pnConst = pnbase
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    pnConst.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    pnConst.c = PartC(mDataLabel2, 64)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        WriteAnnuals2(DirectCast(eltCriterion.SelectSingleNode("annual"), Xml.XmlElement), pnConst, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                    If Not IsNothing(eltCriterion) Then
                        strAnalysis = "FREQ"
                        strDeltaVar = "Q"
                        If eltChild.GetAttribute("parmselection") <> "" Then strDeltaVar = eltChild.GetAttribute("parmselection")
                        ' FREQ- plus the first label cut to 59 characters, at most 64 in all.
                        pnbase.c = "FREQ-" & Microsoft.VisualBasic.IIf(mDataLabel1.Length > 59, mDataLabel1.Substring(0, Math.Min(59, mDataLabel1.Length)), mDataLabel1)
                        pnbase.f = "X1 - FREQUENCY CURVE"
                        pnConst = pnbase
                        WriteFreq2(DirectCast(eltCriterion.SelectSingleNode("freqanalysis"), Xml.XmlElement), pnConst, strAnalysis, strDeltaVar, lngIStat)
                        If lngIStat <> 0 Then Exit For
                    End If

                    If Not IsNothing(eltCriterion) Then
                        pnbase.c = "FREQ-" & Microsoft.VisualBasic.IIf(mDataLabel1.Length > 59, mDataLabel1.Substring(0, Math.Min(59, mDataLabel1.Length)), mDataLabel1)
                        pnbase.f = "X2 - STATISTICAL RESULT"
                        pnConst = pnbase
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceStatisticalResults).Enabled Then
                            WritePPConst(eltCriterion, pnConst, strAnalysis, strDeltaVar, lngIStat)
                        End If
                        If lngIStat <> 0 Then Exit For
                    End If

                ' QBEFPZ mirrors QBEFPQ with the second label and Z for every name after the
                ' extracts.
                Case "QBEFPZ"

                    pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    pnbase.e = "1DAY"
                    lngIStat = CInt(AnnualSeasonalExtract(eltCriterion, pnbase, False, True))

                    pnbase.c = PartC(mDataLabel2, 64)
                    pnbase.f = "T2"
                    pnConst = pnbase
                    WriteTrials(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat, "")
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T3 - DIFFERENCE"
                    pnbase.c = PartC(mDataLabel2, 60) & "-DIF"
                    pnConst = pnbase
                    WriteDeltas(eltCriterion.GetElementsByTagName("season"), pnConst, lngIStat)
                    If lngIStat <> 0 Then Exit For

                    pnbase.f = "T4 - SEASONAL RESULTS"
                    pnConst = pnbase
                    GetTSDates(eltCriterion.GetElementsByTagName("season"), "value", datStartDate, datEndDate)
                    pnConst.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    pnConst.c = PartC(mDataLabel2, 64)
                    PurgeTSData(pnConst, datStartDate, datEndDate)
                    If Not OutputSelections.Enabled OrElse
                        OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then
                        WriteAnnuals2(DirectCast(eltCriterion.SelectSingleNode("annual"), Xml.XmlElement), pnConst, lngIStat)
                    End If
                    If lngIStat <> 0 Then Exit For

                    If Not IsNothing(eltCriterion) Then
                        strAnalysis = "FREQ"
                        strDeltaVar = "Z"
                        If eltChild.GetAttribute("parmselection") <> "" Then strDeltaVar = eltChild.GetAttribute("parmselection")
                        pnbase.c = "FREQ-" & PartC(mDataLabel2, 59)
                        pnbase.f = "X1 - FREQUENCY CURVE"
                        pnConst = pnbase
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceCurves).Enabled Then
                            WriteFreq2(DirectCast(eltCriterion.SelectSingleNode("freqanalysis"), Xml.XmlElement), pnConst, strAnalysis, strDeltaVar, lngIStat)
                        End If
                        If lngIStat <> 0 Then Exit For
                    End If

                    If Not IsNothing(eltCriterion) Then
                        pnbase.c = "FREQ-" & PartC(mDataLabel2, 59)
                        pnbase.f = "X2 - STATISTICAL RESULT"
                        pnConst = pnbase
                        If Not OutputSelections.Enabled OrElse
                            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceStatisticalResults).Enabled Then
                            WritePPConst(eltCriterion, pnConst, strAnalysis, strDeltaVar, lngIStat)
                        End If
                        If lngIStat <> 0 Then Exit For
                    End If

                ' An unrecognised code shows a message box for each criterion and writes nothing,
                ' and the loop moves on to the next criterion.
                Case Else

                    System.Windows.Forms.MessageBox.Show("DSS output - Analysis type not recognized", System.Windows.Forms.Application.ProductName)

            End Select

        Next eltCriterion

        lngIoStat = lngIStat

    End Sub

    ''' <summary>
    ''' Writes the T1 seasonal extracts for one criterion on a clone of pnbase. Q is written
    ''' whenever the selection allows, and Z when stage data exists or OverRideZValue is True.
    ''' blnSwitchRoles goes to WriteObserved, which then reads value2 for Q and value for Z. Returns
    ''' the status of the last write, or 0 when the extract selection is off.
    ''' </summary>
    Private Function AnnualSeasonalExtract(ByVal elt As System.Xml.XmlElement, ByVal pnbase As typPathname, Optional ByVal OverRideZValue As Boolean = False, Optional ByRef blnSwitchRoles As Boolean = False) As Long

        Dim lngIStat As Long = 0

        If Not OutputSelections.Enabled OrElse
                OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalExtract).Enabled Then

            ' The clone keeps the caller's pathname untouched while f and then c change for the Q
            ' and Z writes.
            Dim pnT1 As typPathname = CType(pnbase.Clone(), typPathname)
            pnT1.f = "T1 - SEASONAL EXTRACTS"
            WriteObserved(elt.GetElementsByTagName("season"), pnT1, "Q", blnSwitchRoles, lngIStat)

            ' The Z extract reuses the clone with c replaced by PartC's second label. The Z status
            ' overwrites the Q status.
            If mblnHasStageData OrElse OverRideZValue = True Then
                pnT1.c = PartC(mDataLabel2, 64)
                WriteObserved(elt.GetElementsByTagName("season"), pnT1, "Z", blnSwitchRoles, lngIStat)
            End If

        End If

        Return lngIStat

    End Function

    ''' <summary>
    ''' Writes the exceedance statistic output for FREQ or DUR in one of two modes, chosen by the
    ''' analysis element's israngelookup attribute. Range mode stores X2 - RANGE and X3 -
    ''' STATISTICAL RESULT and purges the plain X2 statistic. The other mode purges both range names
    ''' and stores X2 - STATISTICAL RESULT. Returns the status of the last write.
    ''' </summary>
    Private Function WriteFreqAndRangeResult(ByVal elt As System.Xml.XmlElement,
                                             ByVal pnbase As typPathname,
                                             ByVal strAnalysis As String,
                                             ByVal strLabel As String,
                                             ByVal strDeltaVar As String) As Long

        Dim eltCriterion As System.Xml.XmlElement
        Dim pnT2 As typPathname = typPathname.CreateInstance()
        Dim lngIStat As Long = 0

        ' The analysis element is duranalysis for DUR and freqanalysis otherwise. It must exist,
        ' because its attributes are read unconditionally.
        If strAnalysis = "DUR" Then
            eltCriterion = DirectCast(elt.SelectSingleNode("duranalysis"), System.Xml.XmlElement)
        Else
            eltCriterion = DirectCast(elt.SelectSingleNode("freqanalysis"), System.Xml.XmlElement)
        End If

        ' c becomes the analysis code, a dash and at most 60 label characters. For DUR and a
        ' 70-character label that is 4 + 60 = 64 characters.
        pnbase.c = String.Format("{0}-{1}", strAnalysis,
                 Microsoft.VisualBasic.IIf(strLabel.Length > 60,
                                           strLabel.Substring(0, Math.Min(60, strLabel.Length)),
                                           strLabel))
        ' Range mode applies only when the attribute is present and Convert.ToBoolean reads it as
        ' true.
        If eltCriterion.HasAttribute("israngelookup") AndAlso Convert.ToBoolean(eltCriterion.GetAttribute("israngelookup")) Then

            pnbase.f = "X2 - RANGE"
            ' Each output gets a fresh clone, because WritePPConst clears d and e on the pathname
            ' it receives.
            pnT2 = CType(pnbase.Clone(), typPathname)

            If Not OutputSelections.Enabled OrElse
                OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceRanges).Enabled Then

                WritePPConst(elt, pnT2, strAnalysis, strDeltaVar, lngIStat)

            End If

            ' The statistic and the purge run only if no error was reported so far. When the range
            ' write was skipped by the selections, the status is still 0 and they run.
            If lngIStat = 0 Then

                If Not OutputSelections.Enabled OrElse
                   OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceStatisticalResults).Enabled Then

                    pnbase.f = "X3 - STATISTICAL RESULT"
                    pnT2 = CType(pnbase.Clone(), typPathname)
                    WritePPConst(elt, pnT2, strAnalysis, strDeltaVar, lngIStat)

                End If

                ' pnT2 is either the X3 clone, whose d and e WritePPConst has cleared, or the X2 -
                ' RANGE clone. Setting f gives the plain statistic's name, and PurgePPData deletes
                ' it under every d the catalog lists.
                pnT2.f = "X2 - STATISTICAL RESULT"
                PurgePPData(pnT2, 0, 0) ' current lookup value have to sent first


            End If

        Else

            ' so empty range or x2 are removed
            pnbase.f = "X2 - STATISTICAL RESULT"
            ' Range records are removed before the single statistic is written, so turning
            ' israngelookup off leaves no earlier range output behind.
            PurgeRangeData(CType(pnbase.Clone(), typPathname))

            pnT2 = CType(pnbase.Clone(), typPathname)
            If Not OutputSelections.Enabled OrElse
               OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.ExceedanceStatisticalResults).Enabled Then

                WritePPConst(elt, pnT2, strAnalysis, strDeltaVar, lngIStat)

            End If


        End If

        Return lngIStat

    End Function

    ''' <summary>
    ''' Returns the data span: the date of the first named element in the first season and of the
    ''' last named element in the last season. strNodeName is value for Q or value2 for Z. The list
    ''' must hold at least one season, and the first and last seasons must each contain such an
    ''' element, or the attribute reads throw. The dates are returned without the one-day shift the
    ''' writers apply.
    ''' </summary>
    Private Sub GetTSDates(ByVal eltsSeasons As System.Xml.XmlNodeList, ByRef strNodeName As String, ByRef datStarting As Date, ByRef datEnding As Date)
        '*******************************************************************************
        ' Purpose:  Get trueStart and trueEnd.

        Dim eltsDeltas As System.Xml.XmlNodeList
        Dim eltDelta As Xml.XmlElement
        Dim eltSeason As Xml.XmlElement


        eltSeason = DirectCast(eltsSeasons.Item(0), Xml.XmlElement)
        eltsDeltas = eltSeason.GetElementsByTagName(strNodeName)
        eltDelta = DirectCast(eltsDeltas.Item(0), Xml.XmlElement)
        ' Dates are parsed with the invariant culture, independent of the en-US culture used for
        ' numbers.
        datStarting = Date.Parse(eltDelta.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture)

        eltSeason = DirectCast(eltsSeasons.Item(eltsSeasons.Count - 1), Xml.XmlElement)
        eltsDeltas = eltSeason.GetElementsByTagName(strNodeName)
        eltDelta = DirectCast(eltsDeltas.Item(eltsDeltas.Count - 1), Xml.XmlElement)
        datEnding = Date.Parse(eltDelta.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture)

    End Sub


    ''' <summary>
    ''' Deletes every catalog-listed record whose A and B match pnbase. For each matching row it
    ''' puts the row's D and E into a copy of pnbase, keeping c and f from pnbase. ZDTYPE is checked
    ''' first, so ZDELET only receives pathnames the file reports. Every block the catalog lists for
    ''' that pathname is deleted.
    ''' </summary>
    Public Sub PurgeTSData(ByRef pnbase As typPathname,
                                  Optional ByVal datStarting As Date = #12/30/1899#,
                                  Optional ByVal datEnding As Date = #12/30/1899#)

        Dim pnPurge As typPathname = typPathname.CreateInstance()
        Dim strPathnames As String = "", strFilter As String
        Dim drFound() As DataRow
        Dim dr As DataRow

        ' A and B are upper-cased and single quotes are doubled to fit DataTable filter syntax.
        ' For example, RIVER'S EDGE becomes B='RIVER''S EDGE'.
        strFilter = "A='" & pnbase.a.ToUpper.Replace("'", "''") &
            "' AND B='" & pnbase.b.ToUpper.Replace("'", "''") & "'"

        With mDatTable

            drFound = .Select(strFilter)

            For Each dr In drFound

                ' Assigning the Structure copies it, so the ByRef pnbase comes back unchanged.
                pnPurge = pnbase
                pnPurge.d = dr("D").ToString
                pnPurge.e = dr("E").ToString
                strPathnames = HecDssFile.FormPathname(pnPurge)

                If HecDssFile.ZDTYPE(strPathnames) Then
                    HecDssFile.ZDELET(strPathnames)
                End If

            Next dr

        End With

    End Sub

    ''' <summary>
    ''' Paired-data counterpart of PurgeTSData. It deletes catalog-listed records with the same A
    ''' and B, taking only D from each row and keeping c, e and f from pnbase. Callers clear e
    ''' first, so the pathnames checked have an empty e.
    ''' </summary>
    Private Sub PurgePPData(ByRef pnbase As typPathname,
                            ByVal lngStartYr As Integer, ByVal lngEndYR As Integer)

        Dim pnPurge As typPathname = typPathname.CreateInstance()
        Dim strPathnames As String = ""
        Dim strFilter As String
        Dim drFound() As DataRow
        Dim dr As DataRow

        ' A and B are matched as given, with quotes doubled but no upper-casing.
        strFilter = "A='" & Replace(pnbase.a, "'", "''") &
            "' AND B='" & Replace(pnbase.b, "'", "''") & "'"

        With mDatTable

            drFound = .Select(strFilter)

            For Each dr In drFound

                pnPurge = pnbase
                pnPurge.d = dr("D").ToString()
                strPathnames = HecDssFile.FormPathname(pnPurge)

                If HecDssFile.ZDTYPE(strPathnames) Then

                    HecDssFile.ZDELET(strPathnames)

                End If

            Next dr

        End With

    End Sub

    ''' <summary>
    ''' Writes one regular daily series per season from its value or value2 elements, after purging
    ''' the existing records for pnbase. Text that fails to parse is stored as -901. Each season's
    ''' series starts one day after its first element's date. The status from the last ZSRTS call is
    ''' what the caller sees.
    ''' </summary>
    Private Sub WriteObserved(ByVal eltsSeasons As System.Xml.XmlNodeList, ByRef pnbase As typPathname, ByVal strObsVar As String, ByRef blnSwitchRoles As Boolean, ByRef lngIstat As Integer)
        '*******************************************************************************
        ' Purpose:  Write observed flows, stages, etc.

        Dim sngFlows() As Single
        Dim eltsFlows As System.Xml.XmlNodeList
        Dim eltFlow As Xml.XmlElement
        Dim datStarting As Date
        Dim strUnitsCode As String = ""
        Dim lngIBackS As Integer
        Dim datTrueStart As Date, datTrueEnd As Date
        Dim strUnits As String = ""

        ' Element choice: Q normally reads value and Z reads value2. blnSwitchRoles swaps them, so
        ' Q with the switch reads value2.
        If blnSwitchRoles = True Then
            If strObsVar = "Q" Then
                strUnits = "value2"  ' actually a z data value
            Else
                strUnits = "value"  ' actually a q data value
            End If
        Else
            If strObsVar = "Q" Then
                strUnits = "value"
            Else
                strUnits = "value2"
            End If
        End If

        ' The purge span is taken from the same element name the series will be written from.
        GetTSDates(eltsSeasons, strUnits, datTrueStart, datTrueEnd)
        PurgeTSData(pnbase, datTrueStart, datTrueEnd)

        ' Units come from words in c, matched case-sensitively, with FLOW tested first. RIVER FLOW
        ' gives CFS, or CMS with SI. POOL STAGE gives FEET, or METERS. Anything else gives an
        ' empty units code. The same rule repeats in every writer below.
        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI = True Then
                strUnitsCode = "CMS"
            Else
                strUnitsCode = "CFS"
            End If


        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then
            If mblnUseSI Then
                strUnitsCode = "METERS"
            Else
                strUnitsCode = "FEET"
            End If
        Else
            strUnitsCode = ""
        End If

        For Each eltSeason As Xml.XmlElement In eltsSeasons

            eltsFlows = eltSeason.GetElementsByTagName(strUnits)
            ' The array length equals this season's element count. A season with no elements gives
            ' an empty array, and the date read after the loop then fails.
            ReDim sngFlows(eltsFlows.Count - 1)

            For lngIBackS = 1 To eltsFlows.Count
                eltFlow = DirectCast(eltsFlows.Item(lngIBackS - 1), Xml.XmlElement)
                ' -901 is the missing marker used throughout the class. It stays in place whenever
                ' TryParse fails.
                sngFlows(lngIBackS - 1) = -901!
                Dim dblValue As Double
                If Double.TryParse(eltFlow.InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue) Then
                    sngFlows(lngIBackS - 1) = CSng(dblValue)
                End If

            Next lngIBackS

            eltFlow = DirectCast(eltsFlows.Item(0), Xml.XmlElement)
            ' Every written series starts one day after its XML date, the same shift every writer
            ' here applies. Changing it in one writer would misalign that writer's records with
            ' the others.
            datStarting = Date.Parse(eltFlow.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

            ' The status argument is overwritten by each season's call, so only the last season's
            ' status survives.
            HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                    datStarting,
                                    sngFlows, strUnitsCode,
                                    "PER-AVER", 0, lngIstat)


        Next eltSeason

    End Sub

    ''' <summary>
    ''' Writes the difference series season by season from the delta elements, in reverse document
    ''' order. Each series starts one day after the last delta's end date. The -DIF series under
    ''' both labels are purged first. A season is written when its parent's first child has
    ''' parmselection Q, or when it names anything else and stage data exists.
    ''' </summary>
    Private Sub WriteDeltas(ByVal eltsSeasons As System.Xml.XmlNodeList,
                            ByRef pnbase As typPathname,
                            ByRef lngIstat As Integer)
        '*******************************************************************************
        ' Purpose:  Write drawdown and/or inflow time series.

        Dim sngDeltas() As Single
        Dim sngStage() As Single
        Dim eltsDeltas As System.Xml.XmlNodeList
        Dim eltDelta As Xml.XmlElement
        Dim datEnding As Date
        Dim eltParmSeries As Xml.XmlElement
        Dim strDeltaVar As String
        Dim strStatistic As String
        Dim strUnitsCode As String

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI = True Then
                strUnitsCode = "CMS"
            Else
                strUnitsCode = "CFS"
            End If

        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strUnitsCode = "METERS"
            Else
                strUnitsCode = "FEET"
            End If

        Else
            strUnitsCode = ""
        End If

        Dim strDeltaElement As String = "value"
        Dim trueStart As Date, trueEnd As Date

        ' This copy is used only for the purges, so pnbase keeps the c the caller chose for the
        ' writes.
        Dim pnT3 As typPathname = pnbase

        GetTSDates(eltsSeasons, strDeltaElement, trueStart, trueEnd)
        ' The purge names are built the same way as the callers' -DIF names: at most 60 label
        ' characters plus -DIF.
        pnT3.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 60,
            mDataLabel1.Substring(0, Math.Min(60, mDataLabel1.Length)), mDataLabel1) & "-DIF"
        PurgeTSData(pnT3, trueStart, trueEnd)
        pnT3.c = PartC(mDataLabel2, 60) & "-DIF"
        PurgeTSData(pnT3, trueStart, trueEnd)

        ' The purges above run even when this selection is off, so disabling the output also
        ' removes old difference records.
        If Not OutputSelections.Enabled OrElse
           OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesComputationsDurationAndRateOfChange).Enabled Then

            For Each eltSeason As Xml.XmlElement In eltsSeasons

                eltsDeltas = eltSeason.GetElementsByTagName("delta")
                If eltsDeltas IsNot Nothing Then
                    If eltsDeltas.Count >= 1 Then

                        ' parmselection and calctype come from the first child of the season's
                        ' parent, so all seasons under one parent share them.
                        eltParmSeries = DirectCast(eltSeason.ParentNode.FirstChild, Xml.XmlElement)
                        strDeltaVar = eltParmSeries.GetAttribute("parmselection")
                        strStatistic = eltParmSeries.GetAttribute("calctype")
                        eltDelta = DirectCast(eltsDeltas.Item(eltsDeltas.Count - 1), Xml.XmlElement) ' from last
                        ' The last delta supplies the start date because the array is filled back
                        ' to front.
                        datEnding = Date.Parse(eltDelta.GetAttribute("end"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

                        If strDeltaVar = "Q" Then

                            ReDim sngDeltas(eltsDeltas.Count - 1)
                            Dim dblValue As Double
                            ' Reversal example: delta elements d1, d2, d3 fill the array as d3,
                            ' d2, d1.
                            For lngIDelta = 1 To eltsDeltas.Count
                                sngDeltas(lngIDelta - 1) = -901.0!
                                If Double.TryParse(eltsDeltas.Item(eltsDeltas.Count - lngIDelta).InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue) Then
                                    sngDeltas(lngIDelta - 1) = CSng(dblValue)
                                End If

                            Next lngIDelta

                            HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                                datEnding,
                                                sngDeltas, strUnitsCode,
                                                "PER-AVER", 0, lngIstat)

                        Else

                            'Stage
                            If mblnHasStageData Then

                                ' The stage branch fills its array the same way and writes it
                                ' under the same pathname.
                                ReDim sngStage(eltsDeltas.Count - 1)
                                Dim dblValue As Double
                                For lngIDelta = 1 To eltsDeltas.Count
                                    sngStage(lngIDelta - 1) = -901.0!
                                    If Double.TryParse(eltsDeltas.Item(eltsDeltas.Count - lngIDelta).InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue) Then
                                        sngStage(lngIDelta - 1) = CSng(dblValue)
                                    End If
                                Next lngIDelta

                                HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                                    datEnding,
                                                    sngStage, strUnitsCode,
                                                    "PER-AVER", 0, lngIstat)

                            End If

                        End If

                    End If

                End If

            Next eltSeason

        End If

    End Sub

    ''' <summary>
    ''' Runs for a user-defined duration, for each season whose calctype is 4 or -1. Per season it
    ''' writes the plotting positions as T4, the trials ordered through qsort as T3 - ORDERED, and,
    ''' as T5 - SEASONAL RESULTS, the value that ReverseLookupValues finds for the result's q or z.
    ''' The per-season values then form a curve stored as FREQ-&lt;c&gt;-DUR under X1, plus one X2
    ''' statistic point, whose value also goes to FlowDurationExceedanceResult. It changes pnbase.f
    ''' and pnbase.c, and the caller passes a copy.
    ''' </summary>
    Private Sub WriteDurationOptionValues(ByVal eltsSeasons As System.Xml.XmlNodeList,
                                         ByRef pnbase As typPathname,
                                         ByRef lngIstat As Integer,
                                         Optional ByVal OverrideType As String = "")
        '*******************************************************************************
        ' Purpose:  Write a single flow or stage depending on the duration
        '           given during analysis. Called when user defines the flow dur.


        If eltsSeasons.Count = 0 Then Exit Sub

        Dim sngTrial() As Double
        Dim sngStage() As Double

        Dim eltsTrials As System.Xml.XmlNodeList
        Dim eltTrial As Xml.XmlElement
        Dim datStartingTrial As Date
        Dim eltParmSeries As Xml.XmlElement
        Dim strDeltaVar As String
        Dim strStatistic As String
        Dim strUnitsCode As String
        Dim lngI As Integer

        Dim datTrueStart As Date, datTrueEnd As Date, lngBegYear As Long, lngEndYear As Long
        Dim dblIndexAtDate As Double
        Dim dblValueAtDateTime As Double

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI = True Then
                strUnitsCode = "CMS"
            Else
                strUnitsCode = "CFS"
            End If

        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strUnitsCode = "METERS"
            Else
                strUnitsCode = "FEET"
            End If

        Else
            strUnitsCode = ""
        End If

        ' Only the years of the span are kept. They become the d part of the final frequency-curve
        ' write.
        GetTSDates(eltsSeasons, "value", datTrueStart, datTrueEnd)
        lngBegYear = datTrueStart.Year
        lngEndYear = datTrueEnd.Year

        If Not OutputSelections.Enabled OrElse
            OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesComputationsDurationAndRateOfChange).Enabled Then

            Dim FlowDurElt, SeasonFlowElt As Xml.XmlElement


            ' Both elements are looked up once under the first season's parent and reused for
            ' every season. FlowDurElt must exist because its pp attribute is read next.
            FlowDurElt = CType(eltsSeasons(0).ParentNode.SelectSingleNode("duranalysis"), Xml.XmlElement)
            SeasonFlowElt = CType(eltsSeasons(0).ParentNode.SelectSingleNode("result"), Xml.XmlElement)

            ' Converting a String to this enum with CType reads the text as a number, so pp must
            ' hold the enum's numeric value.
            Dim PP As QZData.enuPlotPosns = CType(FlowDurElt.GetAttribute("pp"), QZData.enuPlotPosns)

            Dim ppValues As New List(Of Double)
            Dim ppFreq As Double = 0.0
            Dim ppN As Integer = 0
            ' ppValues collects one looked-up value for each season that yields one. It becomes
            ' the sample for the final curve.
            Dim OverridePP As Double = PPGenConst

            For Each eltSeason As Xml.XmlElement In eltsSeasons

                eltsTrials = eltSeason.GetElementsByTagName("trial")   ' 5 tag in same season
                If eltsTrials IsNot Nothing Then

                    If eltsTrials.Count >= 1 Then

                        eltParmSeries = DirectCast(eltSeason.ParentNode.FirstChild, Xml.XmlElement)
                        If OverrideType.Length = 0 OrElse OverrideType = "Q" Then
                            If String.IsNullOrEmpty(eltParmSeries.GetAttribute("parmselection")) Then
                                strDeltaVar = "Q"
                            Else
                                strDeltaVar = eltParmSeries.GetAttribute("parmselection")
                            End If
                        Else
                            strDeltaVar = OverrideType
                        End If


                        strStatistic = eltParmSeries.GetAttribute("calctype")


                        ' Only calctype 4 or -1 produces output. CDbl needs numeric text, so an
                        ' empty calctype throws.
                        If CDbl(strStatistic) = 4 OrElse CDbl(strStatistic) = -1 Then

                            ' flow duration is an annual stat so take first number from TSC
                            eltTrial = DirectCast(eltsTrials.Item(eltsTrials.Count - 1), Xml.XmlElement)
                            ppFreq = 0
                            ppN = eltsTrials.Count
                            OverridePP = PPGenConst


                            Dim ppGen As New QZData
                            ppGen.SetPPGenConst()

                            ' A user setting from 0 to 5 replaces PPGenConst with the constant
                            ' QZData gives for that choice. Other settings leave PPGenConst in
                            ' force.
                            If mlngPPuserSetting(1) >= 0 AndAlso mlngPPuserSetting(1) <= 5 Then
                                OverridePP = ppGen.GetPPGenConst(mlngPPuserSetting(1))
                            End If

                            ' One plotting position per rank, from rank 1 up to the number of
                            ' trials.
                            Dim sngTrials(eltsTrials.Count - 1) As Double
                            'Exceedence frequency is based on average day so smallest event, largest exceedence freq, largest event smallest number
                            '          Use RandomSort since index to ranked flows is needed for EF
                            For lngI = 1 To eltsTrials.Count
                                ' Formula choice by the pp attribute: ppCalifornia uses i / n,
                                ' ppMedian defers to MedianPPFreq, and everything else uses (i -
                                ' a) / (n + 1 - 2a). With n = 4 and i = 1 this gives 0.25 for
                                ' ppCalifornia, and 0.2 for the general formula with a = 0.
                                If PP = QZData.enuPlotPosns.ppCalifornia Then
                                    ppFreq = lngI / ppN
                                ElseIf PP = QZData.enuPlotPosns.ppMedian Then
                                    ppFreq = MedianPPFreq(ppN, lngI)
                                Else
                                    ppFreq = (lngI - OverridePP) / (ppN + 1 - 2 * OverridePP)
                                End If
                                sngTrials(lngI - 1) = ppFreq
                            Next lngI

                            ' The plotting positions are written before the values, starting one
                            ' day after the last trial's end date.
                            pnbase.f = "T4 - PLOTTING POSITION"
                            datStartingTrial = Date.Parse(eltTrial.GetAttribute("end"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

                            HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                   datStartingTrial,
                                   Array.ConvertAll(Of Double, Single)(sngTrials, AddressOf SingleConverter), strUnitsCode,
                                   "PER-AVER", 0, lngIstat)

                            ' Q seasons compute the duration value from q. Other seasons use the
                            ' stage branch, which runs only with stage data.
                            If strDeltaVar = "Q" Then

                                ' Trial values are read back to front, as in WriteTrials, with
                                ' -901 for text that fails to parse.
                                ReDim sngTrial(eltsTrials.Count - 1)

                                For lngIDelta = 1 To eltsTrials.Count
                                    Dim dblValue2 As Double
                                    If Not Double.TryParse(eltsTrials.Item(eltsTrials.Count - lngIDelta).InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue2) Then
                                        sngTrial(lngIDelta - 1) = -901.0!
                                    Else
                                        sngTrial(lngIDelta - 1) = dblValue2
                                    End If
                                Next lngIDelta


                                ' The option is checked again for each season. When it is off,
                                ' this season writes only its plotting positions.
                                If Not IsNothing(FlowDurElt) AndAlso
                                       FlowDurElt.HasAttribute("isflowdurationoption") AndAlso
                                       Convert.ToBoolean(FlowDurElt.GetAttribute("isflowdurationoption")) Then

                                    Dim sngQValue(0) As Double ' For Flow QZDATA Storage
                                    ' The target comes from the q element of the criterion's
                                    ' result. It throws when that element is absent or not
                                    ' numeric.
                                    Dim ComputeFlowDur As Double = Double.Parse(SeasonFlowElt.SelectSingleNode("q").InnerText, System.Globalization.NumberStyles.Number, getCulture)
                                    Dim iIndx(eltsTrials.Count - 1) As Integer
                                    Dim tsq(eltsTrials.Count - 1) As Double
                                    Dim tsx(eltsTrials.Count - 1) As Double
                                    pnbase.f = "T3 - ORDERED"
                                    ' qsort fills iIndx with positions the code treats as 1-based,
                                    ' hence the - 1 when indexing.
                                    Call qsort(sngTrial, iIndx)
                                    'Two arrays ordered independently by sort
                                    Dim i As Integer = 0
                                    ' The loop walks iIndx from its last entry to its first, so
                                    ' tsq receives the values in the reverse of qsort's index
                                    ' order.
                                    For lngi = sngTrial.Length - 1 To 0 Step -1
                                        tsq(i) = sngTrial(iIndx(lngi) - 1)
                                        tsx(i) = sngTrials(lngi)
                                        i += 1
                                    Next lngi

                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                        datStartingTrial,
                                        Array.ConvertAll(Of Double, Single)(tsq, AddressOf SingleConverter), strUnitsCode,
                                        "PER-AVER", 0, lngIstat)

                                    pnbase.f = "T5 - SEASONAL RESULTS"

                                    Dim lngFirstVal As Integer = sngTrial.Length
                                    ' ReverseLookupValues receives the trials, their index, the
                                    ' plotting-position choice and constant, and the target. It
                                    ' reports through dblValueAtDateTime the value written as this
                                    ' season's result.
                                    Dim ComputedFlowDurFreq As Double = ReverseLookupValues(sngTrial,
                                                                                       iIndx,
                                                                                       lngFirstVal,
                                                                                       dblIndexAtDate,
                                                                                       dblValueAtDateTime,
                                                                                       PP,
                                                                                       OverridePP,
                                                                                       ComputeFlowDur,
                                                                                       HandleOutOfRange0Or100)

                                    sngQValue(0) = dblValueAtDateTime
                                    ' A -901 result is still written, but it is left out of
                                    ' ppValues so it never enters the final curve.
                                    If sngQValue(0) <> -901 Then

                                        ppValues.Add(sngQValue(0))

                                    End If

                                    ' This season's single value is written under T5 - SEASONAL
                                    ' RESULTS, dated like its plotting positions.
                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                                        datStartingTrial,
                                                        Array.ConvertAll(Of Double, Single)(sngQValue, AddressOf SingleConverter), strUnitsCode,
                                                        "PER-AVER", 0, lngIstat)


                                End If

                            Else

                                'Stage
                                If mblnHasStageData Then

                                    ' The stage branch mirrors the Q branch, using the z element
                                    ' of the result as the target.
                                    ReDim sngStage(eltsTrials.Count - 1)

                                    For lngi = 1 To eltsTrials.Count
                                        Dim dblValue2 As Double
                                        If Not Double.TryParse(eltsTrials.Item(eltsTrials.Count - lngi).InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue2) Then
                                            sngStage(lngi - 1) = -901.0!
                                        Else
                                            sngStage(lngi - 1) = dblValue2
                                        End If
                                    Next lngi


                                    If Not IsNothing(FlowDurElt) AndAlso
                                           FlowDurElt.HasAttribute("isflowdurationoption") AndAlso
                                           Convert.ToBoolean(FlowDurElt.GetAttribute("isflowdurationoption")) Then

                                        Dim sngZvalue2(0) As Double
                                        ' z is parsed with NumberStyles.Any, which also accepts
                                        ' exponents such as 1.5E2. The q parse uses
                                        ' NumberStyles.Number, which does not.
                                        Dim ComputeStageDur As Double = Double.Parse(SeasonFlowElt.SelectSingleNode("z").InnerText, System.Globalization.NumberStyles.Any, getCulture)
                                        pnbase.f = "T3 - ORDERED"
                                        Dim iIndx(eltsTrials.Count - 1) As Integer
                                        Dim tsq(eltsTrials.Count - 1) As Double
                                        Call qsort(sngStage, iIndx)
                                        'Two arrays ordered independently by sort
                                        Dim i = 0
                                        For lngi = sngStage.Length - 1 To 0 Step -1
                                            tsq(i) = sngStage(iIndx(lngi) - 1)
                                            i += 1
                                        Next lngi
                                        HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                            datStartingTrial,
                                            Array.ConvertAll(Of Double, Single)(tsq, AddressOf SingleConverter), strUnitsCode,
                                            "PER-AVER", 0, lngIstat)

                                        pnbase.f = "T5 - SEASONAL RESULTS"

                                        Dim lngFirstVal As Integer = sngStage.Length
                                        Dim ComputedFlowDurFreq As Double = ReverseLookupValues(sngStage,
                                                                                       iIndx,
                                                                                       lngFirstVal,
                                                                                       dblIndexAtDate,
                                                                                       dblValueAtDateTime,
                                                                                       PP,
                                                                                       OverridePP,
                                                                                       ComputeStageDur,
                                                                                       HandleOutOfRange0Or100)

                                        sngZvalue2(0) = dblValueAtDateTime
                                        If sngZvalue2(0) <> -901 Then
                                            ppValues.Add(sngZvalue2(0))
                                        End If
                                        HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                                            datStartingTrial,
                                                            Array.ConvertAll(Of Double, Single)(sngZvalue2, AddressOf SingleConverter), strUnitsCode,
                                                            "PER-AVER", 0, lngIstat)

                                    End If


                                End If

                            End If

                        End If


                    End If

                End If


            Next eltSeason


            ' One-element arrays hold the single statistic point written at the end.
            Dim sxFreq(0) As Double
            Dim sxValue(0) As Double


            Dim sxvaluetmp(ppValues.Count - 1) As Double
            Dim iIndx2(ppValues.Count - 1) As Integer
            Dim sxFreqtmp(ppValues.Count - 1) As Double
            Dim iIndx3(ppValues.Count - 1) As Integer
            Dim sxFreqSorted(ppValues.Count - 1) As Double
            Dim ValueArray As Double() = ppValues.ToArray()

            ' The collected values are ordered through qsort and copied in reverse index order
            ' into sxvaluetmp, the curve's value column.
            Call qsort(ValueArray, iIndx2)

            Dim itp As Integer = 0
            For lngi = ppValues.Count - 1 To 0 Step -1
                sxvaluetmp(itp) = ppValues(iIndx2(lngi) - 1)
                itp += 1
            Next lngi

            ppFreq = 0
            ppN = sxvaluetmp.Length

            ' call for freq calc
            ValueArray = ppValues.ToArray()
            ' ComputeSummationPP fills sxFreqtmp with one frequency per value, using the same
            ' index array and count.
            Call ComputeSummationPP(ValueArray, sxFreqtmp, iIndx2, ppN)


            ' The frequencies are ordered by their own qsort index, taken in forward order.
            ' Frequencies and values are therefore each sorted on their own before they are
            ' paired.
            Call qsort(sxFreqtmp, iIndx3)

            For lngi = 0 To sxFreqtmp.Length - 1

                sxFreqSorted(lngi) = sxFreqtmp(iIndx3(lngi) - 1)

            Next lngi

            pnbase.f = "X1 - FREQUENCY CURVE"
            ' c gets FREQ- in front and -DUR behind. A c of RIVER FLOW becomes FREQ-RIVER
            ' FLOW-DUR, which still contains FLOW, so the units stay CFS or CMS.
            pnbase.c = String.Format("{0}-{1}-{2}", "FREQ", pnbase.c, "DUR")

            ' With no usable values, a -901 pair is written twice: once with d set to the span's
            ' years and once with an empty d.
            If sxvaluetmp.Length = 0 Then

                sxFreq(0) = -901
                sxValue(0) = -901

                WriteFreq(sxFreq, sxValue, pnbase, CInt(lngBegYear), CInt(lngEndYear), "FREQ", 0)

                WriteFreq(sxFreq, sxValue, pnbase, 0, 0, "FREQ", 0)

            Else
                ' The curve is written with d set to the span's years, for example 1990-2010.
                WriteFreq(sxFreqSorted, sxvaluetmp, pnbase, CInt(lngBegYear), CInt(lngEndYear), "FREQ", 0)

                ' An exceedance attribute of -50 selects the average of the values, recorded with
                ' frequency -0.5. Any other value is read as a percentage. The attribute must be
                ' numeric.
                If CDbl(FlowDurElt.GetAttribute("flowdurationexceedance")) = -50.0 Then

                    sxValue(0) = AverageOf(sxvaluetmp)
                    Dim computedFreq As Double = ReverseLookupValues(ppValues.ToArray(),
                                                                                       iIndx2,
                                                                                       iIndx2.Length,
                                                                                       dblIndexAtDate,
                                                                                       dblValueAtDateTime,
                                                                                       PP,
                                                                                       OverridePP,
                                                                                       sxValue(0),
                                                                                       HandleOutOfRange0Or100)
                    sxFreq(0) = -0.5
                Else
                    ' A percentage of 90 gives frequency 0.9, and the value is interpolated on the
                    ' sorted curve at that frequency.
                    sxFreq(0) = CDbl(FlowDurElt.GetAttribute("flowdurationexceedance")) / 100.0
                    sxValue(0) = InterpFreq(sxFreqSorted, sxvaluetmp, sxFreq(0))
                End If


                ' The statistic is written to X2 with years 0 and 0, which WriteFreq turns into an
                ' empty d.
                pnbase.f = "X2 - STATISTICAL RESULT"
                WriteFreq(sxFreq, sxValue, pnbase, 0, 0, "FREQ", 0)
            End If

            ' Set only when this output selection is enabled. Otherwise the property keeps its
            ' earlier value.
            FlowDurationExceedanceResult = sxValue(0)
        End If

    End Sub

    ''' <summary>
    ''' Stores one paired-data curve from matching frequency and value arrays, laid out as all n
    ''' frequencies followed by all n values. It sets d from the years, clears e, and purges that
    ''' pathname under every d the catalog lists for A and B. It then calls ZSPD, naming the curve
    ''' EXCEED_FREQ or EXCEED_DUR.
    ''' </summary>
    Private Sub WriteFreq(ByVal sngFreqIn() As Double, ByVal sngValue() As Double, ByRef pnbase As typPathname, ByVal lngstartYear As Integer, ByVal lngEndYear As Integer, ByRef strAnalysis As String, ByRef lngIstat As Integer)
        '*******************************************************************************

        Dim strUnitsCode As String
        Dim lngNumberOfOrdinates As Long = sngFreqIn.Length
        Dim lngNumberOfCurves As Integer = 1
        Dim lngPathnamesToRetrieve As Integer
        Dim astrParmNames(lngNumberOfCurves - 1) As String  'exc freq or exc dur
        Dim i As Integer     ' loop number for number of ordinates
        ' Size is n × (curves + 1). With one curve and n = 3 there are 6 slots: frequencies in 0
        ' to 2 and values in 3 to 5.
        Dim sngTheArray(CInt(lngNumberOfOrdinates * (lngNumberOfCurves + 1) - 1)) As Single

        Dim strUnitsCode2, strDataType, strOptions As String

        Dim lngIstat2 As Integer

        For i = 1 To lngNumberOfOrdinates

            sngTheArray(i - 1) = CSng(sngFreqIn(i - 1))

            sngTheArray(lngNumberOfOrdinates + i - 1) = CSng(sngValue(i - 1))

        Next i

        ' Years 0 and 0 give an empty d. Years 1990 and 2010 give d = 1990-2010.
        If lngstartYear = 0 AndAlso lngEndYear = 0 Then
            pnbase.d = ""
        Else
            pnbase.d = lngstartYear & "-" & lngEndYear
        End If

        pnbase.e = ""
        PurgePPData(pnbase, lngstartYear, lngEndYear)
        strUnitsCode2 = "UNT"
        strOptions = " "
        strDataType = "UNT"

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI Then
                strUnitsCode = "CMS"
            Else
                strUnitsCode = "CFS"
            End If

        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI = True Then
                strUnitsCode = "METERS"
            Else
                strUnitsCode = "FEET"
            End If

        Else
            strUnitsCode = ""
        End If

        ' Any analysis other than FREQ is labelled as a duration.
        If strAnalysis = "FREQ" Then
            astrParmNames(0) = "EXCEED_FREQ"
        Else
            astrParmNames(0) = "EXCEED_DUR"
        End If

        lngPathnamesToRetrieve = 1 ' checked
        lngIstat2 = 0

        ' lngIstat carries the status that callers test.
        HecDssFile.ZSPD(HecDssFile.FormPathname(pnbase),
                        lngNumberOfOrdinates,
                        lngNumberOfCurves,
                        lngPathnamesToRetrieve,
                        strOptions,
                        strUnitsCode2,
                        strUnitsCode,
                        strDataType,
                        sngTheArray,
                        astrParmNames,
                        lngIstat2, lngIstat)

    End Sub

    ''' <summary>
    ''' Writes each season's trial statistics as one regular series named &lt;f&gt; -
    ''' &lt;statistic&gt;, after purging ten suffixed names under both labels. Q seasons are always
    ''' written, others only with stage data. An empty or Q OverrideType lets each parent's
    ''' parmselection decide, defaulting to Q. Any other value forces that branch.
    ''' </summary>
    Private Sub WriteTrials(ByVal eltsSeasons As System.Xml.XmlNodeList,
                            ByRef pnbase As typPathname,
                            ByRef lngIstat As Integer,
                            Optional ByVal OverrideType As String = "")
        '*******************************************************************************
        ' Purpose:  Write observed and derived trials.

        Dim sngTrial() As Single
        Dim sngStage() As Single
        Dim eltsTrials As System.Xml.XmlNodeList
        Dim eltTrial As Xml.XmlElement
        Dim datStartingTrial As Date
        Dim eltParmSeries As Xml.XmlElement
        Dim strDeltaVar As String
        Dim strStatistic As String
        Dim strUnitsCode As String

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI = True Then
                strUnitsCode = "CMS"
            Else
                strUnitsCode = "CFS"
            End If

        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strUnitsCode = "METERS"
            Else
                strUnitsCode = "FEET"
            End If

        Else
            strUnitsCode = ""
        End If


        'Purge all

        Dim pnT4 As typPathname = typPathname.CreateInstance()

        Dim trueStart As Date, trueEnd As Date
        GetTSDates(eltsSeasons, "value", trueStart, trueEnd)

        ' The purge pathname starts empty, with only a, b, c and f set, so PurgeTSData supplies d
        ' and e from each catalog row.
        pnT4.a = pnbase.a
        pnT4.b = pnbase.b
        pnT4.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64,
            mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)

        ' Suffixes are appended to the caller's f. With f = T2 this purges T2 - AVERAGE LOWS
        ' through T2 - USER SPECIFIED PERCENTAGES.
        pnT4.f = pnbase.f & " - AVERAGE LOWS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - AVERAGE HIGHS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - SUSTAINED LOWS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - SUSTAINED HIGHS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - FORWARD MOVING AVERAGE"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - MINIMUMS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - MAXIMUMS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - MEDIANS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - MEANS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - USER SPECIFIED PERCENTAGES"
        PurgeTSData(pnT4, trueStart, trueEnd)


        ' The same ten names are purged again under the second label.
        pnT4.c = PartC(mDataLabel2, 64)
        pnT4.f = pnbase.f & " - AVERAGE LOWS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - AVERAGE HIGHS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - SUSTAINED LOWS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - SUSTAINED HIGHS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - FORWARD MOVING AVERAGE"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - MINIMUMS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - MAXIMUMS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - MEDIANS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - MEANS"
        PurgeTSData(pnT4, trueStart, trueEnd)
        pnT4.f = pnbase.f & " - USER SPECIFIED PERCENTAGES"
        PurgeTSData(pnT4, trueStart, trueEnd)

        'End Purge all

        If Not OutputSelections.Enabled OrElse
                    OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesComputationsDurationAndRateOfChange).Enabled Then

            ' The base f is saved once because pnbase.f is overwritten with a suffixed name for
            ' every season written.
            Dim s As String = pnbase.f
            For Each eltSeason As Xml.XmlElement In eltsSeasons

                eltsTrials = eltSeason.GetElementsByTagName("trial")   ' 5 tag in same season
                If eltsTrials IsNot Nothing Then

                    If eltsTrials.Count >= 1 Then

                        ' The parent's first child gives the series type and statistic, shared by
                        ' all seasons under that parent.
                        eltParmSeries = DirectCast(eltSeason.ParentNode.FirstChild,
                                                             Xml.XmlElement)

                        If OverrideType.Length = 0 OrElse OverrideType = "Q" Then

                            If String.IsNullOrEmpty(eltParmSeries.GetAttribute("parmselection")) Then

                                strDeltaVar = "Q"

                            Else

                                strDeltaVar = eltParmSeries.GetAttribute("parmselection")

                            End If

                        Else

                            strDeltaVar = OverrideType

                        End If

                        strStatistic = eltParmSeries.GetAttribute("calctype")
                        ' The series starts one day after the last trial's end date, matching the
                        ' back-to-front fill below.
                        eltTrial = DirectCast(eltsTrials.Item(eltsTrials.Count - 1),
                                                          Xml.XmlElement)
                        datStartingTrial = Date.Parse(eltTrial.GetAttribute("end"),
                                                              System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

                        If strDeltaVar = "Q" Then

                            ' Trials are stored back to front: trial elements t1, t2, t3 become
                            ' t3, t2, t1.
                            ReDim sngTrial(eltsTrials.Count - 1)

                            For lngIDelta = 1 To eltsTrials.Count

                                Dim doubDisValue As Double

                                If Not Double.TryParse(eltsTrials.Item(eltsTrials.Count - lngIDelta).InnerText,
                                    Globalization.NumberStyles.Number, getCulture, doubDisValue) Then

                                    sngTrial(lngIDelta - 1) = -901.0!

                                Else

                                    sngTrial(lngIDelta - 1) = CSng(doubDisValue)

                                End If

                            Next lngIDelta


                            ' calctype must be numeric. It is compared with QZData.enuStats
                            ' members, and any number that matches none is named MEANS.
                            Dim TrialStat As Double = CDbl(strStatistic)

                            ' Custom name trick for crossing streams
                            If TrialStat = QZData.enuStats.MEANS Then

                                pnbase.f = s & " - MEANS"

                            ElseIf TrialStat = QZData.enuStats.MAXIMUMS Then

                                pnbase.f = s & " - MAXIMUMS"

                            ElseIf TrialStat = QZData.enuStats.MINIMUMS Then

                                pnbase.f = s & " - MINIMUMS"

                            ElseIf TrialStat = QZData.enuStats.MEDIANS Then

                                pnbase.f = s & " - MEDIANS"

                            ElseIf TrialStat = QZData.enuStats.PERCENTAGES Then

                                pnbase.f = s & " - USER SPECIFIED PERCENTAGES"

                            Else

                                pnbase.f = s & " - MEANS"

                            End If

                            HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                                datStartingTrial,
                                                sngTrial, strUnitsCode,
                                                "PER-AVER", 0, lngIstat)

                        Else

                            'Stage
                            If mblnHasStageData Then

                                ' For stage, the statistic suffix is used only when an override
                                ' type was passed. Otherwise stage trials are always named MEANS.
                                If OverrideType <> "" Then

                                    Dim TrialStat As Double = CDbl(strStatistic)

                                    ' Custom name trick for crossing streams
                                    If TrialStat = QZData.enuStats.MEANS Then

                                        pnbase.f = s & " - MEANS"

                                    ElseIf TrialStat = QZData.enuStats.MAXIMUMS Then

                                        pnbase.f = s & " - MAXIMUMS"

                                    ElseIf TrialStat = QZData.enuStats.MINIMUMS Then

                                        pnbase.f = s & " - MINIMUMS"

                                    ElseIf TrialStat = QZData.enuStats.MEDIANS Then

                                        pnbase.f = s & " - MEDIANS"

                                    ElseIf TrialStat = QZData.enuStats.PERCENTAGES Then

                                        pnbase.f = s & " - USER SPECIFIED PERCENTAGES"

                                    Else

                                        pnbase.f = s & " - MEANS"

                                    End If

                                Else

                                    ' Elevations are not sorted options but requested stats still determined for PP Work
                                    pnbase.f = s & " - MEANS"

                                End If


                                ReDim sngStage(eltsTrials.Count - 1)

                                For lngIDelta = 1 To eltsTrials.Count

                                    Dim doubDisValue As Double

                                    If Not Double.TryParse(eltsTrials.Item(eltsTrials.Count - lngIDelta).InnerText,
                                                Globalization.NumberStyles.Number, getCulture, doubDisValue) Then

                                        sngStage(lngIDelta - 1) = -901.0!

                                    Else

                                        sngStage(lngIDelta - 1) = CSng(doubDisValue)

                                    End If

                                Next lngIDelta

                                ' pnbase leaves this method with the f of the last season written.
                                ' Callers that pass pnConst overwrite it afterwards.
                                HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                                    datStartingTrial,
                                                    sngStage, strUnitsCode,
                                                    "PER-AVER", 0, lngIstat)

                            End If

                        End If

                    End If

                End If

            Next eltSeason

        End If

    End Sub

    ''' <summary>
    ''' For each season with trials, writes plotting positions as T4 - PLOTTING POSITION. When the
    ''' parent has a freqanalysis element it also writes the trial values, reordered through qsort,
    ''' as T3 - ORDERED. Only T3 - ORDERED under the first label is purged first. The formula
    ''' follows the user's plotting-position setting, not the analysis element's pp attribute.
    ''' </summary>
    Private Sub WritePPOrdered(ByVal eltsSeasons As System.Xml.XmlNodeList,
                         ByRef pnbase As typPathname,
                         ByRef lngIstat As Integer,
                         Optional ByVal OverrideType As String = "")
        '*******************************************************************************


        If eltsSeasons.Count = 0 Then Exit Sub

        Dim sngTrial() As Double
        Dim sngStage() As Double

        Dim eltsTrials As System.Xml.XmlNodeList
        Dim eltTrial As Xml.XmlElement
        Dim datStartingTrial As Date
        Dim strDeltaVar As String
        Dim strStatistic As String
        Dim strUnitsCode As String
        Dim lngI As Integer

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI = True Then
                strUnitsCode = "CMS"
            Else
                strUnitsCode = "CFS"
            End If

        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strUnitsCode = "METERS"
            Else
                strUnitsCode = "FEET"
            End If

        Else
            strUnitsCode = ""
        End If

        Dim datTrueStart As Date, datTrueEnd As Date

        Dim pnT3 As typPathname = typPathname.CreateInstance()
        GetTSDates(eltsSeasons, "value", datTrueStart, datTrueEnd)
        pnT3.a = pnbase.a
        pnT3.b = pnbase.b

        pnT3.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64, mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)
        pnT3.f = "T3 - ORDERED"
        ' Only the ordered series is purged. The plotting-position name set next is used for
        ' writing.
        PurgeTSData(pnT3, datTrueStart, datTrueEnd)

        pnT3.f = "T4 - PLOTTING POSITION"

        If Not OutputSelections.Enabled OrElse
                  OutputSelections.GetOutSelection(OutputSelections.OutputSelectionType.TimeSeriesSeasonalResults).Enabled Then

            ' OverridePP holds the plotting-position choice itself, not a constant. It selects
            ' between i / n, MedianPPFreq and the general formula.
            Dim OverridePP = mlngPPuserSetting(1)

            For Each eltSeason As Xml.XmlElement In eltsSeasons


                Dim SeasonFlowElt As Xml.XmlElement


                ' The freqanalysis element is looked up per season under its parent. Its presence
                ' decides whether the ordered values are written.
                SeasonFlowElt = DirectCast(eltSeason.ParentNode.SelectSingleNode("freqanalysis"), Xml.XmlElement)

                Dim ppFreq As Double = 0.0
                Dim ppN As Integer = 0
                Dim dblGenConst As Double = PPGenConst


                eltsTrials = eltSeason.GetElementsByTagName("trial")   '  5 tag in same season

                If eltsTrials IsNot Nothing Then

                    If eltsTrials.Count >= 1 Then

                        eltTrial = DirectCast(eltSeason.ParentNode.FirstChild, Xml.XmlElement)
                        If OverrideType.Length = 0 OrElse OverrideType = "Q" Then
                            If String.IsNullOrEmpty(eltTrial.GetAttribute("parmselection")) Then
                                strDeltaVar = "Q"
                            Else
                                strDeltaVar = eltTrial.GetAttribute("parmselection")
                            End If
                        Else
                            strDeltaVar = OverrideType
                        End If
                        strStatistic = eltTrial.GetAttribute("calctype")


                        ' flow duration is an annual stat so take first number from TSC
                        eltTrial = DirectCast(eltsTrials.Item(eltsTrials.Count - 1), Xml.XmlElement)
                        ppFreq = 0
                        ppN = eltsTrials.Count
                        dblGenConst = PPGenConst


                        Dim ppGen As New QZData
                        ppGen.SetPPGenConst()

                        ' The constant from QZData replaces PPGenConst only for the ppDiscrete
                        ' setting.
                        If mlngPPuserSetting(1) = QZData.enuPlotPosns.ppDiscrete Then
                            dblGenConst = ppGen.GetPPGenConst(mlngPPuserSetting(1))
                        End If

                        Dim sngTrials(eltsTrials.Count - 1) As Double
                        'Exceedence frequency is based on average day so smallest event, largest exceedence freq, largest event smallest number
                        '          Use RandomSort since index to ranked flows is needed for EF
                        For lngi = 1 To eltsTrials.Count
                            If OverridePP = QZData.enuPlotPosns.ppCalifornia Then
                                ppFreq = lngi / ppN
                            ElseIf OverridePP = QZData.enuPlotPosns.ppMedian Then
                                ppFreq = MedianPPFreq(ppN, lngi)
                            Else
                                ' General formula example: n = 5, i = 2 and constant 0.5 give 1.5
                                ' / 5 = 0.3.
                                ppFreq = (lngi - dblGenConst) / (ppN + 1 - 2 * dblGenConst)
                            End If
                            sngTrials(lngi - 1) = ppFreq
                        Next lngi

                        pnbase.f = "T4 - PLOTTING POSITION"
                        datStartingTrial = Date.Parse(eltTrial.GetAttribute("end"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

                        ' Plotting positions are written for every season with trials, whatever
                        ' its parmselection.
                        HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                               datStartingTrial,
                               Array.ConvertAll(Of Double, Single)(sngTrials, AddressOf SingleConverter), strUnitsCode,
                               "PER-AVER", 0, lngIstat)


                        If strDeltaVar = "Q" Then

                            ReDim sngTrial(eltsTrials.Count - 1)

                            For lngi = 1 To eltsTrials.Count
                                Dim dblValue As Double
                                If Not Double.TryParse(eltsTrials.Item(eltsTrials.Count - lngi).InnerText,
                                                  System.Globalization.NumberStyles.Number, getCulture, dblValue) Then
                                    sngTrial(lngi - 1) = -901.0
                                Else
                                    sngTrial(lngi - 1) = dblValue
                                End If
                            Next lngi

                            ' Without a freqanalysis element under the season's parent, only the
                            ' plotting positions are written.
                            If Not IsNothing(SeasonFlowElt) Then

                                Dim iIndx(eltsTrials.Count - 1) As Integer
                                Dim tsq(eltsTrials.Count - 1) As Double
                                Dim tsx(eltsTrials.Count - 1) As Double
                                pnbase.f = "T3 - ORDERED"
                                Call qsort(sngTrial, iIndx)
                                'Two arrays ordered independently by sort
                                Dim i As Integer = 0
                                ' Same reverse walk through the qsort index as in
                                ' WriteDurationOptionValues: tsq gets the values in that order.
                                For lngi = sngTrial.Length - 1 To 0 Step -1
                                    tsq(i) = sngTrial(iIndx(lngi) - 1)
                                    tsx(i) = sngTrials(lngi)
                                    i += 1
                                Next lngi

                                HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                                    datStartingTrial,
                                                    Array.ConvertAll(Of Double, Single)(tsq, AddressOf SingleConverter), strUnitsCode,
                                                    "PER-AVER", 0, lngIstat)

                            End If

                        Else

                            'Stage
                            If mblnHasStageData Then

                                ReDim sngStage(eltsTrials.Count - 1)

                                For lngi = 1 To eltsTrials.Count
                                    Dim dblValue As Double
                                    If Not Double.TryParse(eltsTrials.Item(eltsTrials.Count - lngi).InnerText,
                                                  System.Globalization.NumberStyles.Number, getCulture, dblValue) Then
                                        sngStage(lngi - 1) = -901.0
                                    Else
                                        sngStage(lngi - 1) = dblValue
                                    End If

                                Next lngi

                                ' Stage values are ordered and written only with stage data and a
                                ' freqanalysis element.
                                If Not IsNothing(SeasonFlowElt) Then


                                    pnbase.f = "T3 - ORDERED"
                                    Dim iIndx(eltsTrials.Count - 1) As Integer
                                    Dim tsq(eltsTrials.Count - 1) As Double
                                    Call qsort(sngStage, iIndx)
                                    'Two arrays ordered independently by sort
                                    Dim i As Integer = 0
                                    For lngi = sngStage.Length - 1 To 0 Step -1
                                        tsq(i) = sngStage(iIndx(lngi) - 1)
                                        i += 1
                                    Next lngi

                                    HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                        datStartingTrial,
                                        Array.ConvertAll(Of Double, Single)(tsq, AddressOf SingleConverter), strUnitsCode,
                                        "PER-AVER", 0, lngIstat)

                                End If


                            End If

                        End If

                    End If

                End If


            Next eltSeason

        End If


    End Sub

    ''' <summary>
    ''' Writes one value per season, taken from the season's child named by EltName (average or
    ''' peak) and its q or z element. Existing records for pnbase are purged first over the span of
    ''' the value elements. A parsed value is dated one day after its element's date. A missing or
    ''' unparsable value is written as -901 at the span's start, without the shift.
    ''' </summary>
    Private Sub SeasTSConst(ByVal eltsSeasons As System.Xml.XmlNodeList,
                            ByRef pnbase As typPathname,
                            ByVal strObsVar As String,
                            ByRef EltName As String,
                            ByRef lngIstat As Integer)

        Dim sngDisValue() As Single
        Dim eltDisPoint As Xml.XmlElement = Nothing
        Dim datDisPoint As Date
        Dim strDisUnitsCode As String = ""

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI Then
                strDisUnitsCode = "CMS"
            Else
                strDisUnitsCode = "CFS"
            End If

        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strDisUnitsCode = "METERS"
            Else
                strDisUnitsCode = "FEET"
            End If

        Else

            strDisUnitsCode = ""

        End If

        Dim trueStart As Date, trueEnd As Date
        GetTSDates(eltsSeasons, "value", trueStart, trueEnd)
        ' Purge before the loop, so each season's single value lands in a cleared series.
        PurgeTSData(pnbase, trueStart, trueEnd)

        For Each eltSeason As Xml.XmlElement In eltsSeasons

            Dim blnHasDisPoint As Boolean = False
            Dim dblDisValue As Double
            ' Or evaluates both comparisons. Either name runs the lookups below.
            If EltName = "average" Or EltName = "peak" Then

                dblDisValue = -901.0
                eltDisPoint = Nothing

                If eltSeason.SelectSingleNode(EltName) IsNot Nothing Then
                    eltDisPoint = DirectCast(eltSeason.SelectSingleNode(EltName), Xml.XmlElement)
                End If


                If eltDisPoint IsNot Nothing Then
                    Dim dblValue As Double, dblValue2 As Double
                    If strObsVar = "Q" Then

                        If eltDisPoint.SelectSingleNode("q") IsNot Nothing Then
                            If Double.TryParse(eltDisPoint.SelectSingleNode("q").InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue) Then
                                dblDisValue = dblValue
                            End If
                        End If

                    Else

                        If eltDisPoint.SelectSingleNode("z") IsNot Nothing Then
                            If Double.TryParse(eltDisPoint.SelectSingleNode("z").InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue2) Then
                                dblDisValue = dblValue2
                            End If

                        End If

                    End If

                End If

                ' -901 doubles as the not-found flag, so a stored value of exactly -901 is also
                ' treated as missing.
                If dblDisValue <> -901.0 Then

                    blnHasDisPoint = True

                    datDisPoint = Date.Parse(eltDisPoint.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

                Else

                    ' A season without a usable value is dated at the span's start.
                    datDisPoint = trueStart

                End If

            End If

            ' A fresh one-element array for each season.
            ReDim sngDisValue(0)
            sngDisValue(0) = CSng(dblDisValue)

            HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                         datDisPoint,
                                         sngDisValue, strDisUnitsCode,
                                         "PER-AVER", 0, lngIstat)

        Next eltSeason


    End Sub

    ''' <summary>
    ''' Writes one value per season from the season's result/val1 for Q, or result/val2 otherwise,
    ''' dated one day after that element's date, after purging pnbase. Text that fails to parse
    ''' gives -901. Each season needs a result child, because it is read without a check.
    ''' </summary>
    Private Sub SeasTSPoint(ByVal eltsSeasons As System.Xml.XmlNodeList,
                            ByRef pnbase As typPathname,
                            ByVal strObsVar As String,
                            ByRef EltName As String,
                            ByRef lngIstat As Integer)

        Dim eltDisPoint As Xml.XmlElement = Nothing
        Dim datDisPoint As Date
        Dim strDisUnitsCode As String = ""

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI Then
                strDisUnitsCode = "CMS"
            Else
                strDisUnitsCode = "CFS"
            End If

        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strDisUnitsCode = "METERS"
            Else
                strDisUnitsCode = "FEET"
            End If

        Else

            strDisUnitsCode = ""

        End If

        Dim trueStart As Date, trueEnd As Date
        Dim dblDisValue As Double
        Dim sngDisValue(0) As Single

        GetTSDates(eltsSeasons, "value", trueStart, trueEnd)
        ' The span comes from the value elements, whichever variable is written.
        PurgeTSData(pnbase, trueStart, trueEnd)

        For Each eltSeason As Xml.XmlElement In eltsSeasons

            If EltName = "result" Then

                If strObsVar = "Q" Then

                    If eltSeason.SelectSingleNode("result").SelectSingleNode("val1") IsNot Nothing Then
                        eltDisPoint = DirectCast(eltSeason.SelectSingleNode("result").SelectSingleNode("val1"), Xml.XmlElement)
                    End If

                Else

                    If eltSeason.SelectSingleNode("result").SelectSingleNode("val2") IsNot Nothing Then
                        eltDisPoint = DirectCast(eltSeason.SelectSingleNode("result").SelectSingleNode("val2"), Xml.XmlElement)
                    End If

                End If

                Dim dbl As Double
                ' TryParse keeps the en-US number rules, so text like 1,200.5 parses to 1200.5.
                If Not Double.TryParse(eltDisPoint.InnerText, System.Globalization.NumberStyles.Number, getCulture, dbl) Then
                    dblDisValue = -901
                Else
                    dblDisValue = dbl
                End If

                datDisPoint = Date.Parse(eltDisPoint.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

            End If

            sngDisValue(0) = CSng(dblDisValue)
            HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                        datDisPoint,
                                        sngDisValue, strDisUnitsCode,
                                        "PER-AVER", 0, lngIstat)

        Next eltSeason


    End Sub

    ''' <summary>
    ''' Writes the criterion's single q or z result as a constant daily series covering datStart to
    ''' datEnd, starting one day after datStart. When the element is absent the value stays 0. When
    ''' it fails to parse the value is -901.
    ''' </summary>
    Private Sub ResultTSConst(ByVal eltResult As System.Xml.XmlElement,
                              ByRef pnbase As typPathname,
                              ByVal strObsVar As String,
                              ByRef datStart As Date,
                              ByRef datEnd As Date,
                              ByRef lngIstat As Integer)

        Dim strDisUnitsCode As String = ""

        Dim dblDisValue As Double
        Dim lngValueArrayLength As Integer
        Dim sngDisValue() As Single

        Dim datDisPoint As Date

        Dim dblValue As Double
        Dim dblValue2 As Double

        If strObsVar = "Q" Then
            If eltResult.SelectSingleNode("q") IsNot Nothing Then
                If Double.TryParse(eltResult.SelectSingleNode("q").InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue) Then
                    dblDisValue = dblValue
                Else
                    dblDisValue = -901
                End If
            End If
        Else
            If eltResult.SelectSingleNode("z") IsNot Nothing Then
                If Double.TryParse(eltResult.SelectSingleNode("z").InnerText, Globalization.NumberStyles.Number, getCulture, dblValue2) Then
                    dblDisValue = dblValue2
                Else
                    dblDisValue = -901
                End If
            End If
        End If

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI Then
                strDisUnitsCode = "CMS"
            Else
                strDisUnitsCode = "CFS"
            End If

        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strDisUnitsCode = "METERS"
            Else
                strDisUnitsCode = "FEET"
            End If

        Else

            strDisUnitsCode = ""
        End If

        ' Inclusive day count: from day 1 to day 10 of a month DateDiff gives 9, so 10 values are
        ' written.
        lngValueArrayLength = CInt(DateDiff("d", datStart, datEnd) + 1)
        ReDim sngDisValue(lngValueArrayLength - 1)

        For lngJ = 1 To lngValueArrayLength
            sngDisValue(lngJ - 1) = CSng(dblDisValue)
        Next lngJ

        ' The one-day shift matches the other writers, so the constant series lines up with the
        ' extracts.
        datDisPoint = datStart.AddDays(1)

        HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                         datDisPoint,
                         sngDisValue, strDisUnitsCode,
                         "PER-AVER", 0, lngIstat)

    End Sub


    ''' <summary>
    ''' Writes one value for the criterion's result. If the result has a date attribute, its q or z
    ''' is used, dated a day later. Otherwise the first value or value2 under the sibling annual
    ''' element supplies both date and value.
    ''' </summary>
    Private Sub ResultTSPoint(ByVal eltResult As System.Xml.XmlElement,
                              ByRef pnbase As typPathname,
                              ByVal strObsVar As String,
                              ByRef datStart As Date,
                              ByRef datEnd As Date,
                              ByRef lngIstat As Integer)

        Dim datDisPoint As Date
        Dim elt As Xml.XmlElement
        Dim strDisUnitsCode As String = ""
        Dim dblDisValue As Double
        Dim sngDisValue() As Single

        Dim dblValue As Double

        Dim dblValue2 As Double
        Dim dblValue3 As Double

        If strObsVar = "Q" Then

            ' GetAttribute returns an empty string for a missing attribute, so the length test
            ' decides between the result's own date and the annual fallback.
            If Not Convert.IsDBNull(eltResult.GetAttribute("date")) And eltResult.GetAttribute("date").Length > 0 Then

                datDisPoint = Date.Parse(eltResult.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

                If eltResult.SelectSingleNode("q") IsNot Nothing Then

                    If eltResult.SelectSingleNode("q").InnerText <> "" Then
                        ' Double.Parse throws on non-numeric q text. Empty text becomes -901.
                        dblDisValue = Double.Parse(eltResult.SelectSingleNode("q").InnerText, getCulture)
                    Else
                        dblDisValue = -901.0!
                    End If

                End If

            Else
                ' get from annual - summary data is how Rating Curve program works
                If eltResult.ParentNode.SelectSingleNode("annual").SelectSingleNode("value") IsNot Nothing Then
                    ' Fallback: the first annual value gives the date and the number. The annual
                    ' element must exist under the result's parent.
                    elt = DirectCast(eltResult.ParentNode.SelectSingleNode("annual").SelectSingleNode("value"), Xml.XmlElement)
                    datDisPoint = Date.Parse(elt.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

                    If elt.InnerText <> "" AndAlso Double.TryParse(elt.InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue2) Then
                        dblDisValue = dblValue2
                    Else
                        dblDisValue = -901.0!
                    End If

                End If

            End If


        Else

            ' The Z path mirrors the Q path, with z in the result and value2 in the annual
            ' fallback.
            If Not Convert.IsDBNull(eltResult.GetAttribute("date")) And eltResult.GetAttribute("date").Length > 0 Then

                datDisPoint = Date.Parse(eltResult.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

                If eltResult.SelectSingleNode("z") IsNot Nothing Then
                    If eltResult.SelectSingleNode("z").InnerText <> "" AndAlso Double.TryParse(eltResult.SelectSingleNode("z").InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue) Then
                        dblDisValue = dblValue
                    Else
                        dblDisValue = -901.0!
                    End If
                End If

            Else
                ' get from annual - summary data is how Rating Curve program works
                If eltResult.ParentNode.SelectSingleNode("annual").SelectSingleNode("value2") IsNot Nothing Then
                    elt = DirectCast(eltResult.ParentNode.SelectSingleNode("annual").SelectSingleNode("value2"), Xml.XmlElement)
                    datDisPoint = Date.Parse(elt.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)
                    If elt.InnerText <> "" And Double.TryParse(elt.InnerText, System.Globalization.NumberStyles.Number, getCulture, dblValue3) Then
                        dblDisValue = dblValue3
                    Else
                        dblDisValue = -901.0!
                    End If
                End If

            End If

        End If

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI Then
                strDisUnitsCode = "CMS"
            Else
                strDisUnitsCode = "CFS"
            End If
        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strDisUnitsCode = "METERS"
            Else
                strDisUnitsCode = "FEET"
            End If
        Else
            strDisUnitsCode = ""
        End If


        ' A single-value array, written once for this criterion.
        ReDim sngDisValue(0)

        sngDisValue(0) = CSng(dblDisValue)

        HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                          datDisPoint,
                          sngDisValue, strDisUnitsCode,
                          "PER-AVER", 0, lngIstat)


    End Sub

    ''' <summary>
    ''' Writes each value under the annual element as its own one-value series, dated a day after
    ''' its date attribute, under the first label with e set to 1DAY. With stage data it repeats
    ''' this for value2 under the second label. It overwrites pnbase.c and pnbase.e, so the c the
    ''' caller chose is not kept.
    ''' </summary>
    Private Sub WriteAnnuals2(ByVal eltAnnual As System.Xml.XmlElement,
                              ByRef pnbase As typPathname,
                              ByRef lngIstat As Integer)
        '*******************************************************************************

        Dim sngDeltas() As Single
        Dim datDelta As Date
        Dim eltsDeltas As System.Xml.XmlNodeList
        Dim eltDelta As Xml.XmlElement
        Dim strDeltaUnitsCode As String = ""

        ' GetElementsByTagName finds value elements at any depth under the annual element.
        eltsDeltas = eltAnnual.GetElementsByTagName("value")

        pnbase.e = "1DAY"
        pnbase.c = Microsoft.VisualBasic.IIf(mDataLabel1.Length > 64,
                                                      mDataLabel1.Substring(0, Math.Min(64, mDataLabel1.Length)), mDataLabel1)

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI Then
                strDeltaUnitsCode = "CMS"
            Else
                strDeltaUnitsCode = "CFS"
            End If

        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI = True Then
                strDeltaUnitsCode = "METERS"
            Else
                strDeltaUnitsCode = "FEET"
            End If

        Else

            strDeltaUnitsCode = ""

        End If

        ' Each element is stored as a separate call carrying its own date, not as one continuous
        ' array.
        For Each eltDelta In eltsDeltas  ' not a subseason by season result loop per season has new date

            ReDim sngDeltas(0)
            Dim dbl As Double
            ' NumberStyles.Any accepts exponents and currency symbols that the Number style used
            ' elsewhere rejects. Empty text is tested first and gives -901.
            If eltDelta.InnerText = "" OrElse
                Not Double.TryParse(eltDelta.InnerText,
                                    System.Globalization.NumberStyles.Any, getCulture, dbl) Then

                sngDeltas(0) = -901!

            Else

                sngDeltas(0) = CSng(dbl)

            End If

            datDelta = Date.Parse(eltDelta.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

            HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                datDelta,
                                sngDeltas, strDeltaUnitsCode,
                                "PER-AVER", 0, lngIstat)


        Next eltDelta

        If mblnHasStageData Then

            ' The second pass reads value2 and switches c to PartC's second label, which also
            ' changes the units lookup.
            eltsDeltas = eltAnnual.GetElementsByTagName("value2")
            'New stage U/s name
            pnbase.c = PartC(mDataLabel2, 64)

            If pnbase.c.IndexOf("FLOW") >= 0 Then

                If mblnUseSI Then
                    strDeltaUnitsCode = "CMS"
                Else
                    strDeltaUnitsCode = "CFS"
                End If

            ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

                If mblnUseSI Then
                    strDeltaUnitsCode = "METERS"
                Else
                    strDeltaUnitsCode = "FEET"
                End If

            Else

                strDeltaUnitsCode = ""

            End If


            For Each eltDelta In eltsDeltas  ' not a subseason by season result loop per season has new date

                ReDim sngDeltas(0)
                Dim dbl As Double
                If eltDelta.InnerText = "" Or
                    Not Double.TryParse(eltDelta.InnerText,
                                        System.Globalization.NumberStyles.Any, getCulture, dbl) Then

                    sngDeltas(0) = -901!

                Else

                    sngDeltas(0) = CSng(dbl)

                End If

                datDelta = Date.Parse(eltDelta.GetAttribute("date"), System.Globalization.CultureInfo.InvariantCulture).AddDays(1)

                HecDssFile.ZSRTS(HecDssFile.FormPathname(pnbase),
                                    datDelta,
                                    sngDeltas, strDeltaUnitsCode,
                                    "PER-AVER", 0, lngIstat)

            Next eltDelta

        End If

    End Sub

    ''' <summary>
    ''' Stores a frequency or duration curve from the ranked value rows of an analysis element. Each
    ''' row with a non-empty rank adds its freq attribute and the child named by strDeltaVar in
    ''' lower case, q or z. d becomes the lowest and highest wy among those rows, e is cleared, and
    ''' the pathname is purged under every catalog d before ZSPD stores it.
    ''' </summary>
    Private Sub WriteFreq2(ByVal eltFreqtable As Xml.XmlElement,
                            ByRef pnbase As typPathname,
                            ByRef strAnalysis As String,
                            ByRef strDeltaVar As String,
                            ByRef lngIstat As Integer)
        '*******************************************************************************

        Dim strUnitsCode As String
        Dim strPP As String
        Dim PPCode As Integer
        Dim eltsRows As System.Xml.XmlNodeList
        Dim eltRow As Xml.XmlElement

        ' The pp attribute is converted as a number to the enum, so non-numeric text throws.
        Dim enuPP As QZData.enuPlotPosns = CType(eltFreqtable.GetAttribute("pp"), QZData.enuPlotPosns)

        Select Case enuPP
            Case QZData.enuPlotPosns.ppCalifornia : strPP = "CALIFORNIA"
            Case QZData.enuPlotPosns.ppWeibull : strPP = "WEIBULL"
            Case QZData.enuPlotPosns.ppMedAsym, QZData.enuPlotPosns.ppMedian : strPP = "MEDIAN"
            Case QZData.enuPlotPosns.ppNormal : strPP = "NORMAL"
            Case QZData.enuPlotPosns.ppGumbel : strPP = "GUMBEL"
            Case QZData.enuPlotPosns.ppBeard : strPP = "BEARD"
            Case QZData.enuPlotPosns.ppDiscrete : strPP = "DISCRETE"
            Case QZData.enuPlotPosns.ppCunnane : strPP = "CUNNANE"
            Case Else : strPP = "UNK"
        End Select

        eltsRows = eltFreqtable.GetElementsByTagName("value")
        Dim lngNumberOfCurves As Integer = 1 ' second vector value stage
        Dim astrParmNames(lngNumberOfCurves - 1) As String
        Dim lngIDS As Integer = 0 ' number of rows (qz count) aka freq count
        Dim intStartWY As Integer = 9999
        Dim intEndWY As Integer = 0

        ' The first pass counts the ranked rows and finds the wy range. Val turns a missing or
        ' non-numeric wy into 0. Rows with wy 1990, 1985 and 2001 give a range of 1985 to 2001.
        For Each eltRow In eltsRows
            If Not String.IsNullOrEmpty(eltRow.GetAttribute("rank")) Then

                If eltRow.GetAttribute("rank") <> "" Then
                    lngIDS = lngIDS + 1
                    PPCode = CInt(Val(eltRow.GetAttribute("wy")))

                    If PPCode > intEndWY Then
                        intEndWY = PPCode
                    End If
                    If PPCode < intStartWY Then
                        intStartWY = PPCode
                    End If


                End If

            End If

        Next eltRow


        ' Two columns of lngIDS slots each. With no ranked rows the array is empty, and d becomes
        ' 9999-0 from the starting bounds.
        Dim sngTheArray(CInt(lngIDS * (lngNumberOfCurves + 1) - 1)) As Single

        Dim rownumber As Integer = 1

        For Each eltRow In eltsRows

            With eltRow

                If Not String.IsNullOrEmpty(eltRow.GetAttribute("rank")) Then

                    If eltRow.GetAttribute("rank") <> "" Then

                        ' Frequencies fill the first half and values the second, in row order.
                        ' Double.Parse throws on a missing freq or value child.
                        sngTheArray(rownumber - 1) = CSng(Double.Parse(.GetAttribute("freq"), getCulture))
                        sngTheArray(lngIDS + rownumber - 1) = CSng(Double.Parse(.SelectSingleNode(strDeltaVar.ToLower).InnerText, getCulture))

                        rownumber += 1


                    End If

                End If

            End With

        Next eltRow

        ' Both FREQ and DUR get start-end. Any other analysis keeps the caller's d.
        If strAnalysis = "FREQ" Then
            pnbase.d = CStr(intStartWY) & "-" & CStr(intEndWY)
        ElseIf strAnalysis = "DUR" Then
            If intStartWY = intEndWY Then
                pnbase.d = CStr(intStartWY) & "-" & CStr(intEndWY)
            Else
                pnbase.d = CStr(intStartWY) & "-" & CStr(intEndWY)
            End If
        End If

        pnbase.e = ""
        ' The purge runs after d and e are set, so the pathname it forms matches the one stored
        ' next.
        PurgePPData(pnbase, intStartWY, intEndWY)

        Dim strDataType As String = "UNT"
        Dim strOptions As String = " "
        Dim strUnitsCode2 As String = "UNT"

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI = True Then
                strUnitsCode = "CMS"
            Else
                strUnitsCode = "CFS"
            End If
        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strUnitsCode = "METERS"
            Else
                strUnitsCode = "FEET"
            End If
        Else
            strUnitsCode = ""
        End If

        If strAnalysis = "FREQ" Then

            astrParmNames(0) = "EXCEED_FREQ"

        Else

            astrParmNames(0) = "EXCEED_DUR"

        End If

        Dim LngPathNamesToRetrieve As Integer = 1

        Dim lngIStat2 As Integer = 0
        ' ZSPD gets lngIDS ordinates for one curve. lngIstat carries the status back to
        ' SetOutputCodes.
        HecDssFile.ZSPD(HecDssFile.FormPathname(pnbase), lngIDS, lngNumberOfCurves, LngPathNamesToRetrieve, strOptions, strUnitsCode2, strUnitsCode, strDataType, sngTheArray, astrParmNames, lngIStat2, lngIstat)

    End Sub

    ''' <summary>
    ''' Stores a small paired-data record for one criterion. In range mode it finds the elements
    ''' matching range_min and range_max and writes both points for an X2 - RANGE pathname, or else
    ''' one point whose frequency is the gap between them. Otherwise it writes the selected point:
    ''' the analysis row with sel = -1, or else the criterion's result. d and e are cleared and old
    ''' records purged first.
    ''' </summary>
    Private Sub WritePPConst(ByVal eltCriterion As System.Xml.XmlElement,
                            ByRef pnbase As typPathname,
                            ByRef strAnalysis As String,
                            ByRef strDeltaVar As String,
                            ByRef lngIstat As Integer)
        '*******************************************************************************

        Dim eltsRows As System.Xml.XmlNodeList
        Dim eltCriterionRow As Xml.XmlElement
        Dim strUnitsCode As String = ""
        Dim IsRangeItems As Boolean = False
        Dim strUnitsCode2 As String
        ' FREQ reads freqanalysis. Any other analysis reads duranalysis, which must exist.
        If strAnalysis = "FREQ" Then

            eltCriterionRow = DirectCast(eltCriterion.SelectSingleNode("freqanalysis"),
                           Xml.XmlElement)

        Else

            eltCriterionRow = DirectCast(eltCriterion.SelectSingleNode("duranalysis"),
                           Xml.XmlElement)

        End If

        ' Range mode needs the attribute present and true, the same test WriteFreqAndRangeResult
        ' uses to pick the pathnames.
        IsRangeItems = eltCriterionRow.HasAttribute("israngelookup") AndAlso
                        Convert.ToBoolean(eltCriterionRow.GetAttribute("israngelookup"))

        eltsRows = eltCriterionRow.GetElementsByTagName("value")

        Dim lngNumberOfCurves As Integer = 1 ' second vector value stage
        Dim astrParmNames(lngNumberOfCurves - 1) As String
        Dim lngClasses As Integer = 1
        Dim sngBins As New List(Of Single)

        If IsRangeItems Then
            ' if not true, then just one option reading from criterion flowduration tag
            ' First get the entries for range_min and range_max to compute the number of classes

            Dim eltMin As Xml.XmlElement = CType(eltCriterion.SelectSingleNode(String.Format("result[{0}={1}]", strDeltaVar.ToLower, eltCriterionRow.GetAttribute("range_min"))), Xml.XmlElement)

            ' The lookup is an XPath equality on the q or z child, for example result[q=120.5]
            ' when range_max is 120.5. XPath compares numerically, so 120.50 in the data also
            ' matches.
            Dim eltMax As Xml.XmlElement = CType(eltCriterion.SelectSingleNode(String.Format("result[{0}={1}]", strDeltaVar.ToLower, eltCriterionRow.GetAttribute("range_max"))), Xml.XmlElement)
            ' When the criterion has no matching result, the analysis element's value rows are
            ' searched instead.
            If IsNothing(eltMax) Then
                eltMax = CType(eltCriterionRow.SelectSingleNode(String.Format("value[{0} = {1}]", strDeltaVar.ToLower, eltCriterionRow.GetAttribute("range_max"))), Xml.XmlElement)
            End If
            If IsNothing(eltMin) Then
                eltMin = CType(eltCriterionRow.SelectSingleNode(String.Format("value[{0} = {1}]", strDeltaVar.ToLower, eltCriterionRow.GetAttribute("range_min"))), Xml.XmlElement)
            End If

            ' A range pathname gets two ordinates, stored as max freq and min freq, then max value
            ' and min value.
            If pnbase.f.Contains("X2 - RANGE") Then

                lngClasses = 2

                sngBins.Add(CSng(Double.Parse(eltMax.GetAttribute("freq"), getCulture)))
                sngBins.Add(CSng(Double.Parse(eltMin.GetAttribute("freq"), getCulture)))


                sngBins.Add(CSng(Double.Parse(eltMax.SelectSingleNode(strDeltaVar.ToLower).InnerText, getCulture)))
                sngBins.Add(CSng(Double.Parse(eltMin.SelectSingleNode(strDeltaVar.ToLower).InnerText, getCulture)))


            Else

                Dim dblMax As Double = Double.Parse(eltMax.GetAttribute("freq"), getCulture)
                Dim dblMin As Double = Double.Parse(eltMin.GetAttribute("freq"), getCulture)
                ' Otherwise there is one ordinate: the range's width in frequency, then 0.
                ' Frequencies 0.1 and 0.6 give 0.5.
                sngBins.Add(CSng(Math.Abs(dblMin - dblMax)))
                sngBins.Add(0)

            End If

        Else
            ' The default pair 0, 0 remains when neither a selected row nor a result is found.
            sngBins.Add(0)
            sngBins.Add(0)

            ' A value row marked sel = -1 takes precedence over the criterion's result.
            Dim eltfreqcondition As Xml.XmlElement = DirectCast(eltCriterionRow.SelectSingleNode("value[@sel = '-1']"), Xml.XmlElement)
            If IsNothing(eltfreqcondition) Then
                eltfreqcondition = CType(eltCriterion.SelectSingleNode("result"), Xml.XmlElement)
            End If


            If Not IsNothing(eltfreqcondition) Then
                sngBins(0) = CSng(Double.Parse(eltfreqcondition.GetAttribute("freq"), getCulture))
                sngBins(1) = CSng(Double.Parse(eltfreqcondition.SelectSingleNode(strDeltaVar.ToLower).InnerText, getCulture))
            End If

        End If

        ' d and e are cleared so the purge and the write use the same pathname, and every catalog
        ' d for A and B is purged.
        pnbase.d = ""
        pnbase.e = ""
        PurgePPData(pnbase, 0, 0)
        strUnitsCode2 = "UNT"
        Dim strDataType As String = "UNT"
        Dim strOptions As String = " "

        If pnbase.c.IndexOf("FLOW") >= 0 Then

            If mblnUseSI = True Then
                strUnitsCode = "CMS"
            Else
                strUnitsCode = "CFS"
            End If
        ElseIf pnbase.c.IndexOf("STAGE") >= 0 Then

            If mblnUseSI Then
                strUnitsCode = "METERS"
            Else
                strUnitsCode = "FEET"
            End If
        Else
            strUnitsCode = ""
        End If

        If strAnalysis = "FREQ" Then
            astrParmNames(0) = "EXCEED_FREQ"
        Else
            astrParmNames(0) = "EXCEED_DUR"
        End If

        ' An X3 statistic is stored with no curve name and blank units.
        If pnbase.f.Contains("X3 - STATISTICAL RESULT") Then
            astrParmNames(0) = ""
            strUnitsCode = " "
            strOptions = " "
        End If

        Dim lngPathNamesToRetrieve As Integer = 1

        Dim lngIStat2 As Integer = 0

        ' lngClasses is 2 only for a range pathname in range mode, and 1 in every other case.
        HecDssFile.ZSPD(HecDssFile.FormPathname(pnbase),
                            lngClasses,
                            lngNumberOfCurves,
                            lngPathNamesToRetrieve,
                            strOptions,
                            strUnitsCode2,
                            strUnitsCode,
                            strDataType,
                            sngBins.ToArray,
                            astrParmNames,
                            lngIStat2, lngIstat)


    End Sub

#Region "Catalog Code"

    ''' <summary>
    ''' Builds mDatTable from a catalog text file. HecDssFile.MakeCat writes &lt;name&gt;.dsc beside
    ''' the DSS file. The first ten lines are skipped, each later line is split on slashes into
    ''' record number, tag and parts A to F, and the file is deleted afterwards. A read or parse
    ''' failure closes the reader and is rethrown as a general exception naming CatAsDataSet. Each
    ''' call replaces the table, so purges see the catalog as of the latest call.
    ''' </summary>
    Public Sub FillDSSCatRS(ByVal strDSSFile As String)

        Dim lngRecNum As Integer
        Dim strTag As String = ""

        Dim DSSCatDS As New DataSet("DSSCatalog")
        ' A new DataSet and table are created on every call, so rows from a previous load never
        ' remain.
        mDatTable = DSSCatDS.Tables.Add("PathNames")
        Dim strSourceTable As String = "CatAsDataSet"

        Try

            With mDatTable.Columns
                .Add("RecNum", Type.GetType("System.Int32"))    ' one based counter
                .Add("Tag", Type.GetType("System.String")) ' previous pathname
                .Add("A", Type.GetType("System.String"))
                .Add("B", Type.GetType("System.String"))
                .Add("C", Type.GetType("System.String"))
                .Add("D", Type.GetType("System.String"))
                .Add("E", Type.GetType("System.String"))
                .Add("F", Type.GetType("System.String"))
            End With

            ' run.dss in a folder gives run.dsc in the same folder.
            Dim p As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(strDSSFile),
                                                     System.IO.Path.GetFileNameWithoutExtension(strDSSFile) & ".dsc")
            HecDssFile.MakeCat(p)

            Dim pnPath As typPathname = typPathname.CreateInstance()
            Dim reader As IO.TextReader
            Dim temp() As String
            Try
                'open the file for reading
                reader = New IO.StreamReader(p)

                ' Ten lines are skipped as the header, and only when the file has any content.
                If Not reader.Peek = -1 Then
                    For counter = 1 To 10
                        reader.ReadLine()
                    Next
                End If

                ' BeginLoadData and EndLoadData bracket the row adds, switching off notifications
                ' and constraint checks while loading.
                mDatTable.BeginLoadData()
                Do While True
                    If reader.Peek = -1 Then Exit Do

                    ' Splitting on / gives the record-number-and-tag field first and the six parts
                    ' after it. For the text /A1/B1/C1//1DAY/F1/ after that field, the parts are
                    ' A1, B1, C1, an empty D, 1DAY and F1. A line with fewer than six slashes
                    ' throws and ends the load.
                    temp = Split(reader.ReadLine(), "/")
                    strTag = Trim(Mid(temp(0), 8))

                    ' The first eight characters must form a number after trimming. The tag is the
                    ' text from the eighth character on.
                    lngRecNum = CType(Trim(Left(temp(0), 8)), Long)

                    pnPath.a = temp(1)
                    pnPath.b = temp(2)
                    pnPath.c = temp(3)
                    pnPath.d = temp(4)
                    pnPath.e = temp(5)
                    pnPath.f = temp(6)

                    Dim r As DataRow = mDatTable.NewRow()
                    r("RecNum") = lngRecNum
                    r("Tag") = Trim(strTag)
                    r("A") = pnPath.a
                    r("B") = pnPath.b
                    r("C") = pnPath.c
                    r("D") = pnPath.d
                    r("E") = pnPath.e
                    r("F") = pnPath.f
                    mDatTable.Rows.Add(r)

                Loop

                'close the reader
                reader.Close()
                ' A failed delete of the temporary catalog file is ignored.
                If IO.File.Exists(p) Then
                    Try
                        IO.File.Delete(p)
                    Catch ex As Exception

                    End Try

                End If
                mDatTable.EndLoadData()

            Catch ex As Exception
                ' The reader is closed before the failure is rethrown, so the .dsc file is not
                ' left open.
                If Not IsNothing(reader) Then reader.Close()
                Throw New Exception("Error vbObjectError + DSSErrors.dssCatalogIssue  in " & strSourceTable)
            End Try

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Returns the label for Z records, cut to intlen characters, or STAGE when a rating curve is
    ''' flagged. With intlen 60, a 70-character label keeps its first 60 characters. A flagged
    ''' rating curve always yields STAGE, which also makes the units FEET or METERS.
    ''' </summary>
    Private Function PartC(ByVal strDataLabel As String, ByVal intlen As Integer) As String

        ' Only one situation when stage data is available is in a rating curve build and it has flowname is in dataname 
        Dim s As String = strDataLabel

        ' The rating-curve flag overrides the label entirely, whatever text was passed in.
        If mblnRatingCurve Then
            s = "STAGE"
        End If

        Return Microsoft.VisualBasic.IIf(s.Length > intlen,
            s.Substring(0, Math.Min(intlen, s.Length)), s)

    End Function

#End Region

End Class
