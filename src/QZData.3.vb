' Loads a daily flow series, and a stage series when there is one, into msngQ and msngZ, either
' from a delimited text record file or from DSS records named by attributes of meltDSSInfo. Both
' loaders cut the series to the starting/ending window from meltDSSInfo, purge matching records
' through clsDom2Dss, and write the arrays as single-precision 1DAY records. They write to
' WorkingFolder\Arrays\Arrays.dss when the write-input flag is set, and to OutputDssFile when it
' is not empty. A DSS stage series can instead be derived day by day from a paired-data rating
' curve through InterpRatingCurve. The missing-value helpers share mdictMDI and the sentinels -901
' and -902, and CheckSetEFM_RM runs before any localized message is built.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Globalization
Imports System.Collections
Imports System.Text

Partial Public Class QZData
    Implements ICloneable

#Region "Input from 2 column text file delimited by commas or white space"
    ''' <summary>
    ''' Reads date, flow and optional stage columns from TSRecordFile, keeps only the meltDSSInfo
    ''' window, then purges and rewrites the matching records. Dom2DSSin is ByRef, so when the
    ''' caller passes Nothing the clsDom2Dss created here is handed back to the caller.
    ''' </summary>
    Private Sub ReadTextFile(ByVal WorkingFolder As String, ByVal OutputDssFile As String, Optional ByRef Dom2DSSin As clsDom2Dss = Nothing)

        ' Declared outside the Try so the Finally block can close the reader after a failure at
        ' any step.
        Dim SR As StreamReader = Nothing
        Try

            Dim datLine As DateTime
            Dim templine() As String
            Dim startingd As DateTime
            Dim i As Integer, texttype As Integer
            Dim myUnits As String = ""
            Dim FileArraysDir As String = ""
            Dim hdss As HecDssFile

            Dim mytspathname As clsDom2Dss.typPathname = clsDom2Dss.typPathname.CreateInstance
            ' Used only when mblnCheckMissing is off; numbers are then parsed with en-US rules no
            ' matter which culture is current.
            Dim engCI As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
            ' Year-1 defaults remain when an attribute is empty; a missing "starting" makes the
            ' window test below fail, which throws.
            Dim mystartdate As New DateTime(1, 1, 1)
            Dim myenddate As New DateTime(1, 1, 1)

            ' Runs before any EFM_RM.GetString lookup made by the exception messages below.
            CheckSetEFM_RM()

            With meltDSSInfo
                If .GetAttribute("starting") <> "" Then
                    mystartdate = Date.Parse(.GetAttribute("starting"), CultureInfo.InvariantCulture)
                End If
                If .GetAttribute("ending") <> "" Then
                    myenddate = Date.Parse(.GetAttribute("ending"), CultureInfo.InvariantCulture)
                End If
            End With
            ' Only the first line decides the layout; every later line is split the same way.
            SR = File.OpenText(Me.TSRecordFile)
            ' The first line is read here and parsed again as the first row inside the loop, so no
            ' data is skipped.
            Dim textline As String = SR.ReadLine
            i = i + 1
            ' texttype 0 means whitespace-separated, 1 means comma and 2 means tab; tab is tested
            ' second, so a line with both counts as tab.
            If InStr(textline, ",") >= 1 Then texttype = 1
            If InStr(textline, Convert.ToChar(vbTab)) >= 1 Then texttype = 2

            'Check reading of Stage data
            mblnHasStageData = False
            ' j is the Split limit, so any fields past the last expected one stay joined in the
            ' last element instead of adding entries.
            Dim j As Integer = 2
            If texttype = 0 Then
                ' A whitespace line goes through getcsvfromspace and is then split on commas;
                ' three fields (upper bound 2) mean a stage column, e.g. "1/1/2001 12.5 3.1".
                If getcsvfromspace(textline).Split(","c).GetUpperBound(0) = 2 Then
                    mblnHasStageData = True
                    j = 3
                End If
            ElseIf texttype = 1 Then
                If textline.Split(","c).GetUpperBound(0) = 2 Then
                    mblnHasStageData = True
                    j = 3
                End If
            Else
                If textline.Split(vbTab).GetUpperBound(0) = 2 Then
                    mblnHasStageData = True
                    j = 3
                End If
            End If
            ' Text input always labels column 1 FLOW and column 2 STAGE; mDataLabel2 is left
            ' untouched when there is no stage column.
            mDataLabel1 = "FLOW"
            If mblnHasStageData Then mDataLabel2 = "STAGE"

            'MAKE MANY QUICK CHECKS AGAINST FIRST LINE
            If texttype = 0 Then
                ' The first date sets the base day of both arrays, so the file is expected to
                ' start at its earliest date.
                startingd = Date.Parse(Split(getcsvfromspace(textline), ",", j)(0), CultureInfo.InvariantCulture)
            ElseIf texttype = 1 Then
                startingd = Date.Parse(Split(textline, ",", j)(0), CultureInfo.InvariantCulture)
            Else
                startingd = Date.Parse(Split(textline, vbTab, j)(0), CultureInfo.InvariantCulture)
            End If
            ' Starts with room for 30000 days from the first date and grows as later dates need.
            msngQ = New TimeLineArray(30000, GetDays(startingd))
            If mblnHasStageData Then msngZ = New TimeLineArray(30000, GetDays(startingd))

            Do
                If texttype = 0 Then
                    templine = Split(getcsvfromspace(textline), ",", j)
                ElseIf texttype = 1 Then
                    templine = Split(textline, ",", j)
                Else
                    templine = Split(textline, vbTab, j)
                End If

                datLine = Date.Parse(templine(0), CultureInfo.InvariantCulture)

                ' One extra block of 10000 slots is added whenever a line's day passes the current
                ' upper bound.
                If GetDays(datLine) > msngQ.GetUpperBound(0) Then
                    msngQ.Resize(msngQ.GetUpperBound(0) + 10000)
                    If mblnHasStageData Then msngZ.Resize(msngQ.GetUpperBound(0) + 10000)
                End If

                ' With missing checking, blanks, unparsable text and dictionary keys become -901;
                ' without it any bad number makes Double.Parse throw.
                If mblnCheckMissing = True Then
                    msngQ(GetDays(datLine)) = CheckSetMissingValue(templine(1))
                    If mblnHasStageData Then msngZ(GetDays(datLine)) = CheckSetMissingValue(templine(2))
                Else
                    msngQ(GetDays(datLine)) = Double.Parse(templine(1), engCI)
                    If mblnHasStageData Then msngZ(GetDays(datLine)) = Double.Parse(templine(2), engCI)
                End If

                ' ReadLine returns Nothing at end of file, and VB's = treats Nothing and "" as
                ' equal, so the first blank line also ends the read.
                textline = SR.ReadLine
                If textline = vbNullString Then
                    Exit Do
                End If
                i = i + 1
            Loop
            ' Trims to the days from the first line's date to the last line's date; 1 Jan to 10
            ' Jan gives 10 elements.
            msngQ.RedimPreserve(CInt((datLine - startingd).TotalDays + 1))
            If mblnHasStageData Then msngZ.RedimPreserve(CInt((datLine - startingd).TotalDays + 1))

            'Assign "starting" from delphi formmain.pas to reflect date adjustment to centerpoint
            'If just one day then starting = ending
            Dim tsaQ As New TimeLineArray(30000, GetDays(startingd))
            Dim tsaZ As New TimeLineArray(30000, GetDays(startingd))
            'Check and adjust if enddate within record, if startdate within record
            If (mystartdate >= startingd) And (myenddate <= datLine) Then
                ' i now holds the window length in days; the read loop no longer needs it as a
                ' line count.
                i = CInt((myenddate - mystartdate).TotalDays + 1)
                'ADJUST TIME ARRAYS
                'REDIM PRESERVE sngQ(StartDay - EndDay) and sngZ(StartDay - EndDay)
                tsaQ = msngQ.Clone()
                ' Rebuilt at exactly the window size with the window start as base; 5 Jan to 7 Jan
                ' gives 3 slots.
                msngQ = New TimeLineArray(CInt((myenddate - mystartdate).TotalDays + 1), GetDays(mystartdate))
                ' Days are addressed by CInt(ToOADate) of each date in the window, copying from
                ' the clone of the full record.
                For n As Integer = CInt(mystartdate.ToOADate) To CInt(myenddate.ToOADate)
                    msngQ(n) = tsaQ(n)
                Next
                If mblnHasStageData Then
                    tsaZ = msngZ.Clone()
                    msngZ = New TimeLineArray(CInt((myenddate - mystartdate).TotalDays + 1), GetDays(mystartdate))
                    For n As Integer = CInt(mystartdate.ToOADate) To CInt(myenddate.ToOADate)
                        msngZ(n) = tsaZ(n)
                    Next
                End If
            Else
                ' The arrays are emptied and meltDump cleared before throwing, so no partial
                ' series is left behind.
                i = 1 'USER ENTERED DATE RANGE OUTSIDE OF RECORDED TIMESERIES
                msngQ.Resize(0)
                If mblnHasStageData Then msngZ.Resize(0)
                Me.meltDump = Nothing
                Throw New Exception(String.Format("{0}", EFM_RM.GetString("01226")))
            End If

            Dim identifier As String = Me.TSIdentifier
            Dim identifierStage = Me.TSIdentifier
            ' The B part is the record file's name without its folder, so two files with the same
            ' name in different folders map to the same pathnames.
            Dim Bflowtsid As String = Path.GetFileName(Me.TSRecordFile)
            Dim Bstagetsid As String = Path.GetFileName(Me.TSRecordFile)
            Dim CpartStage As String = "STAGE"
            Dim CpartFlow As String = "FLOW"

            'Purge the TSData (flow, stage)
            Dim FpartFlow As String = "Text Input"
            Dim FpartStage As String = "Text Input"

            ' The D part stays empty and E is 1DAY, giving pathnames of the form
            ' /A/B/FLOW//1DAY/Text Input/.
            mytspathname.A = identifier
            mytspathname.B = Bflowtsid
            mytspathname.C = CpartFlow
            mytspathname.E = "1DAY"
            mytspathname.F = FpartFlow
            hdss = New HecDssFile
            'Purge the flow tsdata
            With meltDSSinfo
                ' Reads the same attributes as above, so the window dates are unchanged here.
                If .GetAttribute("starting") <> "" Then
                    mystartdate = Date.Parse(.GetAttribute("starting"), CultureInfo.InvariantCulture)
                End If
                If .GetAttribute("ending") <> "" Then
                    myenddate = Date.Parse(.GetAttribute("ending"), CultureInfo.InvariantCulture)
                End If
            End With

            Using hdss
                ' The Arrays folder under WorkingFolder is created on demand before Arrays.dss is
                ' opened.
                FileArraysDir = WorkingFolder & Path.DirectorySeparatorChar & "Arrays"
                If Not Directory.Exists(FileArraysDir) Then Directory.CreateDirectory(FileArraysDir)
                i = hdss.ZOPEN(FileArraysDir & "\Arrays.dss")
                ' A new clsDom2Dss fills its catalog from Arrays.dss; an instance passed in keeps
                ' its existing catalog and only gets the new file handle and settings.
                If IsNothing(Dom2DSSin) Then
                    Dom2DSSin = New clsDom2Dss
                    Dom2DSSin.HecDssFile = hdss
                    Dom2DSSin.UseSI = mblnUseSI
                    Dom2DSSin.WorkingFolder = WorkingFolder
                    Dom2DSSin.FillDSSCatRS(FileArraysDir & "\Arrays.dss")
                Else
                    Dom2DSSin.HecDssFile = hdss
                    Dom2DSSin.UseSI = mblnUseSI
                    Dom2DSSin.WorkingFolder = WorkingFolder
                End If

                'Add output selections to dom2dss (saves output selections to dss file D part per pathname))
                Dom2DSSin.OutputSelections = CType(Me.mOutputSelections.Clone, OutputSelections)

                Dom2DSSin.HasStageData = mblnHasStageData
                Dom2DSSin.DataLabel1 = mDataLabel1
                Dom2DSSin.DataLabel2 = mDataLabel2
                ' Flow and stage are purged for the window with the same pathname except the C
                ' part; the stage purge runs even without stage data.
                Dom2DSSin.PurgeTSData(mytspathname, mystartdate, myenddate)

                'Purge the stage tsdata
                mytspathname.C = CpartStage
                Dom2DSSin.PurgeTSData(mytspathname, mystartdate, myenddate)
            End Using
            hdss.Dispose()
            hdss = Nothing
            Dim dom2out As clsDom2Dss
            'Also purge the output dss file
            If OutputDssFile <> "" Then
                ' The output file gets its own clsDom2Dss, with a catalog filled from that file,
                ' before its flow and stage records are purged.
                dom2out = New clsDom2Dss
                dom2out.OutputSelections = CType(Me.mOutputSelections.Clone, OutputSelections)
                With dom2out
                    'Purge the tsdata
                    hdss = New HecDssFile
                    Using hdss
                        i = hdss.ZOPEN((OutputDssFile))
                        dom2out.HecDssFile = hdss
                        dom2out.UseSI = mblnUseSI
                        dom2out.WorkingFolder = WorkingFolder
                        dom2out.HasStageData = mblnHasStageData
                        dom2out.DataLabel1 = mDataLabel1
                        dom2out.DataLabel2 = mDataLabel2
                        dom2out.FillDSSCatRS(OutputDssFile)

                        'Purge the flow tsdata
                        mytspathname.C = CpartFlow
                        dom2out.PurgeTSData(mytspathname, mystartdate, myenddate)
                        'Purge the stage tsdata
                        mytspathname.C = CpartStage
                        dom2out.PurgeTSData(mytspathname, mystartdate, myenddate)
                    End Using
                    hdss.Dispose()
                    hdss = Nothing
                End With
            End If
            Dim hdssout As HecDssFile
            'WRITE Q and Z timeline data to Arrays.dss file
            If Me.WriteInputToArraysOutput Then
                hdssout = New HecDssFile
                Using hdssout
                    'FILL UP FLOW PART a(order by RecordNumber)
                    FileArraysDir = WorkingFolder & Path.DirectorySeparatorChar & "Arrays"
                    If Not Directory.Exists(FileArraysDir) Then Directory.CreateDirectory(FileArraysDir)
                    i = hdssout.ZOPEN(FileArraysDir & "\Arrays.dss")
                    ' A nonzero ZOPEN result is treated as failure; meltDump is cleared before
                    ' throwing.
                    If i <> 0 Then
                        'Error opening arrays file.
                        Me.meltDump = Nothing
                        Throw New Exception(String.Format("{0} {1} {2}.", EFM_RM.GetString("01227"), FileArraysDir, "\Arrays.dss"))
                    End If
                    Dim Cpartsname As String = "/" & identifier & "/" & Bflowtsid & "/" & CpartFlow & "//1DAY/" & FpartFlow & "/"
                    myUnits = GetMyUnits("FLOW", "")
                    ' Records start one minute after the window start, and the Double data is
                    ' narrowed to Single through modMain.SingleConverter before ZSRTS stores it.
                    hdssout.ZSRTS(Cpartsname, mystartdate.AddMinutes(1), Array.ConvertAll(Of Double, Single)(msngQ.DataArray, AddressOf modMain.SingleConverter), myUnits, "PER-AVER", 0, i)
                    If mblnHasStageData Then
                        Cpartsname = "/" & identifierStage & "/" & Bstagetsid & "/" & CpartStage & "//1DAY/" & FpartStage & "/"
                        myUnits = GetMyUnits("STAGE", "")
                        hdssout.ZSRTS(Cpartsname, mystartdate.AddMinutes(1), Array.ConvertAll(Of Double, Single)(msngZ.DataArray, AddressOf modMain.SingleConverter), myUnits, "PER-AVER", 0, i)
                    End If
                End Using
                hdssout.Dispose()
                hdssout = Nothing
            End If
            ' The output file, purged above, is opened again and receives the same flow and stage
            ' records as Arrays.dss.
            If OutputDssFile <> "" Then
                dom2out = New clsDom2Dss
                dom2out.OutputSelections = CType(Me.mOutputSelections.Clone, OutputSelections)
                With dom2out
                    hdssout = New HecDssFile
                    Using hdssout
                        'FILL UP FLOW PART a(order by RecordNumber)
                        'Error opening input file.
                        i = hdssout.ZOPEN(OutputDssFile)
                        If i <> 0 Then
                            Me.meltDump = Nothing
                            'Error opening [File] for input.
                            Throw New Exception(String.Concat(EFM_RM.GetString("01227"), " ", OutputDssFile))
                        End If
                        Dim Cpartsname As String = "/" & identifier & "/" & Bflowtsid & "/" & CpartFlow & "//1DAY/" & FpartFlow & "/"
                        myUnits = GetMyUnits("FLOW", "")
                        hdssout.ZSRTS(Cpartsname, mystartdate.AddMinutes(1), Array.ConvertAll(Of Double, Single)(msngQ.DataArray, AddressOf modMain.SingleConverter), myUnits, "PER-AVER", 0, i)
                        If mblnHasStageData Then
                            Cpartsname = "/" & identifierStage & "/" & Bstagetsid & "/" & CpartStage & "//1DAY/" & FpartStage & "/"
                            myUnits = GetMyUnits("STAGE", "")
                            hdssout.ZSRTS(Cpartsname, mystartdate.AddMinutes(1), Array.ConvertAll(Of Double, Single)(msngZ.DataArray, AddressOf modMain.SingleConverter), myUnits, "PER-AVER", 0, i)
                        End If
                    End Using
                    hdssout.Dispose()
                    hdssout = Nothing
                End With
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The record file is closed whether the read ended or failed.
            If SR IsNot Nothing Then SR.Close()
        End Try
    End Sub
#End Region

#Region "Input from late model DSS versions"
    ''' <summary>
    ''' Takes its arguments but does not use them: it clears meltDump and raises a fixed error
    ''' number, so every call fails.
    ''' </summary>
    Public Sub ReadFromDSS(ByVal DSSFileName As String, ByVal Apart As String, ByVal Bpart As String, ByVal Fpart As String, ByVal startDate As Date, ByVal endDate As Date)
        If Not IsNothing(meltDump) Then meltDump = Nothing
        Err.Raise(-2147221499)
    End Sub
#End Region

#Region "Read from DSS File - flow is combined"
    ''' <summary>
    ''' Like ReadFromDSS, it clears meltDump and always raises the same error number, whatever
    ''' pathname is passed.
    ''' </summary>
    Public Sub ReadFromFile(ByVal InputPathname As String)
        If Not IsNothing(meltDump) Then meltDump = Nothing
        Err.Raise(-2147221499)
    End Sub
    ''' <summary>
    ''' Reads flow, and stage from a timeline or a rating curve, from the DSS record file for the
    ''' meltDSSInfo window, then purges and writes the Arrays.dss and output copies as ReadTextFile
    ''' does.
    ''' </summary>
    Private Sub ReadDssFile(ByVal WorkingFolder As String, ByVal OutputDssFile As String, Optional ByRef Dom2DSSin As clsDom2Dss = Nothing)
        Try

            Dim hDSSfile As HecDssFile
            Dim FileArraysDir As String = ""
            Dim ifltab As Integer
            Dim myUnits As String = ""
            Dim Apartflow As String = ""
            Dim Apartstage As String = ""
            Dim Fbit As String = ""
            Dim Cpath1 As String
            Dim Cpath2 As String
            Dim nVals As Integer
            ' pathList and the 2000-value dataBlock receive the paired-data read; dataBlock holds
            ' every flow value first, then every stage value.
            Dim pathList(1) As String
            Dim dataBlock(1999) As Double
            Dim mytspathname As clsDom2Dss.typPathname = clsDom2Dss.typPathname.CreateInstance

            CheckSetEFM_RM()

            Dim objRatingCurve As Object
            Dim i As Integer
            Dim mystartdate As New DateTime(1, 1, 1)
            Dim myenddate As New DateTime(1, 1, 1)
            Dim Bpartflow As String
            Dim Bpartstage As String
            Dim Cpartstage As String
            Dim Dpartstage As String
            Dim Epartstage As String
            Dim Cpartflow As String
            Dim Fpartflow As String
            Dim Fpartstage As String

            With meltDSSInfo
                ' Each pathname part comes from a meltDSSInfo attribute, and Nothing becomes "" so
                ' that the string concatenations below never see a null.
                Apartflow = .GetAttribute("ApartFlow")
                If Apartflow Is Nothing Then Apartflow = ""
                Apartstage = .GetAttribute("ApartStage")
                If Apartstage Is Nothing Then Apartstage = ""

                Bpartflow = .GetAttribute("BpartFlow")
                If Bpartflow Is Nothing Then Bpartflow = ""
                Bpartstage = .GetAttribute("BpartStage")
                If Bpartstage Is Nothing Then Bpartstage = ""

                Cpartstage = .GetAttribute("CpartStage")
                If Cpartstage Is Nothing Then Cpartstage = ""
                Dpartstage = .GetAttribute("DpartStage")
                If Dpartstage Is Nothing Then Dpartstage = ""
                Epartstage = .GetAttribute("EpartStage")
                If Epartstage Is Nothing Then Epartstage = ""
                Me.mDataLabel2 = Cpartstage
                ' A non-empty CpartStage is the only thing that sets the stage flag on this path.
                If mDataLabel2 <> "" Then mblnHasStageData = True

                Cpartflow = .GetAttribute("CpartFlow")
                If Cpartflow Is Nothing Then Cpartflow = ""
                Me.mDataLabel1 = Cpartflow

                Fpartflow = .GetAttribute("FpartFlow")
                If Fpartflow Is Nothing Then Fpartflow = ""
                Fpartstage = .GetAttribute("FpartStage")
                If Fpartstage Is Nothing Then Fpartstage = ""

                'Assign "starting" from delphi formmain.pas to reflect date adjustment to centerpoint
                'If just one day then starting = ending
                If .GetAttribute("starting") <> "" Then
                    mystartdate = Date.Parse(.GetAttribute("starting"), CultureInfo.InvariantCulture)
                End If
                If .GetAttribute("ending") <> "" Then
                    myenddate = Date.Parse(.GetAttribute("ending"), CultureInfo.InvariantCulture)
                End If

                ' An empty RatingCurve attribute means true; otherwise CBool converts text such as
                ' "False" or "0".
                objRatingCurve = .GetAttribute("RatingCurve")
                If Not Convert.IsDBNull(objRatingCurve) AndAlso Len(objRatingCurve.ToString) > 0 Then
                    mblnRatingCurve = CBool(objRatingCurve)
                Else
                    mblnRatingCurve = True
                End If
            End With

            Try
                hDSSfile = New HecDssFile()
            Catch ex As Exception
                Me.meltDump = Nothing
                ' The constructor failure is wrapped with message 01228; the wrapper gets the
                ' failure's InnerException, not the failure itself.
                Throw New Exception(String.Format("{0}. {1}", EFM_RM.GetString("01228"), ex.Message), ex.InnerException)
            End Try

            ' Existence is checked first so that a missing file gives its own message instead of a
            ' ZOPEN failure.
            If Not File.Exists(Me.TSRecordFile) Then
                Me.meltDump = Nothing
                'Record file given in inputs does not exist.
                Throw New Exception(String.Format("{0} {1} -- {2}", EFM_RM.GetString("01229"), Me.TSRecordFile, EFM_RM.GetString("01230")))
            End If
            Using hDSSfile
                ifltab = hDSSfile.ZOPEN(Me.TSRecordFile)
                If ifltab <> 0 Then
                    Me.meltDump = Nothing
                    'Error opening [File] for input.
                    Throw New Exception(String.Format("{0} {1}", EFM_RM.GetString("01227"), Me.TSRecordFile))
                End If

                'Read in the Flows and Stage Time Arrays
                'First Flow array to get nvals
                Cpath1 = "/" & Apartflow & "/" & Bpartflow & "/" & Cpartflow & "//1DAY/" & Fpartflow & "/"
                ' The flow array is sized to the window, e.g. 1 Jan to 31 Jan gives 31 elements
                ' based at the window start.
                msngQ = New TimeLineArray(CInt((myenddate - mystartdate).TotalDays + 1), GetDays(mystartdate))
                ' Taken together these lines leave SuppressErrors equal to mblnCheckMissing.
                hDSSfile.SuppressErrors = True
                If mblnCheckMissing = False Then
                    hDSSfile.SuppressErrors = False
                End If
                ' ZRRTSD fills msngQ.DataArray from one minute after the start date; its return
                ' value is used below as nVals.
                nVals = hDSSfile.ZRRTSD(Cpath1, mystartdate.AddMinutes(1), msngQ.DataArray, Fbit, myUnits, 0, ifltab)

                If mblnCheckMissing Then
                    ' Sentinels are only rewritten when mdictMDI has entries; an empty dictionary
                    ' leaves -902 values as they came from the file.
                    If mdictMDI.Count > 0 Then CheckSetMissingData(msngQ, msngQ.GetLowerBound(0), msngQ.GetUpperBound(0))
                End If

                If mblnRatingCurve = True Then
                    ' Unlike the timeline paths, this pathname takes its D and E parts from the
                    ' DpartStage and EpartStage attributes.
                    Cpath2 = "/" & Apartstage & "/" & Bpartstage & "/" & Cpartstage & "/" & Dpartstage & "/" & Epartstage & "/" & Fpartstage & "/"
                    ' The code then treats nVals as the number of curve points in dataBlock.
                    hDSSfile.ZRPDD(Cpath2, nVals, 1, 1, "", "", "", "", dataBlock, pathList, 0, ifltab)
                    If nVals > 0 Then
                        ReDim msngRCQ(0 To (nVals - 1))
                        ReDim msngRCZ(0 To (nVals - 1))
                        ' With 3 points, flows sit in dataBlock(0..2) and their matching stages in
                        ' dataBlock(3..5).
                        For i = 1 To nVals
                            If mblnCheckMissing Then
                                ' A pair with a missing flow or stage is skipped, and its slot
                                ' keeps the 0 set by ReDim.
                                If Not IsMissingDataNumeric(dataBlock(i - 1)) AndAlso Not IsMissingDataNumeric(dataBlock(i + nVals - 1)) Then
                                    msngRCQ(i - 1) = dataBlock(i - 1)
                                    msngRCZ(i - 1) = dataBlock(i + nVals - 1)
                                End If
                            Else

                                msngRCQ(i - 1) = dataBlock(i - 1)
                                msngRCZ(i - 1) = dataBlock(i + nVals - 1)
                            End If

                        Next

                        ' Stage for each day of the window is interpolated from that day's flow on
                        ' the curve, so it follows any -901 flow values.
                        msngZ = New TimeLineArray(CInt((myenddate - mystartdate).TotalDays + 1), GetDays(mystartdate))
                        For j As Integer = CInt(mystartdate.ToOADate) To CInt(myenddate.ToOADate)
                            msngZ(j) = InterpRatingCurve(msngRCQ, msngRCZ, msngQ(j))
                        Next
                    Else
                        ' With no curve points the record is treated as having no rating curve,
                        ' so stage is read as a timeline below.
                        mblnRatingCurve = False
                    End If
                End If
                ' Runs when no curve was requested or the curve had no points; stage is then read
                ' as its own timeline.
                If Not mblnRatingCurve AndAlso mblnHasStageData Then
                    Cpath2 = "/" & Apartstage & "/" & Bpartstage & "/" & Cpartstage & "//1DAY/" & Fpartstage & "/"
                    msngZ = New TimeLineArray(CInt((myenddate - mystartdate).TotalDays + 1), GetDays(mystartdate))
                    nVals = hDSSfile.ZRRTSD(Cpath2, mystartdate.AddMinutes(1), msngZ.DataArray, Fbit, myUnits, 0, ifltab)
                    If mblnCheckMissing = True Then
                        ' The flow bounds are used, which match msngZ because both arrays span the
                        ' same window.
                        If mdictMDI.Count > 0 Then CheckSetMissingData(msngZ, msngQ.GetLowerBound(0), msngQ.GetUpperBound(0))
                    End If
                End If
            End Using

            'WRITE Q and Z timeline data to Arrays.dss file
            If mBlnWriteInputToArrays Then
                Using hDSSout As New HecDssFile

                    'FILL UP FLOW PART a(order by RecordNumber)
                    FileArraysDir = WorkingFolder & Path.DirectorySeparatorChar & "Arrays"
                    If Not Directory.Exists(FileArraysDir) Then Directory.CreateDirectory(FileArraysDir)
                    ifltab = hDSSout.ZOPEN(FileArraysDir & "\Arrays.dss")
                    If ifltab <> 0 Then
                        'Error opening arrays file.
                        Me.meltDump = Nothing
                        Throw New Exception(String.Format("{0} {1}{2}", EFM_RM.GetString("01227"), FileArraysDir, "\Arrays.dss"))
                    End If
                    ' mytspathname builds the Arrays.dss pathname through ToString, and the same
                    ' object is changed again for stage.
                    With mytspathname
                        .A = Apartflow
                        .B = Bpartflow
                        .C = Cpartflow
                        .E = "1DAY"
                        .F = Fpartflow
                        ' Same reuse rule as the text path: only a new clsDom2Dss fills its
                        ' catalog from Arrays.dss.
                        If IsNothing(Dom2DSSin) Then
                            Dom2DSSin = New clsDom2Dss
                            Dom2DSSin.HecDssFile = hDSSout
                            Dom2DSSin.UseSI = mblnUseSI
                            Dom2DSSin.WorkingFolder = WorkingFolder
                            Dom2DSSin.FillDSSCatRS(FileArraysDir & "\Arrays.dss")
                        Else
                            Dom2DSSin.HecDssFile = hDSSout
                            Dom2DSSin.UseSI = mblnUseSI
                            Dom2DSSin.WorkingFolder = WorkingFolder
                        End If
                        Dom2DSSin.HasStageData = mblnHasStageData
                        Dom2DSSin.DataLabel1 = mDataLabel1
                        Dom2DSSin.DataLabel2 = mDataLabel2
                        Dom2DSSin.PurgeTSData(mytspathname, mystartdate, myenddate)
                        Cpath1 = mytspathname.ToString
                        myUnits = GetMyUnits(Cpartflow, "")
                        ' On this path records are stored starting one day after the window start.
                        hDSSout.ZSRTS(Cpath1, mystartdate.AddDays(1), Array.ConvertAll(Of Double, Single)(msngQ.DataArray, AddressOf modMain.SingleConverter), myUnits, "PER-AVER", 0, ifltab)

                        ' Stage is written only when it was read as a timeline; a curve-derived
                        ' stage is not stored, and only the C part changes, so A, B and F stay the
                        ' flow parts.
                        If Not mblnRatingCurve Then
                            If mblnHasStageData Then
                                .C = Cpartstage
                                Dom2DSSin.PurgeTSData(mytspathname, mystartdate, myenddate)
                                Cpath1 = mytspathname.ToString
                                myUnits = GetMyUnits(Cpartstage, "")
                                hDSSout.ZSRTS(Cpath1, mystartdate.AddDays(1), Array.ConvertAll(Of Double, Single)(msngZ.DataArray, AddressOf modMain.SingleConverter), myUnits, "PER-AVER", 0, ifltab)
                            End If
                        End If
                    End With
                End Using

            End If

            If OutputDssFile <> "" Then
                ' For the output file the stage record gets its own A, B, C and F parts, both for
                ' the purge and in the written pathname.
                Dim dom2out As New clsDom2Dss
                dom2out.OutputSelections = CType(Me.mOutputSelections.Clone, OutputSelections)
                With dom2out
                    Using hdssout As New HecDssFile
                        'FILL UP FLOW PART a(order by RecordNumber)
                        ifltab = hdssout.ZOPEN((OutputDssFile))
                        If ifltab <> 0 Then
                            Me.meltDump = Nothing
                            'Error opening [File] for input.
                            Throw New Exception(String.Format("{0} {1}", EFM_RM.GetString("01227"), OutputDssFile))
                        End If
                        With mytspathname
                            .A = Apartflow
                            .B = Bpartflow
                            .C = Cpartflow
                            .E = "1DAY"
                            .F = Fpartflow
                            dom2out.HecDssFile = hdssout
                            dom2out.UseSI = mblnUseSI
                            dom2out.WorkingFolder = WorkingFolder
                            dom2out.HasStageData = mblnHasStageData
                            dom2out.DataLabel1 = mDataLabel1
                            dom2out.DataLabel2 = mDataLabel2
                            dom2out.FillDSSCatRS(OutputDssFile)
                            dom2out.PurgeTSData(mytspathname, mystartdate, myenddate)
                            Cpath1 = "/" & Apartflow & "/" & Bpartflow & "/" & Cpartflow & "//1DAY/" & Fpartflow & "/"
                            myUnits = GetMyUnits(Cpartflow, "")
                            hdssout.ZSRTS(Cpath1, mystartdate.AddDays(1), Array.ConvertAll(Of Double, Single)(msngQ.DataArray, AddressOf modMain.SingleConverter), myUnits, "PER-AVER", 0, ifltab)
                            If Not mblnRatingCurve Then
                                If mblnHasStageData Then
                                    .A = Apartstage
                                    .B = Bpartstage
                                    .C = Cpartstage
                                    .F = Fpartstage
                                    dom2out.PurgeTSData(mytspathname, mystartdate, myenddate)
                                    'FILL UP STAGE PART Z(order by RecordNumber)
                                    Cpath2 = "/" & Apartstage & "/" & Bpartstage & "/" & Cpartstage & "//1DAY/" & Fpartstage & "/"
                                    myUnits = GetMyUnits(Cpartstage, "")
                                    hdssout.ZSRTS(Cpath2, mystartdate.AddDays(1), Array.ConvertAll(Of Double, Single)(msngZ.DataArray, AddressOf modMain.SingleConverter), myUnits, "PER-AVER", 0, ifltab)
                                End If
                            End If
                        End With
                    End Using
                End With
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

    'Process to check if missing value, assign appropriate value
    Private Sub CheckSetMissingData(ByRef sngVal As TimeLineArray, ByRef indexstart As Integer, ByRef indexend As Integer)

        ' Every value in the inclusive index range that equals -901, -902 or a mdictMDI key
        ' becomes -901, so -902 values also end up as -901.
        For i As Integer = indexstart To indexend
            ' Keys are compared as numbers, so "-999.0" matches -999. Matches become -901.
            If IsMissingDataNumeric(sngVal(i)) Then sngVal(i) = -901
        Next

    End Sub
    ''' <summary>
    ''' Returns true at the first index past the array's upper bound or the first missing value;
    ''' with an upper bound of 100 and a range of 95 to 105 it is true at 101 at the latest.
    ''' </summary>
    Private Function HasMissingData(ByRef sngVal As TimeLineArray, ByRef indexstart As Integer, ByRef indexend As Integer) As Boolean

        HasMissingData = False
        For i As Integer = indexstart To indexend
            If i > sngVal.GetUpperBound(0) Then
                HasMissingData = True
                Exit Function
            End If
            If IsMissingDataNumeric(sngVal(i)) Then
                HasMissingData = True
                Exit Function
            End If
        Next

    End Function
    'Checks for missing data in string value
    Private Function IsMissingData(ByRef strval As String) As Boolean

        ' Checks, in order: text that does not parse, an exact dictionary key, the sentinels -901
        ' and -902, then numeric equality with each parsable key.
        IsMissingData = False
        Dim flowval As Double
        Dim blnIsNumber As Boolean = Double.TryParse(strval, NumberStyles.Number, getCulture, flowval)
        ' Text such as "NA" fails to parse and counts as missing even when it is not a dictionary
        ' key.
        If Not blnIsNumber OrElse mdictMDI.Contains(strval) Then
            IsMissingData = True
            Exit Function
        Else
            If blnIsNumber Then
                If flowval = -901 OrElse flowval = -902 Then
                    IsMissingData = True
                    Exit Function
                Else
                    ' This numeric pass lets "-999.00" match a key stored as "-999"; keys that do
                    ' not parse are matched only by the exact-text test above.
                    For Each dkey As Object In mdictMDI.Keys
                        Dim dval As Double
                        If Double.TryParse(Convert.ToString(dkey), NumberStyles.Number, getCulture, dval) Then
                            If dval = flowval Then
                                IsMissingData = True
                                Exit Function
                            End If
                        End If
                    Next
                End If
            End If
        End If

    End Function
    Private Function IsMissingDataNumeric(ByRef val As Double) As Boolean

        ' The same sentinels and key comparison as IsMissingData, but keys are parsed with
        ' NumberStyles.Any instead of NumberStyles.Number.
        IsMissingDataNumeric = False
        Dim testval As Double
        If val = -901 OrElse val = -902 Then
            IsMissingDataNumeric = True
            Exit Function
        Else
            For Each dkey As Object In mdictMDI.Keys
                ' Option Strict Off lets the Object key be passed where TryParse expects a string.
                If Double.TryParse(dkey, NumberStyles.Any, getCulture, testval) Then
                    If testval = val Then
                        IsMissingDataNumeric = True
                        Exit Function
                    End If
                End If
            Next
        End If

    End Function
    ''' <summary>
    ''' Blank or unparsable text returns -901, and so does any missing marker; "12.5" returns 12.5,
    ''' parsed with getCulture rather than en-US.
    ''' </summary>
    Private Function CheckSetMissingValue(ByRef strval As String) As Double

        'Checks for missing data in string value
        If IsMissingData(strval) Then
            Return -901
        Else
            Return Double.Parse(strval, getCulture)
        End If

    End Function
End Class
