' Shared helpers for drive and path checks, calendar and water-year day counts, linear
' interpolation, plotting-position frequencies, style sheet copying and small XML tasks.
' ComputeSummationPP and ReverseLookupValues share one ranking scheme: lngRanked holds 1-based
' positions into the data array, ordered so the last entry points at the largest value.
' ReverseLookupValues turns a flow into a frequency through GetFreqPP, MedianPPFreq and
' InterpFreq. The value -901 marks a missing or failed result in AverageOf, InterpIndex and
' ReverseLookupValues. InterpIndex loads the localized resource manager before it can raise its
' error messages.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Module modMain
	''' <summary>
	''' Value returned by the Win32 GetDriveType call for a remote drive.
	''' </summary>
	Private Const DRIVE_REMOTE As Integer = 4
	
	''' <summary>
	''' A path whose root does not end in ":\" counts as network at once; otherwise only a drive
	''' prefix such as "D:" from "D:\data" is passed to GetDriveType.
	''' </summary>
	Public Function IsNetworkDrive(ByRef strDriveLetter As String) As Boolean
		Dim retval As Boolean = False
		If IsUNC(strDriveLetter) = True Then
			retval = True
		Else
			' Math.Min keeps Substring in range when the input is a single character such as "D".
			Dim strDriveLetterTwo As String = strDriveLetter.Substring(0, Math.Min(2, strDriveLetter.Length))
			retval = (UpgradeSupport.SafeNative.kernel32.GetDriveType(strDriveLetterTwo) = DRIVE_REMOTE)
		End If
		IsNetworkDrive = retval
	End Function
	
	Private Function IsUNC(ByRef strPath As String) As Boolean
		'Expects name of Path to determine if it's on some network drive or mapped drive
		Dim retval As Boolean = False
		' Tests the last two characters of the path root: "\\srv\share\f" has root "\\srv\share"
		' and gives True, "C:\x" has root "C:\" and gives False, and a relative "data\f" has an
		' empty root and also gives True.
		retval = Not (Path.GetPathRoot(strPath).Substring(Math.Max(Path.GetPathRoot(strPath).Length - 2, 0)) = ":\")
		IsUNC = retval
	End Function
	
	''' <summary>
	''' Any month outside 1 to 12 matches no case and returns the Integer default 0.
	''' </summary>
	Public Function DaysIn(ByVal Month As Integer, ByVal LeapYear As Boolean) As Integer
		Select Case Month
			Case 4, 6, 9, 11 ' Days for month of April, June, Sept., Nov.
				DaysIn = 30
			Case 1, 3, 5, 7, 8, 10, 12 'Days for most months.
				DaysIn = 31
			Case 2 'Days if February.
				If LeapYear Then DaysIn = 29 Else DaysIn = 28
		End Select
	End Function
	Public Function ZeroOrMore(ByVal nbr As Double) As Double
		ZeroOrMore = Math.Max(0, nbr)
	End Function
	''' <summary>
	''' Uses the Gregorian rule, so 2024 and 2000 give True and 1900 gives False.
	''' </summary>
	Public Function IsLeapYear(ByRef intYear As Integer) As Boolean
		Dim retval As Boolean = False

		If intYear Mod 4 = 0 Then
			If intYear Mod 100 = 0 Then
				If intYear Mod 400 = 0 Then retval = True
			Else
				retval = True
			End If
		End If

		IsLeapYear = retval
	End Function
	
	''' <summary>
	''' Interpolates linearly between the points (sngInd(0), sngDep(0)) and (sngInd(1), sngDep(1)),
	''' and only these first two elements are read; with ind {10,20}, dep {1,3} and arg 15 it
	''' returns 1 + 5*2/10 = 2.
	''' </summary>
	Public Function InterpIndex(ByRef sngInd() As Double, ByRef sngDep() As Double, ByVal sngArg As Double) As Double
		' The error messages below come from EFM_RM, so the resource manager is loaded first,
		' using a temp folder per process ID and the registry language, which defaults to "en-US".
		If IsNothing(ModLanguage.EFM_RM) Then
			Dim appTPath As String = String.Format("{0}GARNEMEX-EFM", Path.GetTempPath)
			appTPath = Path.Combine(appTPath, CStr(ModLanguage.MyProcessID))
			ModLanguage.strCulture = RegistryAccess.GetStringRegistryValue("Language", "en-US")
			ModLanguage.SetLanguage(ModLanguage.strCulture, appTPath)
		End If
		
		InterpIndex = 0
		' Equal x values would divide by zero, so a matching y is returned directly and differing
		' y values raise error 1103.
		If sngInd(0) = sngInd(1) Then 'Independent variables are equal
			If sngDep(1) = sngDep(0) Then 'Dependent variables are equal
				InterpIndex = sngDep(0)
			Else
				InterpIndex = -901
				Err.Raise(1103, , (String.Format("{0}", ModLanguage.EFM_RM.GetString("01217"))))
			End If
			Exit Function
		End If
		
		' The argument may lie between the two points in either order; outside them, error 1105 is
		' raised after the result is set to -901.
		If (sngArg >= sngInd(0) AndAlso sngArg <= sngInd(1)) OrElse (sngArg >= sngInd(1) AndAlso sngArg <= sngInd(0)) Then
			InterpIndex = sngDep(0) + (sngArg - sngInd(0)) * (sngDep(1) - sngDep(0)) / (sngInd(1) - sngInd(0))
		Else
			InterpIndex = -901
			Err.Raise(1105, , (String.Format("{0}", ModLanguage.EFM_RM.GetString("01218"))))
		End If
		
		' This is reached only on the interpolation path; the early Exit Function and the raised
		' errors return before it.
		ModLanguage.EFM_RM.ReleaseAllResources()
		
	End Function
	
	Public Function ValidFileName(ByRef strFileName As String) As String
		' Each of \ / : * ? " < > | and the space becomes a space, so "a:b?.txt" becomes "a b
		' .txt".
		Dim regexRE As New System.Text.RegularExpressions.Regex("[\\\/:*? \x22 <>|]")
		ValidFileName = regexRE.Replace(strFileName, " ")
	End Function
	
	''' <summary>
	''' Returns the reference to write into output: an "http:" address unchanged, otherwise a file
	''' name after copying the sheet into strOutputPath, overwriting any existing copy, or "" when
	''' the file is not found.
	''' </summary>
	Public Function CopyStyleSheet(ByRef strOutputPath As String, ByRef strPathName As String) As String
		CopyStyleSheet = ""
		If strPathName.ToLower.StartsWith("http:") Then
			CopyStyleSheet = strPathName
		ElseIf strPathName.IndexOf(Chr(92)) >= 0 Or strPathName.IndexOf(Chr(47)) >= 0 Then
			'If the path contains slashes of either sort, consider it relative to the
			'project folder location or to the network folder in which the CRS file is stored
			If File.Exists(strPathName) Then
				' Only the file name is returned, because the copy now sits beside the output.
				CopyStyleSheet = Path.GetFileName(strPathName)
				File.Copy(strPathName, strOutputPath & Path.DirectorySeparatorChar & CopyStyleSheet, True)
			End If
		Else
			'Otherwise, consider the style sheet name to be part of the installation.
			'Copy it from the software folder to the project folder
			If File.Exists(My.Application.Info.DirectoryPath & "\" & strPathName) Then
				' A bare name is looked up in the application folder and copied under the same
				' name.
				CopyStyleSheet = strPathName
                System.IO.File.Copy(My.Application.Info.DirectoryPath & Path.DirectorySeparatorChar & CopyStyleSheet, strOutputPath & Path.DirectorySeparatorChar & CopyStyleSheet, True)
            End If
		End If
	End Function

	''' <summary>
	''' Only strFileNameIn is upper-cased for the test, so strRefPath must be given in upper case,
	''' and Replace then needs the same case in strFileNameIn; "C:\PROJ" and "C:\PROJ\a.xml" give
	''' ".\a.xml".
	''' </summary>
	Public Function SetRelativePathIfRelative(strRefPath As String, strFileNameIn As String) As String 'convert the path to a relative path if it contains the reference path
		Dim strRelPath As String = strFileNameIn
		If strFileNameIn.ToUpper.Contains(strRefPath) Then strRelPath = Replace(strFileNameIn, strRefPath, ".")

		Return strRelPath
	End Function

	''' <summary>
	''' Reverses SetRelativePathIfRelative: rooted paths are returned as they are, and otherwise
	''' every ".\" is removed before combining, so ".\out" with "C:\PROJ" gives "C:\PROJ\out".
	''' </summary>
	Public Function GetFullPathFromRelative(strProjectFolderControl As String, strProjectFolderLoc As String) As String
		Dim strFolderName As String = ""
		If System.IO.Path.IsPathRooted(strProjectFolderControl) Then
			strFolderName = strProjectFolderControl
		Else
			strFolderName = Path.Combine(strProjectFolderLoc, Replace(strProjectFolderControl, ".\", ""))
		End If
		Return strFolderName
	End Function

	''' <summary>
	''' Maps an interval in minutes to a label; counts not listed, such as 45, fall back to "1DAY".
	''' </summary>
	Public Function GetTimeStep(ByVal interval As Integer) As String
		GetTimeStep = "1DAY"
		Select Case interval
			Case 1440
				GetTimeStep = "1DAY"
			Case 720
				GetTimeStep = "12HOUR"
			Case 480
				GetTimeStep = "8HOUR"
			Case 360
				GetTimeStep = "6HOUR"
			Case 240
				GetTimeStep = "4HOUR"
			Case 180
				GetTimeStep = "3HOUR"
			Case 120
				GetTimeStep = "2HOUR"
			Case 60
				GetTimeStep = "1HOUR"
			Case 30
				GetTimeStep = "30MIN"
			Case 20
				GetTimeStep = "20MIN"
			Case 15
				GetTimeStep = "15MIN"
			Case 10
				GetTimeStep = "10MIN"
			Case 5
				GetTimeStep = "5MIN"
			Case 4
				GetTimeStep = "4MIN"
			Case 3
				GetTimeStep = "3MIN"
			Case 2
				GetTimeStep = "2MIN"
			Case 1
				GetTimeStep = "1MIN"
		End Select
	End Function

	''' <summary>
	''' ReDim discards any earlier contents of lngRanked before qsort fills it, and sngFreq must
	''' already hold lngN elements.
	''' </summary>
	Public Sub ComputeSummationPP(ByRef sngQ() As Double, ByRef sngFreq() As Double, ByRef lngRanked() As Integer, ByRef lngN As Integer)
		ReDim lngRanked(lngN - 1)
		Call qsort(sngQ, lngRanked)
		Dim i As Integer
		For i = 1 To lngN
			' Position i in the ranked order gets 1 - i/(N+1); with N = 4, i = 1 gives 0.8 and i =
			' 4 gives 0.2.
			sngFreq(lngRanked(i - 1) - 1) = 1 - (i / (lngN + 1))
		Next
	End Sub

	''' <summary>
	''' sngInd must be ascending; arguments below the first or above the last value return the fixed
	''' 0 or 1, not the end values of sngDep.
	''' </summary>
	Public Function InterpFreq(ByRef sngInd() As Double, ByRef sngDep() As Double, ByRef sngArg As Double) As Double
		Dim index As Integer
		Dim Dp As Double
		index = 0
		If sngArg < sngInd(sngInd.GetLowerBound(0)) Then
			InterpFreq = 0
			Exit Function
		ElseIf sngArg > sngInd(sngInd.GetUpperBound(0)) Then
			InterpFreq = 1
			Exit Function
		End If
		' Finds the first point at or above the argument; with a single-element array the loop
		' never runs and index stays 0.
		For lngI As Integer = sngInd.GetLowerBound(0) + 1 To sngInd.GetUpperBound(0)
			index = lngI
			If sngArg <= sngInd(index) Then Exit For
		Next lngI
		If index = 0 Then
			InterpFreq = sngDep(0)
			Exit Function
		End If
		If sngInd(index) = sngInd(index - 1) Then
			InterpFreq = sngDep(index - 1)
			Exit Function
		End If
		' With ind {10,20}, dep {0.8,0.6} and arg 12, Dp = 0.2 and the result is 0.76.
		Dp = (sngArg - sngInd(index - 1)) / (sngInd(index) - sngInd(index - 1))
		InterpFreq = sngDep(index - 1) + Dp * (sngDep(index) - sngDep(index - 1))
	End Function

	''' <summary>
	''' Entries equal to -901 are skipped, so {2,-901,4} gives 3, and an empty or all-missing array
	''' returns -901.
	''' </summary>
	Public Function AverageOf(ByRef oQZin As Double()) As Double
		AverageOf = -901
		Dim lngCount As Integer = 0
		Dim lngI As Integer = 0
		Dim dblTotal As Double = 0
		lngCount = 0
		For lngI = 0 To oQZin.Length - 1
			If oQZin(lngI) <> -901 Then
				dblTotal = dblTotal + oQZin(lngI)
				lngCount = lngCount + 1
			End If
		Next lngI
		If lngCount > 0 Then
			AverageOf = dblTotal / lngCount
		End If
	End Function

	''' <summary>
	''' Finds where sngFlowRequested falls in the ranked data and returns a frequency, or a data
	''' value on some exact matches; lngRank comes back as a descending rank, 0 above the largest
	''' value and N+1 below the smallest.
	''' </summary>
	Public Function ReverseLookupValues(ByRef DataIn() As Double, ByRef lngRanked() As Integer, ByVal lngN As Integer, ByRef lngRank As Integer, ByRef sngFreqResult As Double, ByVal PP As QZData.enuPlotPosns, ByRef sngB As Double, ByVal sngFlowRequested As Double, ByVal HandleOutOfRange0Or100 As Boolean) As Double
		Dim lngI As Integer
		Dim sngFreq(1) As Double
		Dim sngRank(1) As Double
		Dim sngQZin(1) As Double
		ReverseLookupValues = -901
		Call CheckSetEFM_RM()
		' Above the largest value the frequency is 0, or -901 when out-of-range handling is off.
		If sngFlowRequested > DataIn(lngRanked(lngN - 1) - 1) Then
			ReverseLookupValues = sngFlowRequested
			lngRank = 0
			If HandleOutOfRange0Or100 Then sngFreqResult = 0 : ReverseLookupValues = 0 Else sngFreqResult = -901 : ReverseLookupValues = -901
			Exit Function
		End If
		lngRank = 1
		' Stops at the first ranked value at or above the flow; for negative flows the rank is
		' stepped back one, so a flow at or below the smallest value leaves 0.
		For lngI = 1 To lngN
			If sngFlowRequested < 0 Then
				If sngFlowRequested <= DataIn(lngRanked(lngI - 1) - 1) Then lngRank = lngRank - 1 : Exit For
			Else
				If sngFlowRequested <= DataIn(lngRanked(lngI - 1) - 1) Then Exit For
			End If
			lngRank = lngRank + 1
		Next lngI
		' Below the smallest value the frequency is 1, or -901 when handling is off.
		If lngRank = 0 OrElse (lngRank = 1 AndAlso sngFlowRequested < DataIn(lngRanked(lngRank - 1) - 1)) Then
			lngRank = lngN + 1
			If HandleOutOfRange0Or100 Then sngFreqResult = 1 : ReverseLookupValues = 1 Else sngFreqResult = -901 : ReverseLookupValues = -901
			Exit Function
		Else
			If lngRank = lngN + 1 Then
				ReverseLookupValues = sngFlowRequested
				If HandleOutOfRange0Or100 Then sngFreqResult = 0 : ReverseLookupValues = 0 Else sngFreqResult = -901 : ReverseLookupValues = -901
			End If
			ReverseLookupValues = DataIn(lngRanked(lngRank - 1) - 1)
			' lngI is 1 only when the flow equals the smallest value, so its own rank gives the
			' frequency.
			Select Case lngI
				Case Is = 1
					sngQZin(1) = DataIn(lngRanked(lngI - 1) - 1)
					sngFreqResult = GetFreqPP(lngRank, PP, lngN, sngB)
					lngRank = lngN - lngRank + 1
				Case Else
					sngQZin(0) = DataIn(lngRanked(lngI - 2) - 1)
					sngQZin(1) = DataIn(lngRanked(lngI - 1) - 1)
					' The 0.005% margins send flows very close to either neighbour to the
					' exact-rank branches below.
					If (sngFlowRequested > 1.00005 * sngQZin(0) AndAlso sngFlowRequested < 0.99995 * sngQZin(1)) Then
						sngFreq(0) = GetFreqPP((lngI - 1), PP, lngN, sngB)
						sngFreq(1) = GetFreqPP(lngI, PP, lngN, sngB)
						sngFreqResult = InterpFreq(sngQZin, sngFreq, sngFlowRequested)
						ReverseLookupValues = sngFreqResult
						' The rank moves to the nearer neighbour before it is reversed; with
						' neighbours at ranks 3 and 4 valued 10 and 20, flow 12 and N = 10, rank 3
						' becomes 10 - 3 + 1 = 8.
						If sngFlowRequested - sngQZin(0) < sngQZin(1) - sngFlowRequested Then
							lngRank = lngRank - 1
						End If
						lngRank = lngN - lngRank + 1
					Else
						If sngFlowRequested = sngQZin(0) Then
							sngFreq(0) = GetFreqPP((lngI - 1), PP, lngN, sngB)
							sngFreq(1) = GetFreqPP(lngI, PP, lngN, sngB)
							sngFreqResult = InterpFreq(sngQZin, sngFreq, sngFlowRequested)
							ReverseLookupValues = sngFreqResult
							lngRank = lngN - lngRank + 1
						Else
							' Flows at or near the upper neighbour take that rank's frequency, and
							' the return keeps the data value set above.
							sngFreqResult = GetFreqPP(lngRank, PP, lngN, sngB)
							lngRank = lngN - lngRank + 1
						End If
					End If
			End Select
		End If
	End Function

	''' <summary>
	''' For N = 10, California gives 1.0 at rank 1 and 0.1 at rank 10; the default form with sngB =
	''' 0.5 gives 0.95 at rank 1, and sngB = 0 reduces to 1 - rank/(N+1).
	''' </summary>
	Public Function GetFreqPP(ByVal lngRank As Long, ByVal PP As QZData.enuPlotPosns, ByVal lngN As Long, ByVal sngB As Double) As Double
		GetFreqPP = 0

		If PP = QZData.enuPlotPosns.ppCalifornia Then
			GetFreqPP = 1 - (CDbl(lngRank - 1) / lngN)
		ElseIf PP = QZData.enuPlotPosns.ppMedian Then
			GetFreqPP = 1 - (MedianPPFreq(lngN, lngRank))
		Else	'default to Hazen PP
			' freq = 1 - (rank - Beta)/(nyear+1-2Beta)
			GetFreqPP = 1 - ((lngRank - sngB) / (lngN + 1 - 2 * sngB))
		End If
	End Function

	''' <summary>
	''' Spreads values linearly from 1 - Pni at rank 1 to Pni at rank N; N = 2 gives about 0.293 and
	''' 0.707, and N = 1 is handled first because N - 1 would be zero.
	''' </summary>
	Public Function MedianPPFreq(ByVal lngN As Integer, ByVal lngRank As Integer) As Double
		If (lngN = 1 AndAlso lngRank = 1) Then
			MedianPPFreq = 0.5
			Exit Function
		End If

		Dim Pni As Double = 0.5 ^ (1 / lngN)
		MedianPPFreq = (((lngRank - 1) * Pni) + ((lngN - lngRank) * (1 - Pni))) / (lngN - 1)
	End Function

	''' <summary>
	''' The start date comes from the first matching element of the first season and the end date
	''' from the last matching element of the last season, both parsed with the invariant culture.
	''' </summary>
	Public Sub GetTSDates(ByVal eltsSeasons As Xml.XmlNodeList, ByRef strNodeName As String, ByRef datStarting As Date, ByRef datEnding As Date)
		Dim eltSeason As Xml.XmlElement = CType(eltsSeasons.Item(0), Xml.XmlElement)
		Dim eltList As Xml.XmlNodeList = eltSeason.GetElementsByTagName(strNodeName)
		Dim eltElement As Xml.XmlElement = CType(eltList.Item(0), Xml.XmlElement)
		datStarting = Date.Parse(eltElement.GetAttribute("date"), Globalization.CultureInfo.InvariantCulture)

		eltSeason = CType(eltsSeasons.Item(eltsSeasons.Count - 1), Xml.XmlElement)
		eltList = eltSeason.GetElementsByTagName(strNodeName)
		eltElement = CType(eltList.Item(eltList.Count - 1), Xml.XmlElement)
		datEnding = Date.Parse(eltElement.GetAttribute("date"), Globalization.CultureInfo.InvariantCulture)
	End Sub

	''' <summary>
	''' The element is created from xmlDoc but not appended; the caller receives a deep clone to
	''' place.
	''' </summary>
	Public Function GetLanguageElement(ByRef xmlDoc As Xml.XmlDocument) As Xml.XmlElement
		Dim strLocale As String = System.Globalization.CultureInfo.CurrentUICulture.Name
		Dim strDecimalSeparator As String = System.Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberDecimalSeparator
		Dim strGroupSeparator As String = System.Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberGroupSeparator

		Dim eltLang As Xml.XmlElement = xmlDoc.CreateElement("Language")
		eltLang.SetAttribute("locale", strLocale)
		eltLang.SetAttribute("decimal_separator", strDecimalSeparator)
		eltLang.SetAttribute("group_separator", strGroupSeparator)
		Return CType(eltLang.CloneNode(True), Xml.XmlElement)
	End Function
	''' <summary>
	''' Splits trimmed text into its first word, the text between the first and last spaces, and its
	''' last word, joined by commas; "A B C" gives "A,B,C", and "A B" first builds "A,,B", which the
	''' final Replace reduces to "A,B".
	''' </summary>
	Private Function getcsvfromspace(ByVal strValue As String) As String
		Dim cardSprt As String = String.Empty
		Dim cardStr As String = strValue.Trim

		cardSprt = cardStr.Substring(0, Math.Min(cardStr.IndexOf(" "c) + 1, cardStr.Length)).Trim & ","
		cardSprt = cardSprt & cardStr.Substring(cardStr.IndexOf(" "c), Math.Min(IIf(cardStr = "" And 0, 0, cardStr.LastIndexOf(" ") + 1) - (cardStr.IndexOf(" "c) + 1), cardStr.Length - cardStr.IndexOf(" "c))).Trim
		cardSprt = cardSprt & "," & cardStr.Substring(Math.Max(IIf(cardStr = "" And 0, 0, cardStr.LastIndexOf(" ") + 1), 0))
		Return cardSprt.Replace(",,", ",")
	End Function

	Public Function SingleConverter(ByVal dblValue As Double) As Single
		Return Convert.ToSingle(dblValue)
	End Function

	Public Function DoubleConverter(ByVal sngValue As Single) As Double
		Return Convert.ToDouble(sngValue)
	End Function
    Public Const DEBUG_MODE As Boolean = True
    Public Const DEBUG_CONSOLE As Boolean = False

    Public Enum enuIndexDate
        entDate
        DayOfYear
        WaterYear
    End Enum

   

    Public mobjEvents As Object

    ''' <summary>
    ''' Seven-character input only gets a leading "0"; any other length needs a "/", takes its year
    ''' from the last four characters, and is parsed by DateValue in the current culture.
    ''' </summary>
    Public Function StrToDate(ByVal datetext As String) As Date
        Dim findex As Integer
        Dim tmodlen As Integer
        Dim tdatetext As String
        findex = datetext.IndexOf("/")
        tmodlen = datetext.Length
        If tmodlen <> 7 Then
            tdatetext = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.StrDup(2, "0") & datetext.Substring(0, findex), 2) & "/" & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.StrDup(2, "0") & datetext.Substring(findex + 1), 2) & "/" & datetext.Substring(tmodlen - 4)
        Else
            tdatetext = "0" & datetext
        End If
        StrToDate = DateValue(tdatetext)
    End Function


    Public Enum enuTsUnitType
        tsFlow
        tsVolume
        tsSediment
        tsCustom
        tsSedVol
    End Enum

    ''' <summary>
    ''' Water year N contains the February of calendar year N + 1, so water year 2023 is leap
    ''' because 2024 is.
    ''' </summary>
    Public Function IsLeapWaterYear(ByRef intWaterYear As Integer) As Boolean
        IsLeapWaterYear = System.DateTime.IsLeapYear(intWaterYear + 1)
    End Function

    ''' <summary>
    ''' Months are counted from October, so month 5 is February and month 12 is September; months
    ''' outside 1 to 12 return 0.
    ''' </summary>
    Public Function DaysInWaterYearMonth(ByVal intMonth As Integer, ByVal blnIsLeapYear As Boolean) As Integer
        Select Case intMonth
            Case 2, 7, 9, 12
                DaysInWaterYearMonth = 30
            Case 1, 3, 4, 6, 8, 10, 11
                DaysInWaterYearMonth = 31
            Case 5
                If blnIsLeapYear Then
                    DaysInWaterYearMonth = 29
                Else
                    DaysInWaterYearMonth = 28
                End If
        End Select
    End Function

End Module
