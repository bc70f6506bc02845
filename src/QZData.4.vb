Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Xml
Imports System.Text
Imports Helpers.Utils

Partial Public Class QZData
    Implements System.ICloneable

#Region "Methods"


    Public Sub StartArrayDump(ByVal IsNetworkOutput As Boolean, ByVal WorkingFolder As String, ByVal CritID As String, ByVal BackgroundImageFile As String, Optional ByVal strFilenameArraySS As String = "arrays.xsl")
        Dim htmlDump As New XmlDocument()
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InstalledUICulture

        Dim tmpOutputElm As XmlElement = htmlDump.CreateElement("arrays")
        ' Processing instructions are appended before the root element so the declaration and
        ' stylesheet come first in the saved file. tmpOutputElm is created earlier but appended
        ' later.
        htmlDump.AppendChild(htmlDump.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8"""))

        If IsNetworkOutput Then
            ' The report is saved in the Arrays subfolder, so "..\" points at the working folder,
            ' where a network run copies the style sheet.
            htmlDump.AppendChild(htmlDump.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""..\{0}""", strFilenameArraySS)))
        Else 'If Not network output use the local style sheet directory if the DSS created style sheet is present.
            If System.IO.File.Exists(WorkingFolder & System.IO.Path.DirectorySeparatorChar & strFilenameArraySS) Then
                htmlDump.AppendChild(htmlDump.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""..\{0}""", strFilenameArraySS)))
            Else 'If not use the style sheet in the application directory
                ' Without a local copy, the href is an absolute path into the application folder.
                htmlDump.AppendChild(htmlDump.CreateProcessingInstruction("xml-stylesheet", String.Format("type=""text/xsl"" href=""{0}\{1}""", My.Application.Info.DirectoryPath, strFilenameArraySS)))
            End If
        End If

        ' BackgroundImageFile must not be Nothing; an empty string omits the instruction.
        If BackgroundImageFile.Length > 0 Then htmlDump.AppendChild(htmlDump.CreateProcessingInstruction("efm-background-image", BackgroundImageFile))

        tmpOutputElm.AppendChild(modMain.GetLanguageElement(htmlDump))
        htmlDump.AppendChild(tmpOutputElm)

        With tmpOutputElm

            .SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            .SetAttribute("xsi:noNamespaceSchemaLocation", My.Application.Info.DirectoryPath & "\EFMModel.xsd")
            .AppendChild(htmlDump.CreateComment("Generated " & DateTimeHelper.ToString(Now) & " by " & My.Application.Info.Title))

            .AppendChild(htmlDump.CreateTextNode(Environment.NewLine))

            ' meltDump is the single criterion element, and results and the closing comment are
            ' placed relative to it. The newline text nodes only lay out the saved file.
            meltDump = .AppendChild(htmlDump.CreateElement("criterion"))

            .AppendChild(htmlDump.CreateTextNode(Environment.NewLine))
        End With


        meltDump.SetAttribute("name", CritID)
        meltDump.SetAttribute("qzdata", TSIdentifier)
        meltDump.SetAttribute("project", mProjectName & ".efm")
        ' Formatted with the installed UI culture, not invariant, so readers must parse it with
        ' that culture.
        meltDump.SetAttribute("computed", DateTime.Now.ToString(ci))

        ' Seconds since midnight, used only for the elapsed-time comment in CloseArrayDump.
        mdblTimeStarted = DateTime.Now.TimeOfDay.TotalSeconds

    End Sub


    ''' <summary>
    ''' Returns the missing water years joined with ", " in dictionary key order, or an empty string
    ''' when there are none.
    ''' </summary>
    Public Function GetAllMissingWY() As String
        Dim temp As New Text.StringBuilder
        Dim i As Integer

        ' at this (end of run) point, any requested, but missing, water years have been added to the dictionary
        If mdictMissingWY.Count > 0 Then
            Dim sWY As String
            i = 0
            For Each sWY In mdictMissingWY.Keys
                If i = 0 Then
                    temp = New Text.StringBuilder(sWY)
                    i = 1
                Else
                    temp.Append(", " + sWY)
                End If
            Next sWY
        End If


        Return temp.ToString
    End Function


    ' Routine to insert the result element into the meltDump.
    ' Existing element has been made into a standard xml node and is place as a first child of the result set.

    Public Sub InsertResultsInDump(ByRef oResult As List(Of QZ))

        ' Does nothing before StartArrayDump or after CloseArrayDump.
        If Not IsNothing(meltDump) Then

            Dim defaultXMLresult As XmlNode
            ' When an options element exists, results go after it, assuming it is the first child.
            ' If the reference node is Nothing, InsertBefore appends at the end.
            If Not IsNothing(meltDump.SelectSingleNode("options")) Then
                defaultXMLresult = meltDump.FirstChild.NextSibling
            Else
                defaultXMLresult = meltDump.FirstChild
            End If

            ' Add each element of the result vector to the report file.
            For Each result As QZ In oResult ' Loop through the QZ result collection
                If Not IsNothing(result) Then
                    ' This changes the caller's QZ objects, not only the XML.
                    If Not result.UseFrequency Then
                        result.DateMeaningful = False
                    End If
                    ' Each result goes before the same reference node, so results keep their list
                    ' order. The deep ImportNode is needed because AsXML2's element belongs to
                    ' another document.
                    meltDump.InsertBefore(meltDump.OwnerDocument.ImportNode(result.AsXML2("result", True), True), defaultXMLresult)
                End If
            Next

        End If


    End Sub

    ''' <summary>
    ''' Must follow StartArrayDump and InsertResultsInDump; results cannot be added after this.
    ''' </summary>
    Public Sub CloseArrayDump(ByVal WorkingFolderName As String, ByRef AnalysisCode As String, ByVal ArrayFormat As Integer, Optional ByVal OutputDssFile As String = "", Optional ByRef Dom2DSSin As clsDom2Dss = Nothing)
        'ArrayFormat is a flag that indicates if we are outputing the arrays into DSS, XML or (eventually csv) format.
        'ArrayFormat = 0 for output into DSS
        'ArrayFormat = 1 for out put into XML
        'ArrayFormat = 2 for outpout into DSS and XML
        'OutputDSSfile is a special file names when the program outputs a the results of an Inflow dependent criterion output in DSS format only.


        '******************* DSS Variables  *************************
        Dim WorkingDSSfile As String = ""
        Dim DSSFlag As Integer ' This variable is used to set the output type. All messages generated at the output subroutine level are DSS messages. If this flag is set to one, all messages will be written to the Window processor, if it is set to 0, all messages will be written to the WinHecDSS.DLL
        Dim DSSanwser As System.Windows.Forms.DialogResult
        Dim Direct As HecDssFile
        Dim Status As New Microsoft.VisualBasic.Compatibility.VB6.FixedLengthString(3)
        Dim Indicate As Integer
        Dim PathName As String = ""
        '************************************************************
        Dim Retry As Boolean = True
        Dim engCI As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
        Dim PPGen As Double

        'If OutputDssFile length is zero then output arrays into output and arrays folders of project directory. Controlled by di=false situation. If non-zero then output arrays into that dss file.

        'If mridump can be dumped, then...
        'Only create arrays if the HDF5ImportObj has defined no list or, when using a project, the current colfile statement is in the list
        If Not IsNothing(meltDump) Then
            ' All outputs go under WorkingFolderName\Arrays, created if needed; PostArrayDump
            ' reads from the same folder.
            WorkingDSSfile = WorkingFolderName & System.IO.Path.DirectorySeparatorChar & "Arrays"
            If Not System.IO.Directory.Exists(WorkingDSSfile) Then
                System.IO.Directory.CreateDirectory(WorkingDSSfile)
            End If

            'Mark the time that the program is ending.
            With meltDump.ParentNode
                ' Appended to the arrays root after the criterion element, giving elapsed seconds
                ' such as "12.35".
                .AppendChild(.OwnerDocument.CreateComment("concluding: used " & StringsHelper.Format((Now.TimeOfDay.TotalSeconds - mdblTimeStarted), "0.##") & " seconds"))
            End With

            ' From the flag ArrayFormat, the method determines if arrays will be output into DSS and/or XML format.

            If ArrayFormat = enuArraysFormat.afDSS Or ArrayFormat = enuArraysFormat.afBoth Then 'Output array into DSS File. If ArrayFormat = 1 then only do the XML Arrays 
                ' Arrays are written only if this is not an HDF5 import, if no limit list is
                ' active, or if BpartFlow is in the list. BpartFlow is parsed as Long, and
                ' Long.Parse throws if that attribute is not numeric.
                If Not IsHDF5Import OrElse (IsHDF5Import AndAlso (Not HDF5ImportObj.LimitArraysOuput OrElse (HDF5ImportObj.LimitArraysOuput AndAlso HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(DSSInfo.GetAttribute("BpartFlow")))))) Then
                    If IsNothing(Dom2DSSin) Then
                        Dom2DSSin = New clsDom2Dss()

                        Dom2DSSin.HecDssFile = New HecDssFile()
                        Dom2DSSin.WorkingFolder = WorkingFolderName
                        Dom2DSSin.OutputSelections = mOutputSelections

                        DSSFlag = Dom2DSSin.HecDssFile.ZOPEN(WorkingDSSfile & "\Arrays.dss") ' Open the DSS file
                        Dom2DSSin.FillDSSCatRS(WorkingDSSfile & "\Arrays.dss") ' Inserts information in to the working .rs file.
                    Else
                        Dom2DSSin.OutputSelections = mOutputSelections
                        If IsNothing(Dom2DSSin.HecDssFile) Then
                            Dom2DSSin.HecDssFile = New HecDssFile()
                        End If
                        Dom2DSSin.WorkingFolder = WorkingFolderName
                    End If

                    Direct = Dom2DSSin.HecDssFile
                    '************* Try to access output DSS files ****************************
                    With Direct
                        ' An Ifltab(0) of 6 is taken as an open file, so it is not reopened and
                        ' DSSFlag starts at 0.
                        If .Ifltab(0) = 6 Then 'If the DSS file is already open, don't reopen it; that is a waste of time.
                            DSSFlag = 0
                        Else
                            DSSFlag = .ZOPEN(WorkingDSSfile & "\Arrays.dss") ' Open the DSS file
                            Status.Value = "OFF"
                            .ZINQIR("READ", Status.Value, Indicate)
                        End If

                        Do ' Check the dss file for errors and if none get out of loop
                            ' Retry is set True on each pass, and only the Retry button clears it
                            ' to loop again. Ignore leaves the loop with no DSS output but still
                            ' writes the XML. Abort also skips the XML and the output DSS file.
                            Retry = True
                            'Monitors if the user has the arrays.dss locked in the data catalog. "CLOSE" plus blanks is returned if the catalog is open.
                            .ZINQIR("READ", Status.Value, Indicate)
                            ' Any status other than "OFF" is treated as a locked catalog.
                            If Status.Value <> "OFF" Then DSSFlag = -1
                            If DSSFlag = 0 Then
                                If IsNothing(Dom2DSSin) Then
                                    Dom2DSSin = New clsDom2Dss()
                                    Dom2DSSin.HecDssFile = Direct
                                    Dom2DSSin.WorkingFolder = WorkingFolderName
                                    Dom2DSSin.OutputSelections = mOutputSelections
                                    Dom2DSSin.FillDSSCatRS(WorkingDSSfile & "\Arrays.dss")  'Inserts information in to the working .rs file.
                                Else
                                    Dom2DSSin.OutputSelections = mOutputSelections
                                    Dom2DSSin.HecDssFile = Direct
                                    Dom2DSSin.WorkingFolder = WorkingFolderName
                                End If

                                'Set General parameters needed to generate groups of output attributes, units, type etc.
                                PPGen = 0.0
                                ' Only settings 0 to 5 get a constant; any other value leaves
                                ' PPGen at 0.0. mlngPPuserSetting needs two elements.
                                If mlngPPuserSetting(0) >= enuPlotPosns.ppWeibull AndAlso mlngPPuserSetting(0) <= enuPlotPosns.ppDiscrete Then PPGen = GetPPGenConst(mlngPPuserSetting(0))
                                Dom2DSSin.PPGenConst = PPGen

                                Dom2DSSin.UseSI = mblnUseSI
                                Dom2DSSin.ProjectName = mProjectName

                                'Set plot and data information flags
                                Dom2DSSin.HasStageData = mblnHasStageData
                                Dom2DSSin.HasRatingCurve = mblnRatingCurve
                                Dom2DSSin.DataLabel1 = mDataLabel1
                                Dom2DSSin.DataLabel2 = mDataLabel2
                                Dom2DSSin.AnalysisCode = AnalysisCode

                                'Setting to allow user to choose a feature
                                ' where flows are handled differently when the associated flow is 0, 100 percent, or between 0 and 100 percent
                                Dom2DSSin.HandleOutOfRange0Or100 = mHandleOutOfRange0Or100

                                'User defined flow duration frequency option
                                Dom2DSSin.IsUserDefineFlowDuration = IsUserDefineFlowDuration


                                Dom2DSSin.SetPlotPostionOptions(mlngPPuserSetting(0), mlngPPuserSetting(1))

                                ' At the end of the array dump, the method releases the time series object (meltDump) from 
                                ' the Dom2DSSin object and dumps the arrays into the .dss file(s).
                                Dom2DSSin.SetOutputCodes(meltDump.ParentNode, DSSFlag)

                                ' An Integer used as a condition is True for any nonzero value.
                                If DSSFlag Then meltDump = Nothing


                            Else 'File has errors, give user options.
                                DSSanwser = System.Windows.Forms.MessageBox.Show(String.Format("{0}", "HEC-DSS output file cannot be opened. It may be necessary to restart the application."), String.Format("{0}", "HEC-DSS access error"), System.Windows.Forms.MessageBoxButtons.AbortRetryIgnore)

                                If (DSSanwser = System.Windows.Forms.DialogResult.Abort) Then meltDump = Nothing : Exit Sub ' If abort then exit sub
                                ' Otherwise retry: the file is opened again unless it is open, and the
                                ' catalog is checked again at the top of the loop.
                                If (DSSanwser = System.Windows.Forms.DialogResult.Retry) Then Retry = False : DSSFlag = If(.Ifltab(0) = 6, 0, .ZOPEN(WorkingDSSfile & "\Arrays.dss"))
                            End If
                        Loop While (Retry = False)

                    End With
                    '*************** Done trying to access the DSS file

                End If          ' If this criteria is name, and file names is specified in the config, then only output those criteria
            End If              ' OK, we are done writing to the DSS file.

            'Begin outputting arrays XML file.
            If ArrayFormat = enuArraysFormat.afXML Or ArrayFormat = enuArraysFormat.afBoth Then 'Output array into XML File
                'Only create arrays if the HDF5ImportObj has defined no list, or, when using a project, the current colfile statement is in the list
                If Not IsHDF5Import OrElse (IsHDF5Import AndAlso (Not HDF5ImportObj.LimitArraysOuput OrElse (HDF5ImportObj.LimitArraysOuput AndAlso HDF5ImportObj.ListLimitArraysSelectedColsRows.Contains(Long.Parse(DSSInfo.GetAttribute("BpartFlow")))))) Then


                    Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InstalledUICulture
                    Dim threadCI As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentUICulture

                    Dim s As String


                    s = meltDump.GetAttribute("name")
                    ' PostArrayDump rebuilds this path from its own criterion name, so that name
                    ' must equal the CritID given to StartArrayDump.
                    PathName = WorkingDSSfile & "\" & TSIdentifier & "_" & ValidFileName(s) & ".xml"

                    ' Dates are rewritten only when the thread UI culture is not en-US. They are
                    ' read as month/day/year with that culture's separator and written in the
                    ' installed UI culture's short date pattern. For example, "3.15.2010" becomes
                    ' "15.03.2010" under de-DE. Values that do not parse are left unchanged.
                    If Not threadCI.Equals(engCI) Then
                        If Not IsNothing(meltDump.SelectSingleNode("result")) Then
                            ' Only the first result element is converted here; the season loop
                            ' converts each season's own result.
                            Dim eXML As XmlElement = meltDump.SelectSingleNode("result")
                            Dim sDate As String
                            Dim d As New DateTime

                            If eXML.HasAttribute("date") Then
                                sDate = eXML.GetAttribute("date")
                                If DateTime.TryParseExact(sDate, String.Format("M{0}d{0}yyyy", threadCI.DateTimeFormat.DateSeparator), engCI,
                                                          Globalization.DateTimeStyles.None, d) Then
                                    eXML.SetAttribute("date", d.ToString(ci.DateTimeFormat.ShortDatePattern, ci))
                                End If
                            End If


                            For Each seasonXML As XmlElement In meltDump.SelectNodes("season")
                                Dim resultXml As XmlElement = seasonXML.SelectSingleNode("result")
                                If resultXml IsNot Nothing AndAlso resultXml.HasAttribute("date") Then
                                    sDate = resultXml.GetAttribute("date")
                                    If DateTime.TryParseExact(sDate, String.Format("M{0}d{0}yyyy", threadCI.DateTimeFormat.DateSeparator), engCI,
                                                              Globalization.DateTimeStyles.None, d) Then
                                        resultXml.SetAttribute("date", d.ToString(ci.DateTimeFormat.ShortDatePattern, ci))
                                    End If
                                End If

                                For Each subResult As XmlElement In seasonXML.SelectNodes("*")
                                    If subResult.HasAttribute("end") Then
                                        sDate = subResult.GetAttribute("end")
                                        If DateTime.TryParseExact(sDate, String.Format("M{0}d{0}yyyy", threadCI.DateTimeFormat.DateSeparator), engCI,
                                                                  Globalization.DateTimeStyles.None, d) Then
                                            subResult.SetAttribute("end", d.ToString(ci.DateTimeFormat.ShortDatePattern, ci))
                                        End If
                                    End If

                                    If subResult.HasAttribute("date") Then
                                        sDate = subResult.GetAttribute("date")
                                        If DateTime.TryParseExact(sDate, String.Format("M{0}d{0}yyyy", threadCI.DateTimeFormat.DateSeparator), engCI,
                                                                  Globalization.DateTimeStyles.None, d) Then
                                            subResult.SetAttribute("date", d.ToString(ci.DateTimeFormat.ShortDatePattern, ci))
                                        End If
                                    End If
                                Next

                            Next 'special case for alpha file.
                        End If
                    End If


                    meltDump.OwnerDocument.Save(PathName)

                    ' now wheck for the existance of arrays.xsl
                    If IsNetworkDrive(PathName) Then

                        Dim XSLFilePath As String
                        ' The style sheet is copied to the parent of Arrays, where the "..\" href
                        ' from StartArrayDump points. Only the name arrays.xsl is checked and
                        ' copied.
                        XSLFilePath = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(PathName)) & IO.Path.DirectorySeparatorChar & "arrays.xsl"
                        If IO.File.Exists(XSLFilePath) = False Then
                            ' if the arrays.xsl file does not exist on the ResultsDirectory then copy the stylesheet to the desired location.
                            'with a network drive, we expect the style sheet to be in the network directory, not the local output directory
                            CopyStyleSheet(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(PathName)), "arrays.xsl")

                        End If


                    End If
                End If          ' If this criteria is name, and file names is specified in the config, then only output those criteria
            End If              ' OK, we are done writing to the XML file.

        End If

        ' This file gets no prompt: if it cannot be opened or its catalog is locked, it is skipped
        ' silently. Using disposes Direct afterwards.
        If OutputDssFile <> "" Then ' If the user has requested an output catalog file, then send all arrays to the output dss file.
            Dim Dom2DSSout As New clsDom2Dss
            Dom2DSSout.OutputSelections = mOutputSelections.Clone

            Direct = New HecDssFile
            Status.Value = ""
            Using Direct
                DSSFlag = Direct.ZOPEN(OutputDssFile)

                Status.Value = "OFF"
                Direct.ZINQIR("READ", Status.Value, Indicate)
                If Status.Value <> "OFF" Then
                    DSSFlag = -1
                End If

                If DSSFlag = 0 Then
                    Dom2DSSout.HecDssFile = Direct
                    Dom2DSSout.UseSI = mblnUseSI
                    Dom2DSSout.ProjectName = mProjectName
                    Dom2DSSout.WorkingFolder = WorkingFolderName
                    Dom2DSSout.HasStageData = mblnHasStageData
                    Dom2DSSout.HasRatingCurve = mblnRatingCurve
                    Dom2DSSout.DataLabel1 = mDataLabel1
                    Dom2DSSout.DataLabel2 = mDataLabel2

                    'Setting to allow user to choose a feature
                    Dom2DSSout.HandleOutOfRange0Or100 = mHandleOutOfRange0Or100

                    Dom2DSSout.AnalysisCode = AnalysisCode
                    Dom2DSSout.SetPlotPostionOptions(mlngPPuserSetting(0), mlngPPuserSetting(1))
                    Dom2DSSout.IsUserDefineFlowDuration = IsUserDefineFlowDuration

                    Dom2DSSout.FillDSSCatRS(OutputDssFile)
                    Dom2DSSout.SetOutputCodes(meltDump.ParentNode, DSSFlag)

                    If DSSFlag Then meltDump = Nothing
                End If
                Dom2DSSout = Nothing
            End Using

        End If
        '*************** Finished with  DSS file
        meltDump = Nothing

    End Sub


    Public Sub PostArrayDump(ByVal WorkingFolderName As String, ByRef strCriterionName As String)

        Dim WorkingDSSfile As String = WorkingFolderName & System.IO.Path.DirectorySeparatorChar & "Arrays"
        ' Loads the resource manager that GetString relies on below.
        ModLanguage.CheckSetEFM_RM()

        If Not System.IO.Directory.Exists(WorkingDSSfile) Then
            Try
                My.Computer.FileSystem.CreateDirectory(WorkingDSSfile)
            Catch ex As Exception
                ' The original exception is replaced by a localized message with the folder path.
                Throw New Exception($"{ModLanguage.EFM_RM.GetString("01231")} {WorkingDSSfile}.")
            End Try
        End If

        Dim PathName As String = System.IO.Path.Combine(WorkingDSSfile, TSIdentifier & "_" & ValidFileName(strCriterionName) & ".xml")

        If System.IO.File.Exists(PathName) Then
            Dim docArrays As New XmlDocument
            Try
                docArrays.Load(PathName)
            Catch
                ' A file that cannot be read has no result to update: its error is passed on.
                Throw
            End Try

            Dim eCritXML As XmlElement = Nothing
            ' Matches on both name and qzdata, the attributes StartArrayDump set.
            For Each eCandidate As XmlElement In docArrays.DocumentElement.SelectNodes("criterion")
                If eCandidate.HasAttribute("name") AndAlso eCandidate.GetAttribute("name") = strCriterionName AndAlso
                   eCandidate.HasAttribute("qzdata") AndAlso eCandidate.GetAttribute("qzdata") = TSIdentifier Then
                    eCritXML = eCandidate
                    Exit For
                End If
            Next

            If Not IsNothing(eCritXML) Then

                Dim eXML As XmlElement = eCritXML.SelectSingleNode("result")
                If Not IsNothing(eXML) Then
                    ' For example, 12.3456 gives ecovalue "12.3" and summation_total "12.3456". If
                    ' getCulture is Nothing, the current culture formats both.
                    eXML.SetAttribute("ecovalue", msngEcoValue.ToString("0.0", getCulture))
                    eXML.SetAttribute("summation_total", msngEcoValue.ToString("0.###############", getCulture))
                    ' Saves only when a result element exists; otherwise the file is left
                    ' untouched.
                    docArrays.Save(PathName)
                End If

            End If
        End If
    End Sub


    ' Sets the season to be analyzed
    Public Sub SetSeasonBounds(ByRef SeasonFrom As MonthDay, ByRef SeasonTo As MonthDay)

        Dim sFrom As String
        Dim sTo As String
        sFrom = SeasonFrom.Formatted
        sTo = SeasonTo.Formatted

        Dim StartDay As Integer
        Dim EndDay As Integer


        'The following code controls the seasons of analysis that occur within the water year. Water years currently are October 1 to Septermber 29. This
        ' routine is accurate for all years outside of lear years; work needs to be done in the future to clean up the entire season selection interface.

        'Convert beginning season bounds to a single long integer so numeric comparisones can be made.
        ' This long integer is Julian days from jan 1 1904. The reason why 1904 was selected is that it is currently
        ' a leap year.
        StartDay = CInt(DateSerial(1904, CInt(Val(sFrom.Substring(0, Math.Min(sFrom.IndexOf("/"c), sFrom.Length)))), CInt(Val(sFrom.Substring(sFrom.IndexOf("/"c) + 1)))).ToOADate - 1461)

        'Convert ending season bounds to a single long integer so numeric comparisones can be made.
        EndDay = CInt(DateSerial(1904, CInt(Val(sTo.Substring(0, Math.Min(sTo.IndexOf("/"c), sTo.Length)))), CInt(Val(sTo.Substring(sTo.IndexOf("/"c) + 1)))).ToOADate - 1461)

        'If season lenght is greater than one year, set the season boundries so as to be decending each year.
        ' This is the most common situation and connects the boundries between the beginning and ending years correctly.

        Const EndOfYear As Integer = 275

        ' Season that does not wrap. Oct 5 to Dec 1 (279 to 336) tags both ends prevYr. Mar 1 to
        ' Jun 30 tags both currYr, and so does Sep 1 to Oct 15.
        If EndDay > StartDay Then

            If StartDay < EndOfYear AndAlso EndDay >= EndOfYear Then

                SeasonFrom.AssociatedWY = MonthDay.enuAsocWY.currYr
                SeasonTo.AssociatedWY = MonthDay.enuAsocWY.currYr

            ElseIf StartDay >= EndOfYear AndAlso EndDay >= EndOfYear Then

                SeasonFrom.AssociatedWY = MonthDay.enuAsocWY.prevYr
                SeasonTo.AssociatedWY = MonthDay.enuAsocWY.prevYr

            Else
                SeasonFrom.AssociatedWY = MonthDay.enuAsocWY.currYr
                SeasonTo.AssociatedWY = MonthDay.enuAsocWY.currYr

            End If

            'If season length is less than one year, set the boundries so as to be ascending each year. The reason for doing this
            ' is so that when the season wraps in time from the new year back to Water Year beginning, the correct sorting
            ' method is used to sort the array.
        ElseIf EndDay < StartDay Then
            'Adjust season starting dates and add one year to the ending year bounds

            If StartDay >= EndOfYear AndAlso EndDay < EndOfYear Then
                SeasonFrom.AssociatedWY = MonthDay.enuAsocWY.prevYr
                SeasonTo.AssociatedWY = MonthDay.enuAsocWY.currYr

            ElseIf StartDay >= EndOfYear AndAlso EndDay >= EndOfYear Then
                SeasonFrom.AssociatedWY = MonthDay.enuAsocWY.prevYr
                SeasonTo.AssociatedWY = MonthDay.enuAsocWY.currYr

            Else
                SeasonFrom.AssociatedWY = MonthDay.enuAsocWY.currYr
                SeasonTo.AssociatedWY = MonthDay.enuAsocWY.nextYr

            End If

            'This routine is for a one day season. Special care is taken care of so that the calculations work and
            ' logic follows decent writing conventions.
        Else  '(If EndDay = StartDay Then)
            ' The flag is only set True here; this method never clears it.
            mblnOneDaySeason = True


            If StartDay < EndOfYear Then
                'Keep start year the same
                SeasonFrom.AssociatedWY = MonthDay.enuAsocWY.currYr
                SeasonTo.AssociatedWY = MonthDay.enuAsocWY.currYr
            Else
                'Adjust season stating dates
                SeasonFrom.AssociatedWY = MonthDay.enuAsocWY.prevYr
                SeasonTo.AssociatedWY = MonthDay.enuAsocWY.prevYr
            End If

        End If

        ' The tags reach both the caller's ByRef objects and the stored clones. mSeasonBounds must
        ' already hold two slots.
        mSeasonBounds(0) = SeasonFrom.Clone
        mSeasonBounds(1) = SeasonTo.Clone

    End Sub


    Public Sub SetWaterYearBounds(ByVal FirstYear As String, ByVal LastYear As String, ByVal LookBack As Integer, ByVal LookForward As Integer)
        'sets the bounds of the time series to be analyzed.
        Dim StartSeason(1) As Integer

        Dim dblTemp As Double
        ' The parse only guards the assignment, so a year that fails it leaves the previous bound
        ' in place. The stored value comes from CInt, which uses the current culture.
        If Double.TryParse(FirstYear, Globalization.NumberStyles.Number, getCulture, dblTemp) Then mlngWaterYearBounds(0) = CInt(FirstYear)

        If Double.TryParse(LastYear, Globalization.NumberStyles.Number, getCulture, dblTemp) Then mlngWaterYearBounds(1) = CInt(LastYear)

        ' If the look back options are selected, set the first and last year accordingly.
        StartSeason(0) = CInt(mSeasonBounds(0).AsCalendarDate(mlngWaterYearBounds(0)).ToOADate)
        StartSeason(1) = CInt(mSeasonBounds(1).AsCalendarDate(mlngWaterYearBounds(1)).ToOADate)

        'Account for lookback option. mlngWaterYearBounds(1) is the last year of analysis
        'StartSeason(0) is the OADate representing the start of the last year within the range of analysis.
        If LookBack > 0 Then
            ' msngQ's bounds are OADate day numbers (ClearBounds reads them with Date.FromOADate),
            ' so a day count added to StartSeason(1) compares directly. For example, a season end
            ' of 40000, LookBack 30 and data ending at 40100 raise the last year by one.
            If StartSeason(1) + LookBack < msngQ.GetUpperBound(0) Then
                mlngWaterYearBounds(1) += 1
            End If

        End If

        'Account for lookforward option
        'StartSeason(1) is the OADate of the beginning of the end of the year with the Season
        If LookForward > 0 Then
            ' When both options are positive and LookBack is less than LookForward, both tests can
            ' pass and the last year rises by two.
            If StartSeason(1) + LookForward > msngQ.GetUpperBound(0) Then
                mlngWaterYearBounds(1) += 1
            End If
        End If


    End Sub


    Public Sub ClearBounds()
        ' Resets to the water years of the first and last data days and to a full Oct 1 to Sep 30
        ' season.
        mlngWaterYearBounds(0) = WaterYear(Date.FromOADate(msngQ.GetLowerBound(0)))
        mlngWaterYearBounds(1) = WaterYear(Date.FromOADate(msngQ.GetUpperBound(0)))

        mSeasonBounds(0) = New MonthDay
        mSeasonBounds(0).Init(10, 1, MonthDay.enuAsocWY.prevYr)
        mSeasonBounds(1) = New MonthDay
        mSeasonBounds(1).Init(9, 30, MonthDay.enuAsocWY.currYr)
    End Sub

#End Region


End Class
