' Loads one series from HDF5-derived flow and stage values into the class's daily arrays msngQ and
' msngZ, and writes those arrays to HEC-DSS files. PopulateFromHDF5 first reads the DSS pathname
' parts and date limits from meltDSSinfo. It then builds the arrays, stores the parts and dates
' back through SetDSSInfo, and labels each record written with GetMyUnits. SetHDF5DSSInfo writes
' the same kind of attributes into another instance's DSSInfo, taking its C parts from the HDF5
' table data types. PopulateFromHDF5 depends on meltDSSinfo, msngQ, msngZ, mblnHasStageData and
' mblnRatingCurve. Populate picks a DSS or a text reader from the extension of TSRecordFile.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Xml
Imports System.Text
Imports H5Assist

Partial Public Class QZData
    Implements ICloneable



    ''' <summary>
    ''' Fills msngQ and msngZ from the arrays stored under lngRowCol, then writes daily records. The
    ''' steps run in a fixed order: check the step, trim the lists to the configured row range, read
    ''' the parts and date overrides from meltDSSinfo, build the arrays, store parts and dates with
    ''' SetDSSInfo, then write to the Arrays, cache and output files as the flags allow. If
    ''' lngRowCol is absent from a dictionary it reads, the Item call throws.
    ''' </summary>
    Public Sub PopulateFromHDF5(ByVal WorkingFolder As String, ByVal OutputDssFile As String, ByVal lngRowCol As Long, ByVal CacheHecDssFile As HecLib.HecDssFile,
                                ByRef dictHDFDataFlow As SortedDictionary(Of Long, Double()), ByRef dictHDFDataStage As SortedDictionary(Of Long, Double()),
                                ByVal lstDatesForWindow As List(Of Date), ByVal UseCacheHDF As Boolean, ByVal ArraysHecDssFile As HecLib.HecDssFile,
                                ByVal WriteHDFToInput As Boolean, ByVal WriteInitialHDFDataToInput As Boolean,
                                Optional ByRef Dom2DSSin As clsDom2Dss = Nothing)
        Dim objHDF5Transform As HDF5Transform = New HDF5Transform
        Dim lstHDFDataFlow As List(Of Double) = New List(Of Double)
        Dim lstHDFDataStage As List(Of Double) = New List(Of Double)
        Dim strUnitsIn As String = ""
        Dim strUnitsStageIn As String = ""
        Dim errVal As Integer
        Dim lngINtervalMinutes As Long = 0
        Dim objreturn As Object
        Dim datStartdss As Date
        Dim datStartDataDate As Date 'this is the where the data starts according to the hdf5 table time stamps
        Dim datEndDataDate As Date
        Dim strApartFlow As String
        Dim strApartStage As String
        Dim strBPartFlowIn As String
        Dim strBPartStageIn As String
        Dim strCPartFlowIn As String
        Dim strCPartStageIn As String
        Dim strFPartFlowIn As String
        Dim strFPartStageIn As String
        Dim strDPartStage As String
        Dim strEPartStage As String
        ' Date attributes are always written and parsed with en-US, so the stored text reads back
        ' the same whatever the machine's culture.
        Dim engCI As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        Dim dictHDFDailyFlow As SortedDictionary(Of Date, Double)
        Dim dictHDFDailyStage As SortedDictionary(Of Date, Double)

        Dim PathTimeStepFromFlow As clsDom2Dss.typPathname
        Dim PathTimeStepFromStage As clsDom2Dss.typPathname

        Dim PathDailyFlow As clsDom2Dss.typPathname
        Dim PathDailyStage As clsDom2Dss.typPathname
        Dim strPathname As String
        Dim strUnits As String

        ' The step comes from the spacing of the window dates. A result of 0 or anything above
        ' 1440 (one day) is rejected, so only sub-daily or daily steps reach the conversion below.
        lngINtervalMinutes = GetIntervalInMinutes(lstDatesForWindow)
        CheckSetEFM_RM()

        If lngINtervalMinutes = 0 OrElse lngINtervalMinutes > 1440 Then
            Throw New Exception($"{EFM_RM.GetString("01219")} {lngINtervalMinutes}.")
        End If

        ' ToList builds a new list, so the trimming below leaves the dictionary's array untouched.
        lstHDFDataFlow = dictHDFDataFlow.Item(lngRowCol).ToList
        strUnitsIn = HDF5ImportObj.InputTimesSeriesTables.Item(0).Units

        ' With one table, stage is a second copy of the flow values, so trimming, array filling
        ' and raw writes treat both lists the same way.
        If HDF5ImportObj.UseBothInputTimesSeriesTables = True Then
            lstHDFDataStage = dictHDFDataStage.Item(lngRowCol).ToList
            strUnitsStageIn = HDF5ImportObj.InputTimesSeriesTables.Item(1).Units

        Else
            lstHDFDataStage = dictHDFDataFlow.Item(lngRowCol).ToList
        End If

        If HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowUseEnd = True Then
            ' The end row is an inclusive index into the untrimmed list. With 10 values (0 to 9)
            ' and an end row of 6, RemoveRange(7, 3) drops indexes 7 to 9 and leaves 7 values. The
            ' stage list is trimmed by the flow list's count.
            If (lstHDFDataFlow.Count - 1) >= HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowEnd Then
                lstHDFDataFlow.RemoveRange(HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowEnd + 1, (lstHDFDataFlow.Count - 1) - HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowEnd)
                lstHDFDataStage.RemoveRange(HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowEnd + 1, (lstHDFDataStage.Count - 1) - HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowEnd)

            Else
                Dim errString As String = $"{EFM_RM.GetString("01220")} {lstHDFDataFlow.Count - 1}."
                Throw New Exception(errString)
            End If

        End If

        ' Start trimming runs after end trimming, so the start row still counts from the original
        ' first value but is checked against the shortened count. Continuing the example, a start
        ' row of 2 removes two values and keeps original indexes 2 to 6.
        If HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowUseStart = True Then
            If (lstHDFDataFlow.Count - 1) >= HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowStart Then
                lstHDFDataFlow.RemoveRange(0, HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowStart)
                lstHDFDataStage.RemoveRange(0, HDF5ImportObj.InputDateAndTimeHDFTableNameColumnRowStart)

            Else
                Dim errString As String = $"{EFM_RM.GetString("01221")} {lstHDFDataFlow.Count - 1}."
                Throw New Exception(errString)
            End If
        End If

        ' datStartdss stays at the first window date and is the start used for the raw time-step
        ' writes. The data range defaults to the whole window unless meltDSSinfo holds stored
        ' limits.
        datStartdss = lstDatesForWindow(0)
        datStartDataDate = lstDatesForWindow(0)
        datEndDataDate = lstDatesForWindow(lstDatesForWindow.Count - 1)

        strApartFlow = TSIdentifier
        strApartStage = TSIdentifier
        strBPartFlowIn = ""
        strBPartStageIn = ""
        strCPartFlowIn = ""
        strCPartStageIn = ""
        strFPartFlowIn = ""
        strFPartStageIn = ""
        strDPartStage = ""
        strEPartStage = ""

        '=========================================set dss info
        With meltDSSinfo

            ' SetDSSInfo writes these as "MM/dd/yyyy HH:mm:ss" in en-US, or as empty strings, so
            ' an empty value keeps the window default.
            If .GetAttribute("starting") <> "" Then
                datStartDataDate = Date.Parse(.GetAttribute("starting"), engCI)
            End If

            If .GetAttribute("ending") <> "" Then
                datEndDataDate = Date.Parse(.GetAttribute("ending"), engCI)
            End If

            ' Null results become empty strings, so the pathname parts and the comparisons with ""
            ' below never see Nothing.
            strBPartFlowIn = .GetAttribute("BpartFlow")
            If strBPartFlowIn Is Nothing Then strBPartFlowIn = ""

            strBPartStageIn = .GetAttribute("BpartStage")
            If strBPartStageIn Is Nothing Then strBPartStageIn = ""

            strCPartStageIn = .GetAttribute("CpartStage")
            If strCPartStageIn Is Nothing Then strCPartStageIn = ""
            mDataLabel2 = strCPartStageIn
            ' mblnHasStageData is only ever set to True here. An empty C stage part leaves
            ' whatever value it already had, and that value decides whether stage records are
            ' written.
            If mDataLabel2 <> "" Then mblnHasStageData = True
            strCPartFlowIn = .GetAttribute("CpartFlow")
            If strCPartFlowIn Is Nothing Then strCPartFlowIn = ""
            mDataLabel1 = strCPartFlowIn
            strFPartFlowIn = .GetAttribute("FpartFlow")
            If strFPartFlowIn Is Nothing Then strFPartFlowIn = ""
            strFPartStageIn = .GetAttribute("FpartStage")
            If strFPartStageIn Is Nothing Then strFPartStageIn = ""

            ' An empty RatingCurve attribute loads the D and E stage parts and sets the flag to
            ' True. Otherwise CBool converts the stored text, for example "false" gives False.
            objreturn = .GetAttribute("RatingCurve")
            If Convert.IsDBNull(objreturn) OrElse Len(objreturn.ToString) = 0 Then

                If .HasAttribute("DpartStage") Then
                    strDPartStage = .GetAttribute("DpartStage")
                    If strDPartStage Is Nothing Then strDPartStage = ""
                End If

                If .HasAttribute("EpartStage") Then
                    strEPartStage = .GetAttribute("EpartStage")
                    If strEPartStage Is Nothing Then strEPartStage = ""
                End If

                mblnRatingCurve = True
            Else
                mblnRatingCurve = CBool(objreturn)
            End If
        End With


        'get the time series for the patches from the tables
        dictHDFDailyFlow = New SortedDictionary(Of Date, Double)
        dictHDFDailyStage = New SortedDictionary(Of Date, Double)

        ' Direct copy is used only for a daily step whose transform is not None or whose series
        ' type is not Average. Every other case, such as a 60-minute step or a daily Average
        ' series with no transform, goes through ConvertToDaily.
        If lngINtervalMinutes = 1440 AndAlso (CType(HDF5ImportObj.InputTimeSeriesValues.TimeSeriesTransformType, HDF5Transform.TransFormType) <>
                                                          HDF5Transform.TransFormType.None OrElse
                                                          CType(HDF5ImportObj.InputTimeSeriesValues.TimeSeriesType, HDF5Transform.TSType) <>
                                                            HDF5Transform.TSType.Average) Then
            ' Each value stamped at date D is stored at day D-1. With a start of Jan 2 and an end
            ' of Jan 11, the arrays hold 10 days, from Jan 1 to Jan 10. A stored period that is no
            ' window date starts at the first window date in it and ends at the last one in it.
            datStartDataDate = lstDatesForWindow.Find(Function(d) d >= datStartDataDate)
            datEndDataDate = lstDatesForWindow.FindLast(Function(d) d <= datEndDataDate)
            Dim dHDFStartDate As Date = DateAdd(DateInterval.Day, -1, datStartDataDate)
            Dim dHDFEndDate As Date = DateAdd(DateInterval.Day, -1, datEndDataDate)
            Dim lngStartIndex As Integer
            Dim lngEndIndex As Integer
            Dim lngLoop As Integer

            msngQ = New TimeLineArray(CInt((dHDFEndDate - dHDFStartDate).TotalDays + 1), GetDays(dHDFStartDate))
            msngZ = New TimeLineArray(CInt((dHDFEndDate - dHDFStartDate).TotalDays + 1), GetDays(dHDFStartDate))

            ' The loop assumes value i of the trimmed lists belongs to window date i.
            lngStartIndex = lstDatesForWindow.IndexOf(datStartDataDate)
            lngEndIndex = lstDatesForWindow.IndexOf(datEndDataDate)

            ' Window date i takes value i, stored in the slot of the day before it.
            ' CheckSetMissingValue is applied to both values only when mblnCheckMissing is set.
            For lngLoop = lngStartIndex To lngEndIndex
                If mblnCheckMissing = True Then
                    'flow
                    msngQ.Value(GetDays(DateAdd(DateInterval.Day, -1, lstDatesForWindow.Item(lngLoop)))) = CheckSetMissingValue(lstHDFDataFlow.Item(lngLoop))
                    'stage
                    msngZ.Value(GetDays(DateAdd(DateInterval.Day, -1, lstDatesForWindow.Item(lngLoop)))) = CheckSetMissingValue(lstHDFDataStage.Item(lngLoop))
                Else
                    'flow
                    msngQ.Value(GetDays(DateAdd(DateInterval.Day, -1, lstDatesForWindow.Item(lngLoop)))) = lstHDFDataFlow.Item(lngLoop)
                    'stage
                    msngZ.Value(GetDays(DateAdd(DateInterval.Day, -1, lstDatesForWindow.Item(lngLoop)))) = lstHDFDataStage.Item(lngLoop)
                End If
            Next
        Else
            ' ConvertToDaily receives the data range, the window dates, the values, the transform
            ' and series types, and the missing-data markers parsed with Double.Parse in the
            ' current culture. It returns daily values keyed by date.
            Try
                If HDF5ImportObj.UseBothInputTimesSeriesTables = True Then
                    dictHDFDailyFlow = objHDF5Transform.ConvertToDaily(datStartDataDate, datEndDataDate,
                                                                              lstDatesForWindow.ToArray, lstHDFDataFlow.ToArray,
                                                                              CType(HDF5ImportObj.InputTimeSeriesValues.TimeSeriesTransformType, HDF5Transform.TransFormType),
                                                                            CType(HDF5ImportObj.InputTimeSeriesValues.TimeSeriesType, HDF5Transform.TSType),
                                                                            HDF5ImportObj.InputTimeSeriesValues.MissingDataIdentifiers.ConvertAll(New Converter(Of String, Double)(AddressOf Double.Parse)),
                                                                            mblnCheckMissing)

                    dictHDFDailyStage = objHDF5Transform.ConvertToDaily(datStartDataDate, datEndDataDate,
                                                                        lstDatesForWindow.ToArray, lstHDFDataStage.ToArray,
                                                                           CType(HDF5ImportObj.InputTimeSeriesValues.TimeSeriesTransformType, HDF5Transform.TransFormType),
                                                                            CType(HDF5ImportObj.InputTimeSeriesValues.TimeSeriesType, HDF5Transform.TSType),
                                                                            HDF5ImportObj.InputTimeSeriesValues.MissingDataIdentifiers.ConvertAll(New Converter(Of String, Double)(AddressOf Double.Parse)),
                                                                            mblnCheckMissing)

                Else
                    dictHDFDailyFlow = objHDF5Transform.ConvertToDaily(datStartDataDate, datEndDataDate,
                                                                       lstDatesForWindow.ToArray, lstHDFDataFlow.ToArray,
                                                                       CType(HDF5ImportObj.InputTimeSeriesValues.TimeSeriesTransformType, HDF5Transform.TransFormType),
                                                                            CType(HDF5ImportObj.InputTimeSeriesValues.TimeSeriesType, HDF5Transform.TSType), HDF5ImportObj.InputTimeSeriesValues.MissingDataIdentifiers.ConvertAll(New Converter(Of String, Double)(AddressOf Double.Parse)), mblnCheckMissing)
                    ' Both variables then refer to the same dictionary, so the stage array
                    ' receives the flow values.
                    dictHDFDailyStage = dictHDFDailyFlow
                End If

            Catch ex As Exception
                ' Only a length mismatch turns into its own message. For example, 10 dates and 8
                ' values report dates(0) and dates(7). With equal counts the error is dropped, the
                ' dictionary of the failed call stays as created above, and the empty check below
                ' throws instead.
                If lstDatesForWindow.Count > lstHDFDataFlow.Count Then
                    Dim errString As String = $"{EFM_RM.GetString("01222")} {EFM_RM.GetString("01223")} {lstDatesForWindow.Item(0)} {lstDatesForWindow.Item(lstHDFDataFlow.Count - 1)}."
                    Throw New Exception(errString)
                ElseIf lstHDFDataFlow.Count > lstDatesForWindow.Count Then
                    Dim errString As String = $"{EFM_RM.GetString("01224")}."
                    Throw New Exception(errString)
                End If
            Finally
                objHDF5Transform = Nothing
            End Try

            ' A run that produced no daily values stops here, before the arrays are sized from the
            ' first and last keys.
            If dictHDFDailyFlow.Count = 0 OrElse dictHDFDailyStage.Count = 0 Then
                Throw New Exception($"{EFM_RM.GetString("01225")}.")
            End If

            ' Keys are shifted back one day, as in the direct branch. Keys Jan 2 to Jan 11 give
            ' arrays from Jan 1 to Jan 10, with 9 days + 1 = 10 slots.
            datStartDataDate = DateAdd(DateInterval.Day, -1, dictHDFDailyFlow.Keys.First)
            datEndDataDate = DateAdd(DateInterval.Day, -1, dictHDFDailyFlow.Keys.Last)

            msngQ = New TimeLineArray(CInt((datEndDataDate - datStartDataDate).TotalDays + 1), GetDays(datStartDataDate))
            msngZ = New TimeLineArray(CInt((datEndDataDate - datStartDataDate).TotalDays + 1), GetDays(datStartDataDate))

            ' Stage keys drive the loop and the flow value is looked up under the same key, so the
            ' flow dictionary is expected to hold every stage key.
            For Each dat As Date In dictHDFDailyStage.Keys.ToList
                If mblnCheckMissing = True Then
                    'flow
                    msngQ.Value(GetDays(DateAdd(DateInterval.Day, -1, dat))) = CheckSetMissingValue(dictHDFDailyFlow.Item(dat))
                    'stage
                    msngZ.Value(GetDays(DateAdd(DateInterval.Day, -1, dat))) = CheckSetMissingValue(dictHDFDailyStage.Item(dat))
                Else
                    'flow
                    msngQ.Value(GetDays(DateAdd(DateInterval.Day, -1, dat))) = dictHDFDailyFlow.Item(dat)
                    msngZ.Value(GetDays(DateAdd(DateInterval.Day, -1, dat))) = dictHDFDailyStage.Item(dat)
                End If
            Next
            ' The unshifted first and last keys are restored. In both branches, datStartDataDate
            ' ends as the date whose value sits in slot 0, and it is both stored by SetDSSInfo and
            ' given to ZSRTS as the start.
            datStartDataDate = dictHDFDailyFlow.Keys.First
            datEndDataDate = dictHDFDailyFlow.Keys.Last
        End If

        ' The rating-curve setting read above is stored back as "true" or "false", which CBool
        ' reads back the same next time. This is not "1", so the D and E parts are not rewritten.
        SetDSSInfo(strApartFlow, strApartStage, strBPartFlowIn, strBPartStageIn,
                   strCPartFlowIn, strCPartStageIn, strFPartFlowIn, strFPartStageIn, strDPartStage, strEPartStage, datStartDataDate, datEndDataDate, mblnRatingCurve.ToString.ToLower)

        'initialize the output paths
        PathDailyFlow = clsDom2Dss.typPathname.CreateInstance()
        PathDailyStage = clsDom2Dss.typPathname.CreateInstance()

        PathTimeStepFromFlow = clsDom2Dss.typPathname.CreateInstance()
        PathTimeStepFromStage = clsDom2Dss.typPathname.CreateInstance()

        ' The time-step paths take A from TSIdentifier, B, C and F from the stored attributes, and
        ' E from the step. No D part is assigned here.
        PathTimeStepFromFlow.a = strApartFlow
        PathTimeStepFromFlow.b = strBPartFlowIn
        PathTimeStepFromFlow.c = strCPartFlowIn
        PathTimeStepFromFlow.e = GetTimeStep(lngINtervalMinutes)
        PathTimeStepFromFlow.f = strFPartFlowIn

        PathTimeStepFromStage.a = strApartStage
        PathTimeStepFromStage.b = strBPartStageIn
        PathTimeStepFromStage.c = strCPartStageIn
        PathTimeStepFromStage.e = GetTimeStep(lngINtervalMinutes)
        PathTimeStepFromStage.f = strFPartStageIn

        ' The daily paths share A, B, C and F with the time-step paths but use E "1DAY".
        PathDailyFlow.a = strApartFlow
        PathDailyFlow.b = strBPartFlowIn
        PathDailyFlow.c = strCPartFlowIn
        PathDailyFlow.e = "1DAY"
        PathDailyFlow.f = strFPartFlowIn

        PathDailyStage.a = strApartStage
        PathDailyStage.b = strBPartStageIn
        PathDailyStage.c = strCPartStageIn
        PathDailyStage.e = "1DAY"
        PathDailyStage.f = strFPartStageIn

        ' Arrays output needs both the class setting WriteInputToArraysOutput and the
        ' WriteHDFToInput argument. Each ZSRTS call gets the pathname, the start date, the values
        ' narrowed to Single, the units, the data type and errVal by reference.
        If WriteInputToArraysOutput = True AndAlso WriteHDFToInput = True Then
            'write the daily hydrograph to the Arrays file
            strPathname = PathDailyFlow.ToString
            strUnits = GetMyUnits(strCPartFlowIn, strUnitsIn)

            ArraysHecDssFile.ZSRTS(strPathname, datStartDataDate, Array.ConvertAll(Of Double, Single)(msngQ.DataArray, AddressOf SingleConverter), strUnits, "PER-AVER", 0, errVal)

            ' A step of one day would have the daily records' pathnames (E part 1DAY) and overwrite them.
            If WriteInitialHDFDataToInput = True AndAlso lngINtervalMinutes <> 1440 Then
                'write the initial data to the hydrographs this is what the original data is read in as
                strPathname = PathTimeStepFromFlow.ToString
                ' The trimmed raw flow values are written as instantaneous values starting at the
                ' first window date. They carry the flow units computed just above.
                ArraysHecDssFile.ZSRTS(strPathname, datStartdss, Array.ConvertAll(Of Double, Single)(lstHDFDataFlow.ToArray, AddressOf SingleConverter), strUnits, "INST-VAL", 0, errVal)


                ' Raw stage is written only when a C stage part has marked the series as having
                ' stage. Its units are recomputed from the stage table's units.
                If mblnHasStageData = True Then
                    strUnits = GetMyUnits(strCPartStageIn, strUnitsStageIn)
                    strPathname = PathTimeStepFromStage.ToString
                    ArraysHecDssFile.ZSRTS(strPathname, datStartdss, Array.ConvertAll(Of Double, Single)(lstHDFDataStage.ToArray, AddressOf SingleConverter), strUnits, "INST-VAL", 0, errVal)
                End If
            End If

            If mblnHasStageData = True Then
                'write the daily stage hydrograph to the Arrays file
                strPathname = PathDailyStage.ToString
                strUnits = GetMyUnits(strCPartStageIn, strUnitsStageIn)
                ArraysHecDssFile.ZSRTS(strPathname, datStartDataDate, Array.ConvertAll(Of Double, Single)(msngZ.DataArray, AddressOf SingleConverter), strUnits, "PER-AVER", 0, errVal)
            End If

        End If
        ' The cache copy holds the same daily records and does not depend on WriteHDFToInput.
        If UseCacheHDF = True Then
            strPathname = PathDailyFlow.ToString
            strUnits = GetMyUnits(strCPartFlowIn, strUnitsIn)
            CacheHecDssFile.ZSRTS(strPathname, datStartDataDate, Array.ConvertAll(Of Double, Single)(msngQ.DataArray, AddressOf SingleConverter), strUnits, "PER-AVER", 0, errVal)

            If mblnHasStageData = True Then
                'write the daily stage hydrograph to the Arrays file
                strPathname = PathDailyStage.ToString
                strUnits = GetMyUnits(strCPartStageIn, strUnitsStageIn)
                CacheHecDssFile.ZSRTS(strPathname, datStartDataDate, Array.ConvertAll(Of Double, Single)(msngZ.DataArray, AddressOf SingleConverter), strUnits, "PER-AVER", 0, errVal)
            End If
        End If

        ' An empty output name skips this write. Otherwise the file is opened for this call only,
        ' and a non-zero ZOPEN result clears meltDump before throwing.
        If OutputDssFile <> "" Then
            Using OutputHecDssFile As New HecLib.HecDssFile
                errVal = OutputHecDssFile.ZOPEN(OutputDssFile)

                If errVal <> 0 Then
                    meltDump = Nothing
                    Throw New Exception("Unable to connect to " & OutputDssFile)
                End If

                'write the daily hydrograph to the Arrays file
                strPathname = PathDailyFlow.ToString
                strUnits = GetMyUnits(strCPartFlowIn, strUnitsIn)
                OutputHecDssFile.ZSRTS(strPathname, datStartDataDate, Array.ConvertAll(Of Double, Single)(msngQ.DataArray, AddressOf SingleConverter), strUnits, "PER-AVER", 0, errVal)

                If mblnHasStageData = True Then
                    'write the daily stage hydrograph to the Arrays file
                    strPathname = PathDailyStage.ToString
                    strUnits = GetMyUnits(strCPartStageIn, strUnitsStageIn)
                    OutputHecDssFile.ZSRTS(strPathname, datStartDataDate, Array.ConvertAll(Of Double, Single)(msngZ.DataArray, AddressOf SingleConverter), strUnits, "PER-AVER", 0, errVal)
                End If

                OutputHecDssFile.Dispose()
            End Using
        End If

        ' The trimmed lists are emptied once every write that reads them is done.
        lstHDFDataStage.Clear()
        lstHDFDataFlow.Clear()
        objHDF5Transform = Nothing


    End Sub

    ''' <summary>
    ''' Picks the unit label for a record from its C part and the table's units, following
    ''' mblnUseSI. Empty units are inferred from the C part: "FLOW-REG" gives CFS, or CMS with
    ''' mblnUseSI. A part containing STAGE or ELEV gives FEET or METERS. Given units are matched
    ''' case-insensitively: "feet" with mblnUseSI gives METERS, "cms" without it gives CFS. Only the
    ''' label changes here, not the values. Units that match nothing, and empty units with a C part
    ''' matching nothing, are returned as they are.
    ''' </summary>
    Private Function GetMyUnits(ByVal CPart As String, ByVal UnitsIn As String) As String

        Dim UnitsOut As String = ""

        If CPart.IndexOf("FLOW") >= 0 AndAlso UnitsIn = "" Then
            If mblnUseSI = True Then
                UnitsOut = "CMS"
            Else
                UnitsOut = "CFS"
            End If
        ElseIf (CPart.IndexOf("STAGE") >= 0 OrElse CPart.IndexOf("ELEV") >= 0) AndAlso UnitsIn = "" Then
            If mblnUseSI = True Then
                UnitsOut = "METERS"
            Else
                UnitsOut = "FEET"
            End If
        Else
            If UnitsIn.ToUpper.IndexOf("METERS") >= 0 OrElse UnitsIn.ToUpper.IndexOf("FEET") >= 0 Then
                If mblnUseSI = True Then
                    UnitsOut = "METERS"
                Else
                    UnitsOut = "FEET"
                End If
            ElseIf UnitsIn.ToUpper.IndexOf("CFS") >= 0 OrElse UnitsIn.ToUpper.IndexOf("CMS") >= 0 Then
                If mblnUseSI = True Then
                    UnitsOut = "CMS"
                Else
                    UnitsOut = "CFS"
                End If
            Else
                UnitsOut = UnitsIn
            End If
        End If

        Return UnitsOut
    End Function

    ''' <summary>
    ''' Writes pathname parts into QzDataIn.DSSInfo from its TSIdentifier, the given B and F parts
    ''' and its HDF5 table data types. Flow and stage share A, B and F, and no D or E parts are
    ''' written. The RatingCurve value is "true" or "false", which PopulateFromHDF5 later reads with
    ''' CBool.
    ''' </summary>
    Private Sub SetHDF5DSSInfo(ByRef QzDataIn As QZData, ByRef objHDF As HDF5Import,
                                ByVal Bpart As String, ByVal FPart As String,
                                ByVal datStartDSS As Date, ByVal datEndDSS As Date, Optional ByVal isRatingcurve As Boolean = False)

        '===========================================================initialize dss Xml node
        ' intialize dss node
        Dim CultureEnglishUs As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        With QzDataIn.DSSInfo
            .SetAttribute("ApartFlow", QzDataIn.TSIdentifier)
            .SetAttribute("BpartFlow", Bpart)
            .SetAttribute("FpartFlow", FPart)
            'have to use convert to date for proper date formating in the xml document
            If datStartDSS = Date.MinValue OrElse datEndDSS = Date.MinValue Then
                .SetAttribute("starting", "")
                .SetAttribute("ending", "")
            Else
                .SetAttribute("starting", datStartDSS.ToString("MM/dd/yyyy", CultureEnglishUs))
                .SetAttribute("ending", datEndDSS.ToString("MM/dd/yyyy", CultureEnglishUs))
            End If

            ' The flow C part comes from the first table. The stage C part comes from the second
            ' table when both are used, and otherwise repeats the first.
            .SetAttribute("CpartFlow", QzDataIn.HDF5ImportObj.InputTimesSeriesTables(0).DataType.ToUpper) 'use the same information about data type from the first time series.
            If QzDataIn.HDF5ImportObj.UseBothInputTimesSeriesTables = True Then
                .SetAttribute("CpartStage", QzDataIn.HDF5ImportObj.InputTimesSeriesTables(1).DataType.ToUpper)
            Else
                .SetAttribute("CpartStage", QzDataIn.HDF5ImportObj.InputTimesSeriesTables(0).DataType.ToUpper)
            End If

            .SetAttribute("ApartStage", QzDataIn.TSIdentifier)
            .SetAttribute("BpartStage", Bpart)
            .SetAttribute("FpartStage", FPart)

            .SetAttribute("RatingCurve", isRatingcurve.ToString.ToLower)

        End With
    End Sub

    ''' <summary>
    ''' Stores every pathname part and the data range in meltDSSinfo, which PopulateFromHDF5 reads
    ''' back on its next call. Dates keep their time of day. If either date is Date.MinValue, both
    ''' limits are cleared.
    ''' </summary>
    Public Sub SetDSSInfo(ByVal APartFlow As String, ByVal APartStage As String, ByVal BPartFlow As String, ByVal BPartStage As String, ByVal CPartFlow As String, ByVal CPartStage As String, ByVal FPartFlow As String, ByVal FPartStage As String,
                          ByVal DPartStage As String, ByVal EPartStage As String, ByVal datStartDSS As Date, ByVal datEndDSS As Date,
                          Optional ByVal isRatingcurve As String = "0")

        '===========================================================initialize dss Xml node
        ' intialize dss node
        Dim CultureEnglishUs As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        With meltDSSinfo


            .SetAttribute("ApartFlow", APartFlow)
            .SetAttribute("BpartFlow", BPartFlow)
            .SetAttribute("FpartFlow", FPartFlow)

            .SetAttribute("CpartFlow", CPartFlow)
            'have to use convert to date for proper date formating in the xml document
            If datStartDSS = Date.MinValue OrElse datEndDSS = Date.MinValue Then
                .SetAttribute("starting", "")
                .SetAttribute("ending", "")
            Else
                .SetAttribute("starting", datStartDSS.ToString("MM/dd/yyyy HH:mm:ss", CultureEnglishUs))
                .SetAttribute("ending", datEndDSS.ToString("MM/dd/yyyy HH:mm:ss", CultureEnglishUs))
            End If

            .SetAttribute("ApartStage", APartStage)
            .SetAttribute("BpartStage", BPartStage)
            .SetAttribute("CpartStage", CPartStage)

            ' D and E stage parts are written only for the exact text "1". Any other value,
            ' including the default "0" or "true", leaves the D and E attributes already stored as
            ' they are.
            If isRatingcurve = "1" Then

                .SetAttribute("DpartStage", DPartStage)
                .SetAttribute("EpartStage", EPartStage)

            End If

            .SetAttribute("FpartStage", FPartStage)
            .SetAttribute("RatingCurve", isRatingcurve.ToString)

        End With
        '--------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Returns the first and last dates that HDF5Transform lists for the import. An empty list
    ''' makes the indexing throw.
    ''' </summary>
    Private Sub GetHDF5StartEndDates(ByRef datStart As Date, ByRef datEnd As Date, ByVal objHDF5Import As HDF5Import)
        Dim objHDF5Transform As HDF5Transform = New HDF5Transform

        Dim lstDates As List(Of Date) = objHDF5Transform.GetDatesHDF5Import(objHDF5Import)

        datStart = lstDates(0)
        datEnd = lstDates(lstDates.Count - 1)

    End Sub

    ''' <summary>
    ''' Chooses the reader from TSRecordFile's extension and passes the folder, the output file and
    ''' the optional clsDom2Dss on to it.
    ''' </summary>
    Public Sub Populate(ByVal WorkingFolder As String, ByVal OutputDssFile As String, Optional ByRef Dom2DSSArraysin As clsDom2Dss = Nothing)
        '===========================================================populate function with QZfile


        If TSRecordFile.Substring(Math.Max(TSRecordFile.Length - 4, 0)).ToLower = ".dss" Then
            'grab the data from a dss file

            ReadDssFile(WorkingFolder, OutputDssFile, Dom2DSSArraysin)
        Else
            'grab the data from a Text file
            ReadTextFile(WorkingFolder, OutputDssFile, Dom2DSSArraysin)
        End If

    End Sub
End Class
