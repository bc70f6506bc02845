Option Strict On

Imports System.Runtime.CompilerServices
Imports DateTimeHelper = Helpers.Utils.DateTimeHelper
Imports System.Globalization

Partial Public Class QZData
   Implements ICloneable


   ''' <summary>
   '''   determine whether a user wants to compute duration based on
   '''   flow or stage.
   ''' </summary>
   ''' <param name="lngSeasonIndex">the index for the current season.</param>
   ''' <param name="DurationDays">number of days over which duration is computed.</param>
   ''' <param name="DOI">type of duration computations</param>
   ''' <param name="eltSeason">if present, where to send debugging information.</param>
   ''' <remarks>
   ''' duration-based analysis considers just the flow record over the season and
   ''' then selects the largest duration for each year    
   ''' </remarks>
   <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
   Private Function DurationCalc(ByRef lngSeasonIndex() As Integer, ByVal DurationDays As Integer, ByRef DOI As typDurationSpec,
                          ByRef eltSeason As Xml.XmlElement) As QZ

      ' this holds the result
      Dim oQZRet As QZ = Nothing

      ' GetMeans returns a group of QZ objects, one for each year
      ' (allow for a conceivable annual data anomaly)
      Dim lngTrialIndexBeg As Integer, lngTrialIndexEnd As Integer
      Dim blnGreaterThan As Boolean
      Dim blnQStatusIsMissing As Boolean, blnZStatusIsMissing As Boolean

      ' save this as local variables for faster access.
      Dim DurComputeType = DOI.DurComputeType(0)
      ' Element 0 of DurComputeType selects the statistic within each window. Element 1 selects
      ' how the per-trial results are combined.
      Dim DurCalcType = DOI.DurComputeType(1)

      Dim blnQMissing As Boolean = False
      Dim blnZMissing As Boolean = False

      ' number of trial seasons
      Dim lngTrialCnt As Integer = lngSeasonIndex(1) - lngSeasonIndex(0) + 1
      ' lngTrialCnt is less than 1 when the end index precedes the start. In that case the
      ' function returns Nothing.
      If lngTrialCnt < 1 Then
         ' no records, then return nothing.
         Return oQZRet
      End If

      ' allocate the trial record
      Dim QZTrial(lngTrialCnt - 1) As QZ

      ' compute averages for each year in turn.

      Call ModLanguage.CheckSetEFM_RM()
      ' Trial k starts k-1 days after the season start and spans DurationDays days. For example,
      ' indices 100..110 with DurationDays=7 give 11 trials: the first covers 100..106 and the
      ' last covers 110..116.
      For lngIdx1 As Integer = 1 To lngTrialCnt

         ' this is the index to the first day of the first tentative season.
         lngTrialIndexBeg = lngSeasonIndex(0) + (lngIdx1 - 1)

         ' and this is the last day of the period
         lngTrialIndexEnd = lngTrialIndexBeg + (DurationDays - 1)

         blnQStatusIsMissing = False
         blnZStatusIsMissing = False

         ' skip dates/times before the beginning of the period of record.
         If lngTrialIndexBeg < msngQ.GetLowerBound(0) Then Continue For

         ' skip date/times after the end of the record.
         If lngTrialIndexEnd > msngQ.GetUpperBound(0) Then Continue For

         ' This computes the statistic within one trial window. How the trials are then combined
         ' is chosen by DurCalcType below.
         Select Case DurComputeType
            ' return the largest of the maximum daily values.
            Case enuDurCompTypes.dcMaximum
               QZTrial(lngIdx1 - 1) = GetExtremum(lngTrialIndexBeg, lngTrialIndexEnd, True)
            Case enuDurCompTypes.dcMean
               ' return the largest of the averge values.
               QZTrial(lngIdx1 - 1) = GetMeans(lngTrialIndexBeg, lngTrialIndexEnd)
            Case enuDurCompTypes.dcmedian
               ' return the largest of the median values
               QZTrial(lngIdx1 - 1) = GetMedians(lngTrialIndexBeg, lngTrialIndexEnd)
            Case enuDurCompTypes.dcMinimum
               ' return the largest of the minimum daily value that represents the user defined percentile level
               QZTrial(lngIdx1 - 1) = GetExtremum(lngTrialIndexBeg, lngTrialIndexEnd, False)
            Case enuDurCompTypes.dcUserDefined
               ' return the largest of the user defined percentile level
               QZTrial(lngIdx1 - 1) = GetPercents(lngTrialIndexBeg, lngTrialIndexEnd, DOI.DurUserDefine(0))
            Case Else
               ' An unknown duration type raises error 5300 with a localized message.
               Err.Raise(5300, ,
                         String.Format("{0}", ModLanguage.EFM_RM.GetString("01233")),
                         Nothing, Nothing)
         End Select

         QZTrial(lngIdx1 - 1).StageMeaningful = mblnHasStageData
         ' Record indices are OLE Automation day numbers, so each trial is dated by its first day.
         QZTrial(lngIdx1 - 1).CalendarDate = Date.FromOADate(lngTrialIndexBeg)

         '*  There's also a rule about missing data.  All trials must have
         '*  complete data in order for the large Q or Z to be selected.
         '*  If any one or more trials have missing data, then the final
         '*  Q/Z and hence the Max or Min dates must also be flagged as
         '*  containing missing data.

         If mblnCheckMissing Then

            ' check for missing data
            blnQStatusIsMissing = QZTrial(lngIdx1 - 1).HasMissingDataQ
            blnZStatusIsMissing = QZTrial(lngIdx1 - 1).HasMissingDataZ

            ' A missing flow day also marks stage as missing when stage data exists. Once set,
            ' these flags stay True for the rest of the season.
            If blnQStatusIsMissing Then
               ' updates the final max/min record to indicate a missing value.
               blnQMissing = True
               If mblnHasStageData Then blnZMissing = True
            End If
            If blnZStatusIsMissing Then
               If mblnHasStageData Then blnZMissing = True
            End If
         Else

            ' no missing data
            blnQMissing = False
            ' With the missing-data check off, both flags are forced False, so the result is never
            ' marked missing.
            blnZMissing = False

         End If
      Next

      ' The first trial is the starting candidate and must have been filled. Mean, median and
      ' percent results also take their date from it.
      oQZRet = QZTrial(0).Clone
      Select Case DurCalcType
         Case enuDurCompTypes.dcMaximum, enuDurCompTypes.dcMinimum
            oQZRet = QZTrial(0).Clone

            For idx1 As Integer = 2 To QZTrial.GetUpperBound(0) + 1

               ' skip missing records ( I don't think this should happen, but who knows... )
               If QZTrial(idx1 - 1) Is Nothing Then Continue For

               If oQZRet Is Nothing Then oQZRet = QZTrial(idx1 - 1).Clone

               ' test for maximum or minimum
               If DurCalcType = enuDurCompTypes.dcMaximum Then
                  ' The comparison uses >= and <=, so on ties the later trial wins.
                  blnGreaterThan = QZTrial(idx1 - 1).Q >= oQZRet.Q
               Else
                  blnGreaterThan = QZTrial(idx1 - 1).Q <= oQZRet.Q
               End If

               If blnGreaterThan Then oQZRet = QZTrial(idx1 - 1).Clone

            Next

         Case enuDurCompTypes.dcMean
            oQZRet = GetMean(QZTrial)
            oQZRet.CalendarDate = QZTrial(0).CalendarDate

         Case enuDurCompTypes.dcmedian
            oQZRet = GetMedian(QZTrial)
            oQZRet.CalendarDate = QZTrial(0).CalendarDate

         Case enuDurCompTypes.dcUserDefined
            oQZRet = GetPercent(QZTrial, DOI.DurUserDefine(1))
            oQZRet.CalendarDate = QZTrial(0).CalendarDate
         Case Else
            Err.Raise(5300, ,
                      String.Format("{0}", ModLanguage.EFM_RM.GetString("01233")),
                      Nothing, Nothing)
      End Select
      With oQZRet
         ' -901 is the missing-value marker, and it replaces the computed value whenever any trial
         ' lacked data.
         .HasMissingDataQ = blnQMissing
         .HasMissingDataZ = blnZMissing
         ' set the Q and/or Z to -901 if any trial seasons is missing data
         If .HasMissingDataQ Then .Q = -901
         If .HasMissingDataZ Then .Z = -901
      End With
      ' if we're currently debugging, dump the information to the
      ' xml report file.
      If Not IsNothing(meltDump) Then
         ' elt is only ever null when the recordset contains excluded records of some sort
         If Not IsNothing(eltSeason) Then
            Dim eltTrial As Xml.XmlElement
            For lngIdx1 As Integer = 1 To QZTrial.GetUpperBound(0) + 1
               ' skip records we've never filled in.
               If Not IsNothing(QZTrial(lngIdx1 - 1)) Then
                  ' Each trial is inserted ahead of the current first child, so the report lists
                  ' trials latest first. The newline nodes are appended after all the children.
                  eltTrial = CType(eltSeason.InsertBefore(eltSeason.OwnerDocument.CreateElement("trial"),
                                                          eltSeason.FirstChild),
                                   System.Xml.XmlElement)
                  eltTrial.SetAttribute("end", DateTimeHelper.ToString(QZTrial(lngIdx1 - 1).CalendarDate))
                  ' was this the selected value for the season? The result is a clone, so the trial
                  ' is matched by its date and value.
                  If QZTrial(lngIdx1 - 1).CalendarDate = oQZRet.CalendarDate AndAlso QZTrial(lngIdx1 - 1).Q = oQZRet.Q AndAlso Not blnQMissing Then
                     eltTrial.SetAttribute("sel", CStr(-1))
                  End If
                  '
                  ' leave missing values empty so we can determine full vs. partial years
                  '
                  If mlngFreqUserSetting <> enuFreqCalcTypes.frqLookup OrElse
                     (mlngFreqUserSetting = enuFreqCalcTypes.frqLookup AndAlso IsFlowLookup) Then
                     ' flow parm selected OR a freq lookup calc configuration for an event based flow parm
                     If mblnCheckMissing Then
                        ' Empty text marks a missing trial in the report, which lets full years be
                        ' told apart from partial ones.
                        If QZTrial(lngIdx1 - 1).HasMissingDataQ Then
                           eltTrial.InnerText = ""
                        Else
                           ' "0.###############" writes up to 15 decimals with no trailing zeros,
                           ' formatted in getCulture.
                           eltTrial.InnerText =
                              QZTrial(lngIdx1 - 1).Q.ToString("0.###############", getCulture)
                        End If
                     Else
                        eltTrial.InnerText =
                           QZTrial(lngIdx1 - 1).Q.ToString("0.###############", getCulture)
                     End If
                     eltSeason.AppendChild(eltSeason.OwnerDocument.CreateTextNode(Environment.NewLine))
                     'line feed and carriage return for a pretty printout

                  Else
                     ' stage parm selected OR a freq lookup calc configuration for a stage based flow parm
                     If mblnCheckMissing Then
                        If QZTrial(lngIdx1 - 1).HasMissingDataZ Then
                           eltTrial.InnerText = ""
                        Else
                           eltTrial.InnerText =
                              QZTrial(lngIdx1 - 1).Z.ToString("0.###############", getCulture)
                        End If
                     Else
                        eltTrial.InnerText =
                           QZTrial(lngIdx1 - 1).Z.ToString("0.###############", getCulture)
                     End If
                     eltSeason.AppendChild(eltSeason.OwnerDocument.CreateTextNode(Environment.NewLine))
                     'line feed and carriage return for a pretty printout
                  End If
               End If
            Next lngIdx1
         End If
      End If

      Return oQZRet
   End Function

   ''' <summary>
   '''   compute means of QZTrial over the given range of dates.
   ''' </summary>
   ''' <param name="lngSeasonIndex">start and stop indices</param>
   ''' <param name="DurationDays">number of days over which duration is computed.</param>
   ''' <param name="Days">number of days either before (negative) or after (Positive) the
   '''  day to start computations</param>
   ''' <param name="ParmSelection">enuParmSelections one of the following</param>
   ''' <param name="eltSeason">element for the current season</param>
   ''' <remarks></remarks>
   Private Sub DurationCalcSimple(ByRef QZTrial() As QZ, ByRef lngSeasonIndex() As Integer, ByVal DurationDays As Integer,
                                  ByVal Days As Integer, ByVal ParmSelection As enuParmSelections,
                                  ByVal eltSeason As Xml.XmlElement)

      Dim lngTrialIndexBeg As Integer, lngTrialIndexEnd As Integer

      ' number of trial seasons
      Dim lngTrialCnt As Integer = lngSeasonIndex(1) - lngSeasonIndex(0) + Days

      ' allocate the trial record
      ReDim QZTrial(lngTrialCnt - 1)

      ' preset the beginning and the end of the filled part of the array.
      Dim lngOffsetToFirstElt As Integer = 0

      Dim lngOffsetToLastElt As Integer = lngTrialCnt
      Dim eltTrial As Xml.XmlElement

      'fill data array
      For lngIdx As Integer = 0 To lngTrialCnt - 1

         lngTrialIndexBeg = lngSeasonIndex(0) + lngIdx
         lngTrialIndexEnd = lngTrialIndexBeg + (DurationDays - 1)

         'filter on dates not available
         ' trial starts before the beginning of the record and ends after
         ' the beginning of the record.
         If lngTrialIndexBeg < msngQ.GetLowerBound(0) Then
            ' This records how many leading trials started before the record, so the report loop
            ' can skip them.
            lngOffsetToFirstElt = lngIdx + 1
            Continue For
         End If
         'filter on dates not available
         ' trial ends after the end of the record.
         If lngTrialIndexEnd > msngQ.GetUpperBound(0) Then
            ' Every later window would also run past the end of the record, so the fill stops
            ' here. This marks where the filled part ends.
            lngOffsetToLastElt = lngIdx + 1
            Exit For
         End If

         QZTrial(lngIdx) = GetMeans(lngTrialIndexBeg, lngTrialIndexEnd)

         ' The trial is dated by its first day, taken from its OLE Automation day number.
         QZTrial(lngIdx).CalendarDate = Date.FromOADate(lngTrialIndexBeg)

      Next
      ' dump all of the intermediate information if we are debugging.
      If Not IsNothing(meltDump) Then

         ' elt is only ever null when the recordset contains excluded records of some sort
         If Not IsNothing(eltSeason) Then
            ' The loop counter is 1-based, so element lngIdx1-1 is read. Only the span between the
            ' two offsets can hold filled trials.
            For lngIdx1 As Integer = 1 + lngOffsetToFirstElt To lngOffsetToLastElt
               ' skip records we've never filled in.
               If QZTrial(lngIdx1 - 1) Is Nothing Then Continue For

               ' skip dates before the beginning of the record
               If CInt(QZTrial(lngIdx1 - 1).CalendarDate.ToOADate) < lngSeasonIndex(0) Then
                  Continue For
               End If

               eltTrial = CType(eltSeason.InsertBefore(eltSeason.OwnerDocument.CreateElement("trial"),
                                                       eltSeason.FirstChild),
                                System.Xml.XmlElement)
               ' date is currently in OLE format.  recode as YYYYMMDD
               eltTrial.SetAttribute("end", DateTimeHelper.ToString(QZTrial(lngIdx1 - 1).CalendarDate))

               '
               ' leave missing values empty so we can determine full vs. partial years
               '
               If ParmSelection = enuParmSelections.psUseFlow Then
                  'flow parm selected

                  If mblnCheckMissing Then
                     If QZTrial(lngIdx1 - 1).HasMissingDataQ Then
                        eltTrial.InnerText = ""
                     Else
                        eltTrial.InnerText =
                           QZTrial(lngIdx1 - 1).Q.ToString("0.###############", getCulture)
                     End If
                  Else
                     eltTrial.InnerText =
                        QZTrial(lngIdx1 - 1).Q.ToString("0.###############", getCulture)
                  End If
               Else
                  ' stage parm selected
                  If mblnCheckMissing Then
                     If QZTrial(lngIdx1 - 1).HasMissingDataZ Then
                        eltTrial.InnerText = ""
                     Else
                        eltTrial.InnerText =
                           QZTrial(lngIdx1 - 1).Z.ToString("0.###############", getCulture)
                     End If
                  Else
                     eltTrial.InnerText =
                        QZTrial(lngIdx1 - 1).Z.ToString("0.###############", getCulture)
                  End If
               End If
               eltSeason.AppendChild(eltSeason.OwnerDocument.CreateTextNode(Environment.NewLine))
               'line feed and carriage return for a pretty printout
            Next lngIdx1
         End If

      End If

   End Sub

   ''' <summary>
   '''   extract from the data array the first and last trial days that correspond
   '''   to the given threshold.
   ''' </summary>
   ''' <param name="lngSeasonIndex">start and stop indeces</param>
   ''' <param name="Threshold">the threshold decimal of change date</param>
   ''' <param name="Days">number of days defined by duration definition</param>
   ''' <param name="CalcType">enumeration: one of rtFalling|rtRising|rtAbsoluteValue</param>
   ''' <param name="ParmSelection">enumeration: one of psUseFlow|psUseStage</param>
   ''' <returns>one element FirstTrialIndex()</returns>
   ''' <remarks>
   ''' </remarks>
   <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
   Private Function ChangeCalc(ByRef lngSeasonIndex() As Integer, ByVal Threshold As Decimal, ByVal Days As Integer,
                               ByVal CalcType As enuRecCalcTypes, ByVal ParmSelection As enuParmSelections,
                               ByVal StartAtEnd As Boolean, ByRef eltSeason As Xml.XmlElement) As QZ

      Dim oQZRet As QZ = Nothing
      Dim dblDiff As Double
      Dim lngIdx As Integer

      ' set this to some default
      Dim blnTrialMissing As Boolean = False

      Call ModLanguage.CheckSetEFM_RM()
      '  make sure days is more than 1
      If Days < 2 Then

         ' The dump is dropped before raising, so no partial report is kept. Later calls on this
         ' object write no report either.
         If Not IsNothing(meltDump) Then
            meltDump = Nothing
         End If

         Err.Raise(5, ,
                   String.Format("{0}: {1}={2}", ModLanguage.EFM_RM.GetString("01234"),
                                 ModLanguage.EFM_RM.GetString(
                                    "01235"), Days),
                   Nothing, Nothing)

      End If

      '  make sure Threshold is more than 0
      If Threshold < 0 Then

         If Not IsNothing(meltDump) Then
            meltDump = Nothing
         End If

         Err.Raise(5, ,
                   String.Format("{0}: {1}={2}", ModLanguage.EFM_RM.GetString("01235"),
                                 ModLanguage.EFM_RM.GetString(
                                    "01236"), Threshold),
                   Nothing, Nothing)

      End If

      ' days corrected for the fact that the N'th day means N-1 days past
      Dim DaysM1 As Integer = Days - 1

      ' save the index to the first element
      Dim eltBaseSibling As Xml.XmlNode = Nothing
      If Not eltSeason Is Nothing Then eltBaseSibling = eltSeason.FirstChild

      ' Only the backward scan from the season end is supported. A forward scan raises error 5.
      If Not StartAtEnd Then
         If Not IsNothing(meltDump) Then
            meltDump = Nothing
         End If
         Err.Raise(5, ,
                   String.Format("{0}", ModLanguage.EFM_RM.GetString("01237")),
                   Nothing, Nothing)
      Else
         ' start at the maximum index into QZTrial.  Go back in time
         ' until the change is greater than or equal to the critical
         ' value or have run out of dates.
         lngIdx = lngSeasonIndex(1)
         ' this apparently is how USGS deals with 29feb in a
         ' nonleap year (1999 for example).

         If lngIdx > msngQ.GetUpperBound(0) Then lngIdx = msngQ.GetUpperBound(0) + 1

         Do

            ' run out of dates?
            If lngIdx - DaysM1 < msngQ.GetLowerBound(0) Then Exit Do

            If mblnCheckMissing Then
               ' The missing-data check covers everything from the season start to the far end of
               ' the current window. Any gap ends the scan and marks the whole result missing.
               ' Stage is checked only when flow is complete.
               If Not HasMissingData(msngQ, lngSeasonIndex(0), lngIdx + DaysM1) Then
                  If mblnHasStageData Then
                     If HasMissingData(msngZ, lngSeasonIndex(0), lngIdx + DaysM1) Then
                        blnTrialMissing = True
                        Exit Do
                     End If
                  End If
               Else
                  blnTrialMissing = True
                  Exit Do
               End If
            End If

            If ParmSelection = enuParmSelections.psUseFlow Then
               ' -901 is the missing-value marker in the record. The difference is set to -901 so
               ' that the report can write it as empty text.
               If msngQ(lngIdx) = -901 OrElse
                  msngQ(lngIdx + DaysM1) = -901 Then
                  dblDiff = -901
               Else
                  ' The difference is the earlier day minus the later day, so a positive value
                  ' means the series fell across the window. For example, with Days=3, a Q of 12.0
                  ' at lngIdx and 10.5 at lngIdx+2 gives 1.5, which is a fall.
                  dblDiff = msngQ(lngIdx) - msngQ(lngIdx + DaysM1)
               End If
            Else
               If mblnHasStageData Then
                  If msngZ(lngIdx) = -901 OrElse
                     msngZ(lngIdx + DaysM1) = -901 Then
                     dblDiff = -901
                  Else
                     dblDiff = msngZ(lngIdx) - msngZ(lngIdx + DaysM1)
                  End If
               End If
            End If

            If Not IsNothing(meltDump) Then
               ' elt is only ever null when the recordset contains excluded records of some sort
               If Not IsNothing(eltSeason) Then
                  ' dump all of the intermediate information if we are debugging.
                  Dim eltDump As Xml.XmlElement = eltSeason.OwnerDocument.CreateElement("delta")
                  ' Delta elements go before the season's original first child. This keeps them in
                  ' scan order, latest date first, ahead of any content that was there before.
                  eltSeason.InsertBefore(eltDump, eltBaseSibling)
                  eltSeason.InsertBefore(eltSeason.OwnerDocument.CreateTextNode(Environment.NewLine), eltBaseSibling)

                  eltDump.SetAttribute("end", DateTimeHelper.ToString(Date.FromOADate(lngIdx)))
                  If ParmSelection = enuParmSelections.psUseFlow Then
                     'flow parm selected
                     If dblDiff = -901 Then
                        eltDump.InnerText = ""
                     Else
                        eltDump.InnerText = dblDiff.ToString("0.###############", getCulture)
                     End If
                  Else
                     'stage parm selected
                     If mblnHasStageData Then
                        If dblDiff = -901 Then
                           eltDump.InnerText = ""
                        Else
                           eltDump.InnerText = dblDiff.ToString("0.###############", getCulture)
                        End If
                     End If
                  End If
               End If
            End If

            If CalcType = enuRecCalcTypes.rtFalling Then
               ' The difference is rounded to 5 decimals before the test, so binary noise such as
               ' 0.30000000000000004 counts as 0.3. The test is strictly greater, so a difference
               ' exactly equal to the threshold does not stop the scan.
               If Math.Round(dblDiff, 5) > Convert.ToDouble(Threshold) Then
                  Exit Do
               End If
            ElseIf CalcType = enuRecCalcTypes.rtRising Then
               If Math.Round(-dblDiff, 5) > Convert.ToDouble(Threshold) Then
                  Exit Do
               End If
            ElseIf CalcType = enuRecCalcTypes.rtAbsoluteValue Then
               ' smallest increment in msngq is 0.05 in unadjusted research file (full decimal values)
               If Math.Round(Math.Abs(dblDiff), 5) > Convert.ToDouble(Threshold) Then
                  Exit Do
               End If
            Else ' non existent calc types
            End If

            ' The scan moves one day back per pass and ends after it has tested the season's first
            ' day.
            lngIdx = lngIdx - 1
         Loop Until lngIdx = lngSeasonIndex(0) - 1
      End If

      oQZRet = New QZ
      'get last nonmissing date
      lngIdx = lngIdx + 1


      ' If lngIdx is past the season end, no window passed before the first step. The date is
      ' pinned to the last day of the season and Q/Z are reported as 0 below.
      If lngIdx > lngSeasonIndex(1) Then
         oQZRet.CalendarDate = Date.FromOADate(lngSeasonIndex(1))
      Else
         ' An index one day before the season start is moved onto the season's first day, both for
         ' the date here and for the Q/Z values below.
         If (lngIdx = lngSeasonIndex(0) - 1) Then
            oQZRet.CalendarDate = Date.FromOADate(lngIdx + 1)
         Else
            oQZRet.CalendarDate = Date.FromOADate(lngIdx)
         End If
      End If

      ' A missing result keeps its date but carries -901 in Q, and in Z only when stage data
      ' exists.
      If (mblnCheckMissing AndAlso blnTrialMissing = True) Then
         With oQZRet
            .HasMissingDataQ = True
            .Q = -901
            If mblnHasStageData Then
               .HasMissingDataZ = True
               .Z = -901
            End If
         End With
      Else

         If lngIdx > lngSeasonIndex(1) Then
            oQZRet.Q = 0
            If mblnHasStageData Then oQZRet.Z = 0
         ElseIf (lngIdx = lngSeasonIndex(0) - 1) Then
            oQZRet.Q = msngQ(lngIdx + 1)
            If mblnHasStageData Then oQZRet.Z = msngZ(lngIdx + 1)
         Else
            oQZRet.Q = msngQ(lngIdx)
            If mblnHasStageData Then oQZRet.Z = msngZ(lngIdx)
         End If
      End If
      Return oQZRet
   End Function

   ''' <summary>
   '''   extract from the data array the first and last trial days that correspond
   '''   to the given threshold.
   ''' </summary>
   ''' <param name="QZTrial">spooled Q/Z record</param>
   ''' <param name="Threshold">the threshold decimal of change date</param>
   ''' <param name="Days">number of days defined by duration definition</param>
   ''' <param name="CalcType">enumeration: one of rtFalling|rtRising|rtAbsoluteValue|rtTrace</param>
   ''' <param name="ParmSelection">enumeration: one of psUseFlow|psUseStage</param>
   ''' <param name="StartAtEnd"></param>
   ''' <returns>one element FirstTrialIndex()</returns>
   ''' <remarks>
   ''' </remarks>
   <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
   Private Function ChangeCalcSimple(ByRef QZTrial() As QZ, ByVal Threshold As Decimal, ByVal Days As Integer,
                                     ByVal CalcType As enuRecCalcTypes, ByVal ParmSelection As enuParmSelections,
                                     ByVal StartAtEnd As Boolean, ByRef eltSeason As Xml.XmlElement) As QZ

      Dim oQZRet As QZ = Nothing
      Call ModLanguage.CheckSetEFM_RM()
      Dim dblDiff As Double
      Dim lngPickIndex As Integer

      ' set this to some default
      Dim blnTrialMissing As Boolean = False

      '  make sure days is more than 0
      If Days < 1 Then
         If Not IsNothing(meltDump) Then
            meltDump = Nothing
         End If
         Err.Raise(5, ,
                   String.Format("{0}: {1}={2}", ModLanguage.EFM_RM.GetString("01234"),
                                 ModLanguage.EFM_RM.GetString(
                                    "01235"), Days),
                   Nothing, Nothing)

      End If

      '  make sure Threshold is more than 0
      If Threshold < 0 Then
         If Not IsNothing(meltDump) Then
            meltDump = Nothing
         End If

         Err.Raise(5, ,
                   String.Format("{0}: {1}={2}", ModLanguage.EFM_RM.GetString("01234"),
                                 ModLanguage.EFM_RM.GetString(
                                    "01236"), Threshold),
                   Nothing, Nothing)

      End If

      If Not StartAtEnd Then
         If Not IsNothing(meltDump) Then
            meltDump = Nothing
         End If
         Err.Raise(5, ,
                   ModLanguage.EFM_RM.GetString("01237"),
                   Nothing, Nothing)

      End If
      ' days corrected for the fact that the N'th day means N-1 days past
      Dim DaysM1 As Integer = Days - 1

      ' save the index to the first element
      Dim eltBaseSibling As Xml.XmlNode = Nothing
      If Not eltSeason Is Nothing Then eltBaseSibling = eltSeason.FirstChild

      'track Null Q/Z values
      If mblnCheckMissing Then

         ' Any empty trial, or any trial holding a missing value for the selected parameter, marks
         ' the whole result missing. In that case the threshold scan is skipped.
         For lngPickIndex = QZTrial.GetUpperBound(0) To 0 Step -1
            ' missing data
            If QZTrial(lngPickIndex) Is Nothing Then
               blnTrialMissing = True
            Else
               If ParmSelection = enuParmSelections.psUseFlow Then
                  If IsMissingDataNumeric(QZTrial(lngPickIndex).Q) Then
                     blnTrialMissing = True
                  End If
               Else

                  If mblnHasStageData Then
                     If IsMissingDataNumeric(QZTrial(lngPickIndex).Z) Then
                        blnTrialMissing = True
                     End If
                  End If
               End If
            End If

         Next lngPickIndex
      End If ' mblnCheckMissing

      ' theory: start at the end of the array.  Presumably since all
      ' one wants is the range of values between qmax and qmin.  Go
      ' one element at a time from back to front until the current
      ' value over the value lngIdx - Days is greater than or equal to
      ' the critical value.  Pick out the index that is at the center
      ' of this trial.

      ' prepopulate
      If blnTrialMissing Then
         ' The trial at the start of the last full window supplies the date. Its values are
         ' replaced by the -901 marker.
         oQZRet = QZTrial(QZTrial.GetUpperBound(0) - DaysM1).Clone
         If ParmSelection = enuParmSelections.psUseFlow Then
            oQZRet.Q = -901
            oQZRet.HasMissingDataQ = blnTrialMissing
            If mblnHasStageData Then oQZRet.Z = -901 ' set to -901 if msngZ missing data
         Else
            If mblnHasStageData Then
               oQZRet.Q = -901
               oQZRet.HasMissingDataQ = blnTrialMissing
               oQZRet.Z = -901
               oQZRet.HasMissingDataZ = blnTrialMissing
            End If
         End If

      Else
         ' The scan runs backward from the last start index that still has a full window of Days
         ' trials after it.
         For lngPickIndex = QZTrial.GetUpperBound(0) - DaysM1 To 0 Step -1

            If ParmSelection = enuParmSelections.psUseFlow Then
               dblDiff = QZTrial(lngPickIndex).Q - QZTrial(lngPickIndex + DaysM1).Q
            Else
               If mblnHasStageData Then
                  dblDiff = QZTrial(lngPickIndex).Z - QZTrial(lngPickIndex + DaysM1).Z
               End If
            End If

            If Not IsNothing(meltDump) Then
               ' elt is only ever null when the recordset contains excluded records of some sort
               If Not IsNothing(eltSeason) Then
                  ' dump all of the intermediate information if we are debugging.
                  Dim eltDump As Xml.XmlElement = eltSeason.OwnerDocument.CreateElement("delta")
                  eltSeason.InsertBefore(eltDump, eltBaseSibling)
                  eltSeason.InsertBefore(eltSeason.OwnerDocument.CreateTextNode(Environment.NewLine), eltBaseSibling)

                  eltDump.SetAttribute("end", DateTimeHelper.ToString(QZTrial(lngPickIndex).CalendarDate))
                  If ParmSelection = enuParmSelections.psUseFlow Then
                     'flow parm selected
                     eltDump.InnerText = dblDiff.ToString("0.###############", getCulture)
                  Else
                     'stage parm selected
                     If mblnHasStageData Then
                        eltDump.InnerText = dblDiff.ToString("0.###############", getCulture)
                     End If
                  End If
               End If
            End If

            If CalcType = enuRecCalcTypes.rtFalling Then
               If Math.Round(dblDiff, 5) > Convert.ToDouble(Threshold) Then
                  Exit For
               End If
            ElseIf CalcType = enuRecCalcTypes.rtRising Then
               If Math.Round(-1 * dblDiff, 5) > Convert.ToDouble(Threshold) Then
                  Exit For
               End If
            ElseIf CalcType = enuRecCalcTypes.rtAbsoluteValue Then
               If Math.Round(Math.Abs(dblDiff), 5) > Convert.ToDouble(Threshold) Then
                  Exit For
               End If
            Else ' enuRecCalcTypes.rtTrace

               ' rtTrace stops at the first window whose change lies within the tolerance of the
               ' threshold, in either direction. The tolerance is 0.1 for flow and 0.01 for stage.
               If ParmSelection = enuParmSelections.psUseFlow Then
                  ' smallest increment in msngq is 0.05 in unadjusted research file (full decimal values)
                  If Math.Abs(dblDiff - Convert.ToDouble(Threshold)) < 0.1 Then Exit For
               Else
                  If mblnHasStageData Then
                     ' stage takes a finer tolerance for ad-hoc change calculation
                     If Math.Abs(dblDiff - Convert.ToDouble(Threshold)) < 0.01 Then Exit For
                  End If
               End If
            End If
         Next lngPickIndex

         ' If the very first window tested already passed the threshold, the result is that trial
         ' with Q/Z set to 0. Otherwise the result is the trial after the stopping window. For
         ' example, stopping at index 10 returns trial 11. A scan that found nothing ends at -1
         ' and returns trial 0.
         If DaysM1 = 1 Then
            If lngPickIndex = QZTrial.GetUpperBound(0) - DaysM1 Then
               oQZRet = QZTrial(lngPickIndex).Clone
               oQZRet.Q = 0
               If mblnHasStageData Then oQZRet.Z = 0
            Else
               oQZRet = QZTrial(lngPickIndex + 1).Clone
            End If
         Else

            If lngPickIndex = QZTrial.GetUpperBound(0) - DaysM1 Then
               oQZRet = QZTrial(lngPickIndex).Clone
               oQZRet.Q = 0
               If mblnHasStageData Then oQZRet.Z = 0
            Else
               oQZRet = QZTrial(lngPickIndex + 1).Clone
            End If
         End If
      End If

      Return oQZRet
   End Function

   ''' <summary>
   '''   supply the water year for the given QZ
   ''' </summary>
   ''' <param name="oQZin">QZ object for which the water year is computed</param>
   ''' <returns>the index of the water year for a given QZ instance.</returns>
   ''' <remarks>
   ''' Because the definition of a water year differs from the calendar
   ''' year, it is necessary to check where the QZ fits into the natural
   ''' year.
   ''' </remarks>
   Private Function GetWYFromQZ(ByRef oQZin As QZ) As Integer

      ' Any failure is replaced by a new exception with a localized message, and the original
      ' exception is not kept.
      Try

         Call ModLanguage.CheckSetEFM_RM()

         ' verify the bounds of the water year
         Dim lngSeasonIndex(1) As Integer

         ' The season start and end are resolved for the year stored on the QZ.
         lngSeasonIndex(0) = CInt(mSeasonBounds(0).AsCalendarDate(oQZin.WY).ToOADate)
         lngSeasonIndex(1) = CInt(mSeasonBounds(1).AsCalendarDate(oQZin.WY).ToOADate)

         ' The QZ date is converted to the same OLE day number scale so it can be compared with
         ' the season bounds.
         Dim lngTestDayNum As Integer = CInt(oQZin.CalendarDate.ToOADate)

         ' Some season boundaries cross the calendar year defined at
         ' January 1 of the calendar year.
         If lngSeasonIndex(0) > lngTestDayNum Then

            ' season includes the winter at the end of the
            ' calendar year

            Return oQZin.WY - 1

         Else

            ' in the case of many natural seasons, the
            ' water year is identical to the calendar year
            Return oQZin.WY

         End If
      Catch ex As Exception

         ' rethrow the exception, it is interpreted in the calling code
         Throw New Exception(String.Format("{0}", ModLanguage.EFM_RM.GetString("01232")))
      End Try

   End Function

End Class
