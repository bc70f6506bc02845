' Summarises two daily series, Q and an optional Z, season by season across a range of water
' years, and can record the working in an XML dump element. The arrays msngQ and msngZ are indexed
' by OLE Automation day numbers. Each query walks the water years from mlngWaterYearBounds(0) to
' mlngWaterYearBounds(1) and turns the two season bounds into day indices for that year. A season
' is calculated only when its whole window lies inside the data; a year whose window runs off the
' data, without starting after it, goes into mdictMissingWY. QueryPlain returns one peak per
' season or one overall mean, QueryPlainDays returns the daily values, and
' QueryByDurationAndChange passes each season through DurationCalcSimple and then
' ChangeCalcSimple. When meltDump is set, each season gets a season element whose first child is
' its summary, and QueryPlain and QueryByDurationAndChange add a missingwy attribute and an annual
' block.
Option Explicit On
Option Strict On

Imports H5Assist

Partial Public Class QZData
  Implements ICloneable

  ''' <summary>
  ''' With FindPeak set, returns one extremum per calculated season in water-year order; otherwise
  ''' returns a one-element array holding the mean over all calculated days. Skipped seasons take no
  ''' slot, so a peak's index is not a water-year offset.
  ''' </summary>
  Public Function QueryPlain(ByVal FindPeak As Boolean) As QZ()
    Dim lngWY As Integer
    Dim lngWY2 As Integer
    Dim lngSeasonIndex(1) As Integer
    Dim myQZs() As QZ
    Dim newQZ As QZ
    Dim curQCount As Integer
    Dim curZCount As Integer
    Dim lngWindowLength As Integer
    Dim eltSeason As System.Xml.XmlElement
    Dim eltValue As System.Xml.XmlElement
    Dim eltValue2 As System.Xml.XmlElement
    Dim eltAnnual As System.Xml.XmlElement
    Dim lngFN As Integer

    'size myQZs
    ReDim myQZs(mlngWaterYearBounds(1) - mlngWaterYearBounds(0))
    ' Plain queries select no parameter; the missing-year checks below read this, recording a year
    ' for missing Q when the selection is not stage and for missing Z only when it is.
    mParmSelection = enuParmSelections.psUseNone

    ' The running sums exist only in mean mode; in peak mode newQZ stays Nothing, and the
    ' accumulation code below runs only in the mean branches.
    If FindPeak = False Then
      newQZ = New QZ()
      newQZ.StageMeaningful = Me.mblnHasStageData
      newQZ.Q = 0.0
      If Me.mblnHasStageData = True Then
        newQZ.Z = 0.0
      End If
      ' These count days, not seasons, so they are the divisors of the day-weighted means.
      curQCount = 0
      curZCount = 0
    End If

    ' lngFN is one more than the number of seasons stored, so the next season goes in slot lngFN -
    ' 1.
    lngFN = 1

    eltSeason = Nothing
    eltValue = Nothing
    eltValue2 = Nothing
    eltAnnual = Nothing

    'OK initialized page, shift into the looping engine, year by year
    For lngWY = 1 To myQZs.GetUpperBound(0) + 1

      ' Example: with water-year bounds 1990 and 1992 the array starts with three slots, and lngWY
      ' 1, 2, 3 maps to 1990, 1991, 1992.
      lngWY2 = mlngWaterYearBounds(0) + (lngWY - 1)

      'set the seasonindex for this year
      For intIndex As Integer = 0 To 1
          ' Season bounds become whole day numbers for this year; the data arrays use the same
          ' numbers as indices, so they are compared with the array bounds directly.
          lngSeasonIndex(intIndex) = CInt(Me.mSeasonBounds(intIndex).AsCalendarDate(lngWY2).ToOADate)
      Next

      'Ck whether the season lies within the data
      If lngSeasonIndex(0) >= Me.msngQ.GetLowerBound(0) AndAlso _
          lngSeasonIndex(1) <= Me.msngQ.GetUpperBound(0) Then

        ' The normal case is a season whose end comes after its start; the one-day case follows in
        ' the ElseIf.
        If lngSeasonIndex(1) > lngSeasonIndex(0) Then
          'season is more than one day long - normal case
          ReDim Preserve myQZs(lngFN - 1)

          ' QPSeasonDump creates the season element and hands it back through eltSeason, so it
          ' must run before the summary is inserted below.
          If Not IsNothing(meltDump) Then
            QPSeasonDump(lngSeasonIndex, lngWY2, eltSeason)
          End If

          'set the length of the season
          lngWindowLength = lngSeasonIndex(1) - lngSeasonIndex(0) + 1

            ' The window is inclusive, so days 40000 to 40029 give 30 days. In peak mode only the
            ' extremum is stored; the sums and the missing-year tracking run in mean mode only.
            If FindPeak = True Then
                myQZs(lngFN - 1) = Me.GetExtremum(lngSeasonIndex(0), lngSeasonIndex(1), True)
                myQZs(lngFN - 1).StageMeaningful = Me.mblnHasStageData

            Else 'findpeak
                myQZs(lngFN - 1) = Me.GetMeans(lngSeasonIndex(0), lngSeasonIndex(1))
                myQZs(lngFN - 1).StageMeaningful = Me.mblnHasStageData

          ' With missing-data checking on, a season whose Q is flagged missing adds nothing to the
          ' sum or the day count, and its water year is recorded instead.
          If Me.mblnCheckMissing = True Then
            If myQZs(lngFN - 1).HasMissingDataQ = False Then
              ' The season mean times its length restores the season total, so the final division
              ' gives the mean over all days. Example: mean 10 over 30 days and mean 20 over 10
              ' days give (300 + 200) / 40 = 12.5, not 15.
              newQZ.Q += myQZs(lngFN - 1).Q * lngWindowLength
              curQCount = curQCount + lngWindowLength
            Else
              'track missing water year info
              If Me.mdictMissingWY.Contains(lngWY2) = False Then
                If Me.mParmSelection <> enuParmSelections.psUseStage Then
                  Me.mdictMissingWY.Add(lngWY2, Nothing)
                End If
              End If
            End If
          Else
            ' Without checking, every season counts, whatever its missing flags say.
            newQZ.Q += myQZs(lngFN - 1).Q * lngWindowLength
            curQCount = curQCount + lngWindowLength
          End If

          ' Stage is summed the same way, but only with stage data; otherwise newQZ.Z is never set
          ' or divided.
          If Me.mblnHasStageData = True Then
            If Me.mblnCheckMissing = True Then
              If myQZs(lngFN - 1).HasMissingDataZ = False Then
                newQZ.Z += myQZs(lngFN - 1).Z * lngWindowLength
                curZCount = curZCount + lngWindowLength
              Else
                'track missing water year info
                If Me.mdictMissingWY.Contains(lngWY2) = False Then
                  ' Contains is tested first because the Q branch above may already have recorded
                  ' this year.
                  If Me.mParmSelection = enuParmSelections.psUseStage Then
                    Me.mdictMissingWY.Add(lngWY2, Nothing)
                  End If
                End If
              End If
            Else
              newQZ.Z += myQZs(lngFN - 1).Z * lngWindowLength
              curZCount = curZCount + lngWindowLength
            End If
          End If
        End If

          If Not IsNothing(meltDump) Then
                If eltSeason Is Nothing = False Then
                    If FindPeak Then
                        eltValue = myQZs(lngFN - 1).AsXML2("peak", False)
                        ' The season element already carries the water year, so any wy attribute
                        ' on the peak is dropped.
                        eltValue.RemoveAttribute("wy")
                    Else
                        eltValue = myQZs(lngFN - 1).AsXML2("average", False)
                    End If
                    ' ImportNode copies the summary into the dump's document, and inserting it
                    ' before the first child puts it ahead of the daily values.
                    eltSeason.InsertBefore(Me.meltDump.OwnerDocument.ImportNode(eltValue, True), eltSeason.FirstChild)
                End If
            End If

        ElseIf Me.mblnOneDaySeason = True AndAlso lngSeasonIndex(1) = lngSeasonIndex(0) Then
            'range is one day long, mblnOneDaySeason is TRUE

          ReDim Preserve myQZs(lngFN - 1)

          ' Reached only when mblnOneDaySeason is set and the season starts and ends on the same
          ' day; the window length is then 1.
          If Not IsNothing(meltDump) Then
            QPSeasonDump(lngSeasonIndex, lngWY2, eltSeason)
          End If

          'set the length of the season
          lngWindowLength = lngSeasonIndex(1) - lngSeasonIndex(0) + 1

          If FindPeak = True Then
            myQZs(lngFN - 1) = Me.GetExtremum(lngSeasonIndex(0), lngSeasonIndex(1), True)
            myQZs(lngFN - 1).StageMeaningful = Me.mblnHasStageData

          Else
            'find ave
            myQZs(lngFN - 1) = Me.GetMeans(lngSeasonIndex(0), lngSeasonIndex(1))
            myQZs(lngFN - 1).StageMeaningful = Me.mblnHasStageData

            If Me.mblnCheckMissing = True Then
              If myQZs(lngFN - 1).HasMissingDataQ = False Then
                ' With a one-day window, adding Q alone equals weighting it by lngWindowLength.
                newQZ.Q += myQZs(lngFN - 1).Q
                curQCount = curQCount + lngWindowLength
              Else
                'track missing water year info
                If Me.mParmSelection <> enuParmSelections.psUseStage Then
                  Me.mdictMissingWY.Add(lngWY2, Nothing)
                End If
              End If
            Else
              newQZ.Q += myQZs(lngFN - 1).Q
              curQCount = curQCount + lngWindowLength
            End If

            If Me.mblnHasStageData = True Then
              If Me.mblnCheckMissing = True Then
                If myQZs(lngFN - 1).HasMissingDataZ = False Then
                  newQZ.Z += myQZs(lngFN - 1).Z
                  curZCount = curZCount + lngWindowLength
                Else
                  'track missing water year info
                  If Me.mdictMissingWY.Contains(lngWY2) = False Then
                    If Me.mParmSelection = enuParmSelections.psUseStage Then
                      Me.mdictMissingWY.Add(lngWY2, Nothing)
                    End If
                  End If
                End If
              Else
                newQZ.Z += myQZs(lngFN - 1).Z
                curZCount = curZCount + lngWindowLength
              End If
            End If
          End If

          If Not IsNothing(meltDump) Then
                If eltSeason Is Nothing = False Then
                    If FindPeak Then
                        eltValue = myQZs(lngFN - 1).AsXML2("peak", False)
                        eltValue.RemoveAttribute("wy")
                    Else
                        eltValue = myQZs(lngFN - 1).AsXML2("average", False)
                    End If
                    eltSeason.InsertBefore(Me.meltDump.OwnerDocument.ImportNode(eltValue, True), eltSeason.FirstChild)
                End If
            End If
        Else
          ' A season whose end is not after its start, with one-day seasons off, is not calculated
          ' and takes no slot.
          Continue For
        End If

        ' Only calculated seasons reach this point, because skipped ones continue the loop; the
        ' next season takes the next slot.
        lngFN = lngFN + 1

      ElseIf lngSeasonIndex(0) <= Me.msngQ.GetUpperBound(0) Then
        ' The window runs off the data, but the season does not start after the last data day, so
        ' the year is recorded as missing. A season starting after the data ends is passed over
        ' without being recorded.
        Me.mdictMissingWY.Add(lngWY2, Nothing)
      End If

    Next

    ' With no season calculated, the peaks are one empty entry, which the caller reports as no
    ' result.
    If lngFN = 1 Then ReDim myQZs(0)

    ' Mean mode divides the day-weighted sums by their day counts.
    If FindPeak = False Then
      newQZ.Q /= curQCount
      If Me.mblnHasStageData = True Then
        newQZ.Z /= curZCount
      End If
      ' The per-season means are discarded, and the caller gets the single overall mean.
      ReDim myQZs(0)
      myQZs(0) = newQZ
      newQZ = Nothing
    End If

    If Not IsNothing(meltDump) Then

      'record any missing wys
      If Me.mdictMissingWY.Count > 0 Then
        ' The recorded years go on the dump root as the missingwy attribute, built by
        ' GetAllMissingWY.
        meltDump.SetAttribute("missingwy", Me.GetAllMissingWY())
      End If

      ' The annual block follows all season blocks, with one value per calculated peak, or the
      ' single mean.
      eltAnnual = CType(meltDump.AppendChild(Me.meltDump.OwnerDocument.CreateElement("annual")), System.Xml.XmlElement)

      ' Peak mode lists lngFN - 1 values, none when nothing was calculated; mean mode lists one
      ' value, labelled with the first water year.
      For lngWY = 1 To If(FindPeak, lngFN - 1, 1)

        ' The array holds calculated seasons only, so a peak takes the water year of its date.
        lngWY2 = If(FindPeak, GetWYFromQZ(myQZs(lngWY - 1)), lngWY + mlngWaterYearBounds(0) - 1)

        eltValue = CType(eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateElement("value")), System.Xml.XmlElement)
        ' Each annual value is dated the day after the season end in its water year.
        eltValue.SetAttribute("date", Helpers.Utils.DateTimeHelper.ToString(Me.mSeasonBounds(1).AsCalendarDate(lngWY2).AddDays(1)))
        eltValue.SetAttribute("wy", CStr(lngWY2))

        If Me.mblnCheckMissing = True Then
          ' A value flagged missing is written as empty text, not as a number.
          If myQZs(lngWY - 1).HasMissingDataQ = True Then
            eltValue.InnerText = ""
          Else
            ' The format prints up to 15 decimals and drops trailing zeros, using the culture from
            ' getCulture.
            eltValue.InnerText = myQZs(lngWY - 1).Q.ToString("0.###############", getCulture)
          End If
        Else
          eltValue.InnerText = myQZs(lngWY - 1).Q.ToString("0.###############", getCulture)
        End If

        If Me.mblnHasStageData = True Then

          ' value2 carries the stage result with the same date and year as its value.
          eltValue2 = CType(eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateElement("value2")), System.Xml.XmlElement)
          eltValue2.SetAttribute("date", Helpers.Utils.DateTimeHelper.ToString(Me.mSeasonBounds(1).AsCalendarDate(lngWY2).AddDays(1)))
          eltValue2.SetAttribute("wy", CStr(lngWY2))

          If Me.mblnCheckMissing = True Then
            If myQZs(lngWY - 1).HasMissingDataZ = True Then
              eltValue2.InnerText = ""
            Else
              eltValue2.InnerText = myQZs(lngWY - 1).Z.ToString("0.###############", getCulture)
            End If
          Else
            eltValue2.InnerText = myQZs(lngWY - 1).Z.ToString("0.###############", getCulture)
          End If
        End If

        ' A newline text node after each entry puts one entry per line in the serialised dump.
        eltAnnual.AppendChild(Me.meltDump.OwnerDocument.CreateTextNode(System.Environment.NewLine))
      Next
    End If

    Return myQZs

  End Function

  ''' <summary>
  ''' Appends a season element for water year lngWY to meltDump and returns it through eltSeason.
  ''' Then writes one value per day of the inclusive window, plus a value2 when stage data exist.
  ''' Days holding -901 are written as empty text, and callers later insert the season summary ahead
  ''' of these.
  ''' </summary>
  Private Sub QPSeasonDump(ByRef lngSeasonIndex() As Integer, ByVal lngWY As Integer, ByRef eltSeason As System.Xml.XmlElement)

    eltSeason = CType(meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("season")), System.Xml.XmlElement)
    eltSeason.SetAttribute("wy", CStr(lngWY))

    Dim eltValue As System.Xml.XmlElement
    Dim eltValue2 As System.Xml.XmlElement

    For lngI As Integer = lngSeasonIndex(0) To lngSeasonIndex(1)

      eltValue = CType(eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value")), System.Xml.XmlElement)
      ' The date comes straight from the index, since indices are OLE Automation day numbers.
      eltValue.SetAttribute("date", Helpers.Utils.DateTimeHelper.ToString(System.DateTime.FromOADate(lngI)))
      If Me.msngQ(lngI) = -901 Then
        eltValue.InnerText = ""
      Else
        eltValue.InnerText = Me.msngQ(lngI).ToString("0.###############", getCulture)
      End If

      If Me.mblnHasStageData = True Then
        eltValue2 = CType(eltSeason.AppendChild(eltSeason.OwnerDocument.CreateElement("value2")), System.Xml.XmlElement)
        eltValue2.SetAttribute("date", Helpers.Utils.DateTimeHelper.ToString(System.DateTime.FromOADate(lngI)))
        If Me.msngZ(lngI) = -901 Then
          eltValue2.InnerText = ""
        Else
          eltValue2.InnerText = Me.msngZ(lngI).ToString("0.###############", getCulture)
        End If
      End If

      eltSeason.AppendChild(eltSeason.OwnerDocument.CreateTextNode(System.Environment.NewLine))
    Next

  End Sub

  ''' <summary>
  ''' Returns the daily Q and Z values of every calculated season, joined in water-year order and
  ''' each dated from its day index; FindPeak only decides whether the dump shows a peak or a mean.
  ''' Unlike QueryPlain, a one-day season is copied even with mblnOneDaySeason off.
  ''' </summary>
  Public Function QueryPlainDays(ByVal FindPeak As Boolean) As QZ()

    Dim lngWY As Integer
    Dim lngSeasonIndex(1) As Integer
    Dim newQZ As QZ
    Dim lngSeasonLength As Integer
    Dim myQZs() As QZ
    Dim lngFN As Integer
    Dim eltSeason As System.Xml.XmlElement
    Dim eltValue As System.Xml.XmlElement

    mParmSelection = QZData.enuParmSelections.psUseNone

    ' The first size spans from the season start in the first water year to the season end in the
    ' last. The first ReDim Preserve replaces it, so it survives only when no season is copied,
    ' leaving that many Nothing entries.
    lngSeasonIndex(0) = CInt(Me.mSeasonBounds(0).AsCalendarDate(mlngWaterYearBounds(0)).ToOADate)
    lngSeasonIndex(1) = CInt(Me.mSeasonBounds(1).AsCalendarDate(mlngWaterYearBounds(1)).ToOADate)
    ReDim myQZs(lngSeasonIndex(1) - lngSeasonIndex(0))

    ' Here lngFN counts days stored so far and is zero-based, so it is also the index of the next
    ' season's first day.
    lngFN = 0

    eltSeason = Nothing
    eltValue = Nothing

    Dim lngWY2 As Integer

    For lngWY = 1 To mlngWaterYearBounds(1) - mlngWaterYearBounds(0) + 1

      'modify to handle either partial or full water years
      'may have a season that starts in wy 1958 and ends in 1960
      lngWY2 = mlngWaterYearBounds(0) + (lngWY - 1)

      'set the seasonindex for this year
      For intIndex As Integer = 0 To 1
          lngSeasonIndex(intIndex) = CInt(Me.mSeasonBounds(intIndex).AsCalendarDate(lngWY2).ToOADate)
      Next

      If lngSeasonIndex(0) >= Me.msngQ.GetLowerBound(0) AndAlso _
          lngSeasonIndex(1) <= Me.msngQ.GetUpperBound(0) Then

        'Even though this is the seasonal function, need to cover the case of a
        'one-day season for season covering parts of two water years.

        lngSeasonLength = lngSeasonIndex(1) - lngSeasonIndex(0) + 1

          If mblnOneDaySeason = True AndAlso lngSeasonIndex(1) = lngSeasonIndex(0) Then
              ' The array is regrown to hold exactly the stored days plus this season. Example:
              ' three 30-day seasons move lngFN from 0 to 30, 60 and 90, ending with 90 entries.
              ReDim Preserve myQZs(lngFN + lngSeasonLength - 1)

              If Not IsNothing(meltDump) Then
                  QPSeasonDump(lngSeasonIndex, lngWY2, eltSeason)
              End If

              For lngI As Integer = 1 To lngSeasonLength

                  newQZ = New QZ
                  newQZ.StageMeaningful = Me.mblnHasStageData
                  ' Day lngI of the season sits at lngSeasonIndex(0) + lngI - 1 in the data and at
                  ' lngFN + lngI - 1 in the result.
                  newQZ.Q = Me.msngQ(lngSeasonIndex(0) + lngI - 1)

                  If Me.mblnHasStageData = True Then
                      newQZ.Z = Me.msngZ(lngSeasonIndex(0) + lngI - 1)
                  End If

                  newQZ.CalendarDate = System.DateTime.FromOADate(lngSeasonIndex(0) + lngI - 1)

                  myQZs(lngFN + lngI - 1) = newQZ
                  newQZ = Nothing

              Next

              If Not IsNothing(meltDump) Then
                  If Not IsNothing(eltSeason) Then
                      ' The season's one day, just copied, is both its peak and its mean.
                      If FindPeak = True Then
                          eltValue = myQZs(lngFN).AsXML2("peak", False)
                          eltValue.RemoveAttribute("wy")
                      Else
                          eltValue = myQZs(lngFN).AsXML2("average", False)
                      End If
                      eltSeason.InsertBefore(meltDump.OwnerDocument.ImportNode(eltValue, True), eltSeason.FirstChild)
                  End If
              End If

              lngFN = lngFN + lngSeasonLength

          ElseIf lngSeasonIndex(1) > lngSeasonIndex(0) - 1 Then

              ' Any season whose end is not before its start reaches this branch, including a
              ' one-day season when mblnOneDaySeason is off.
              ReDim Preserve myQZs(lngFN + lngSeasonLength - 1)

              If Not IsNothing(meltDump) Then
                  QPSeasonDump(lngSeasonIndex, lngWY2, eltSeason)
              End If

          For lngI As Integer = 1 To lngSeasonLength

            newQZ = New QZ
            newQZ.StageMeaningful = Me.mblnHasStageData
            newQZ.Q = Me.msngQ(lngSeasonIndex(0) + lngI - 1)

            If Me.mblnHasStageData = True Then
              newQZ.Z = Me.msngZ(lngSeasonIndex(0) + lngI - 1)
            End If

            newQZ.CalendarDate = System.DateTime.FromOADate(lngSeasonIndex(0) + lngI - 1)

            myQZs(lngFN + lngI - 1) = newQZ
            newQZ = Nothing

          Next

              ' The season's peak or mean is for the dump alone; the daily values stay as copied.
              If FindPeak = True Then
                  newQZ = Me.GetExtremum(lngSeasonIndex(0), lngSeasonIndex(1), True)
              Else
                  'find ave
                  newQZ = Me.GetMeans(lngSeasonIndex(0), lngSeasonIndex(1))
              End If

              If Not IsNothing(meltDump) Then
                  If eltSeason Is Nothing = False Then
                      If FindPeak = True Then
                          eltValue = newQZ.AsXML2("peak", False)
                          eltValue.RemoveAttribute("wy")
                      Else
                          eltValue = newQZ.AsXML2("average", False)
                      End If
                      eltSeason.InsertBefore(meltDump.OwnerDocument.ImportNode(eltValue, True), eltSeason.FirstChild)
                  End If
              End If

              ' Seasons that end before they start match neither branch and take no space.
              lngFN = lngFN + lngSeasonLength

          End If

      ElseIf lngSeasonIndex(0) <= Me.msngQ.GetUpperBound(0) Then
        ' As in QueryPlain, a window off the data is recorded only if the season starts no later
        ' than the last data day.
        Me.mdictMissingWY.Add(lngWY2, Nothing)
      End If

    Next

    Return myQZs

  End Function

  ''' <summary>
  ''' Runs a duration pass and then a change pass over each season and returns one result per
  ''' calculated season, in water-year order. ParmSelection picks which parameter is written first
  ''' in the dump. Any runtime error is caught by the handler at the end.
  ''' </summary>
  Public Function QueryByDurationAndChange(ByVal DurationDays As Integer, _
                                           ByVal Threshold As Double, _
                                           ByVal Days As Integer, _
                                           ByVal CalcType As EFMEngine.QZData.enuRecCalcTypes, _
                                           ByVal ParmSelection As EFMEngine.QZData.enuParmSelections) As QZ()

      On Error GoTo wayBadError

    Dim lngWY As Integer
    Dim lngSeasonIndex(1) As Integer
    Dim mycalcResults() As QZ = New QZ() {}
    Dim myQZs() As QZ = New QZ() {}

    ' Called first, before EFM_RM is read anywhere below, including in the error handler.
    ModLanguage.CheckSetEFM_RM()

    mParmSelection = ParmSelection

    ' A duration of zero is treated as one, so the forward margin DurationDays - 1 in the bounds
    ' test is never negative.
    If DurationDays = 0 Then
      DurationDays = 1
    End If

    'size the flow by year vectors
    ReDim myQZs(mlngWaterYearBounds(1) - mlngWaterYearBounds(0))

    Dim eltOptions As System.Xml.XmlElement
    Dim lngWY2 As Integer
    Dim eltValue As System.Xml.XmlElement

    If Not IsNothing(meltDump) Then
      ' The options element records the calculation type as its numeric value and the parameter
      ' used; without stage data the parameter is always Q, whatever ParmSelection says.
      eltOptions = CType(meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("options")), System.Xml.XmlElement)
      eltOptions.SetAttribute("calctype", CStr(CalcType))

      If Me.mblnHasStageData = True Then
        eltOptions.SetAttribute("parmselection", CStr(IIf(ParmSelection = QZData.enuParmSelections.psUseFlow, "Q", "Z")))
      Else
        eltOptions.SetAttribute("parmselection", "Q")
      End If

      meltDump.AppendChild(meltDump.OwnerDocument.CreateTextNode(System.Environment.NewLine))
    End If

    Dim lngFN As Integer
    ' lngFN is one more than the number of results stored.
    lngFN = 1

    Dim eltResults As System.Xml.XmlElement
    Dim eltSeason As System.Xml.XmlElement = Nothing
    Dim eltVal As System.Xml.XmlElement
    Dim eltS As System.Xml.XmlElement

    eltVal = Nothing
    eltS = Nothing

    eltResults = Nothing

    For lngWY = 0 To myQZs.GetUpperBound(0)

      lngWY2 = mlngWaterYearBounds(0) + lngWY

      For intIndex As Integer = 0 To 1
          ' The bounds test below widens the window by Days - 1 before the start and by Days - 1 +
          ' DurationDays - 1 after the end. Example: Days 7, DurationDays 3 and a season on days
          ' 40000 to 40029 need data from 39994 to 40037.
          lngSeasonIndex(intIndex) = CInt(Me.mSeasonBounds(intIndex).AsCalendarDate(lngWY2).ToOADate)
      Next

      'Finally, one of the problems is that you sometimes will have overlap of
      'lngInDX1 and lngIdxEnd-Days+DurationDays but in other years, they won't overlap.
      'An example would be with an ROD season of April 1 to June 15 where they will not
      'overlap sometimes in some years due to low flow duration periods in May and June.

      If lngSeasonIndex(0) - Days + 1 >= Me.msngQ.GetLowerBound(0) AndAlso
         lngSeasonIndex(1) + Days - 1 + DurationDays - 1 <= Me.msngQ.GetUpperBound(0) Then

        ' The season cases match QueryPlain: a normal season, a one-day season when allowed, and
        ' otherwise no calculation.
        If lngSeasonIndex(1) > lngSeasonIndex(0) Then

          ReDim Preserve myQZs(lngFN - 1)

          If Not IsNothing(meltDump) Then
                ' QDCSeasonDump must run first because it creates eltSeason, which is passed to
                ' both calculations and holds the result block below.
                QDCSeasonDump(lngSeasonIndex, lngWY2, Days, DurationDays, ParmSelection, eltSeason)
          End If

              ' mycalcResults goes to DurationCalcSimple and then to ChangeCalcSimple, which
              ' returns the one result stored for this season; Threshold is converted to Decimal
              ' for it.
              DurationCalcSimple(mycalcResults, lngSeasonIndex, DurationDays, Days, ParmSelection, eltSeason)

              myQZs(lngFN - 1) = ChangeCalcSimple(mycalcResults, CDec(Threshold), Days, CalcType, ParmSelection, True, eltSeason)

              myQZs(lngFN - 1).StageMeaningful = Me.mblnHasStageData

        ElseIf Me.mblnOneDaySeason = True AndAlso lngSeasonIndex(1) = lngSeasonIndex(0) Then

            ReDim Preserve myQZs(lngFN - 1)

            If Not IsNothing(meltDump) Then
                  QDCSeasonDump(lngSeasonIndex, lngWY2, Days, DurationDays, ParmSelection, eltSeason)
            End If

            DurationCalcSimple(mycalcResults, lngSeasonIndex, DurationDays, Days, ParmSelection, eltSeason)

                myQZs(lngFN - 1) = ChangeCalcSimple(mycalcResults, CDec(Threshold), Days, CalcType, ParmSelection, True, eltSeason)

                myQZs(lngFN - 1).StageMeaningful = Me.mblnHasStageData

        Else
          ' A season whose end is not after its start, with one-day seasons off, is not calculated
          ' and takes no slot.
          Continue For
        End If

        If Not IsNothing(meltDump) Then
            ' The result block goes first in the season element. val1 holds the selected parameter
            ' and val2 the other, both dated from the result's own date; a stage selection without
            ' stage data leaves val1 without text.
            eltResults = CType(eltSeason.InsertBefore(eltSeason.OwnerDocument.CreateElement("result"), eltSeason.FirstChild), System.Xml.XmlElement)
            eltVal = CType(eltResults.AppendChild(eltResults.OwnerDocument.CreateElement("val1")), System.Xml.XmlElement)
            eltVal.SetAttribute("date",
              Helpers.Utils.DateTimeHelper.ToString(myQZs(lngFN - 1).CalendarDate))
            If ParmSelection = enuParmSelections.psUseFlow Then
                If Me.mblnCheckMissing = True Then
                    If myQZs(lngFN - 1).HasMissingDataQ = True Then
                        eltVal.InnerText = ""
                    Else
                        eltVal.InnerText = myQZs(lngFN - 1).Q.ToString("0.###############", getCulture)
                    End If
                Else
                    eltVal.InnerText = myQZs(lngFN - 1).Q.ToString("0.###############", getCulture)
                End If
                If Me.mblnHasStageData = True Then
                    eltS = CType(eltResults.AppendChild(eltResults.OwnerDocument.CreateElement("val2")), System.Xml.XmlElement)
                    eltS.SetAttribute("date",
                    Helpers.Utils.DateTimeHelper.ToString(myQZs(lngFN - 1).CalendarDate))
                    If Me.mblnCheckMissing = True Then
                        If myQZs(lngFN - 1).HasMissingDataZ = True Then
                            eltS.InnerText = ""
                        Else
                            eltS.InnerText = myQZs(lngFN - 1).Z.ToString("0.###############", getCulture)
                        End If
                    Else
                        eltS.InnerText = myQZs(lngFN - 1).Z.ToString("0.###############", getCulture)
                    End If
                End If
            Else
                If Me.mblnHasStageData = True Then
                    If Me.mblnCheckMissing = True Then
                        If myQZs(lngFN - 1).HasMissingDataZ = True Then
                            eltVal.InnerText = ""
                        Else
                            eltVal.InnerText = myQZs(lngFN - 1).Z.ToString("0.###############", getCulture)
                        End If
                    Else
                        eltVal.InnerText = myQZs(lngFN - 1).Z.ToString("0.###############", getCulture)
                    End If
                    eltS = CType(eltResults.AppendChild(eltResults.OwnerDocument.CreateElement("val2")), System.Xml.XmlElement)
                    eltS.SetAttribute("date",
                    Helpers.Utils.DateTimeHelper.ToString(myQZs(lngFN - 1).CalendarDate))
                    If Me.mblnCheckMissing = True Then
                        If myQZs(lngFN - 1).HasMissingDataQ = True Then
                            eltS.InnerText = ""
                        Else
                            eltS.InnerText = myQZs(lngFN - 1).Q.ToString("0.###############", getCulture)
                        End If
                    Else
                        eltS.InnerText = myQZs(lngFN - 1).Q.ToString("0.###############", getCulture)
                    End If
                End If
            End If
        End If

        ' A year is recorded as missing when the result lacks Q, or lacks Z while stage data
        ' exist, whichever parameter was selected.
        If myQZs(lngFN - 1) IsNot Nothing Then
          If Me.mblnCheckMissing = True Then
            If myQZs(lngFN - 1).HasMissingDataQ = True OrElse _
                (myQZs(lngFN - 1).HasMissingDataZ = True AndAlso _
                 Me.mblnHasStageData = True) Then
              'track missing water year info
              If Me.mdictMissingWY.Contains(lngWY2) = False Then
                Me.mdictMissingWY.Add(lngWY2, Nothing)
              End If
            End If
          End If

        End If

        lngFN = lngFN + 1

      ElseIf lngSeasonIndex(0) <= Me.msngQ.GetUpperBound(0) Then
        ' The calculation test uses the widened window, but this test uses the season start alone,
        ' so a season near either end of the record can be reported missing even though its own
        ' days are present.
        Me.mdictMissingWY.Add(lngWY2, Nothing)
      End If

    Next

    ' With no season calculated, the result is one empty entry, which the caller reports as no
    ' result.
    If lngFN = 1 Then ReDim myQZs(0)

    Dim strMissingWY As String = ""

    If Not IsNothing(meltDump) Then

      'record any missing wys
      If Me.mdictMissingWY.Count > 0 Then

        ' lngFN is no longer needed for results, so it is reused as a first-item flag while the
        ' years are joined with ", " in the dictionary's key order.
        lngFN = 0

        For Each oneKey As Object In Me.mdictMissingWY.Keys
          If lngFN = 0 Then
            strMissingWY = Convert.ToString(oneKey)
            lngFN = 1
          Else
            strMissingWY = strMissingWY & ", " & Convert.ToString(oneKey)
          End If
        Next

        meltDump.SetAttribute("missingwy", strMissingWY)

      End If

      Dim eltAnnual As System.Xml.XmlElement

      eltAnnual = CType(meltDump.AppendChild(meltDump.OwnerDocument.CreateElement("annual")), System.Xml.XmlElement)

      ' Unlike QueryPlain, each annual value is dated by the result's own CalendarDate, not by the
      ' day after the season end.
      For lngWY = 0 To myQZs.GetUpperBound(0)

        ' The array holds calculated seasons only, so each result takes the water year of its
        ' date; the one empty entry left when none was calculated is not listed.
        If myQZs(lngWY) Is Nothing Then Exit For
        lngWY2 = GetWYFromQZ(myQZs(lngWY))

        eltValue = CType(eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateElement("value")), System.Xml.XmlElement)
        eltValue.SetAttribute("date",
        Helpers.Utils.DateTimeHelper.ToString(myQZs(lngWY).CalendarDate))
        eltValue.SetAttribute("wy", CStr(lngWY2))

        If Me.mblnCheckMissing = True Then
          If myQZs(lngWY).HasMissingDataQ = True Then
            eltValue.InnerText = ""
          Else
            eltValue.InnerText = myQZs(lngWY).Q.ToString("0.###############", getCulture)
          End If
        Else
          eltValue.InnerText = myQZs(lngWY).Q.ToString("0.###############", getCulture)
        End If

        If Me.mblnHasStageData = True Then
          ' value2 is written whenever stage data exist, whatever ParmSelection is.
          eltS = CType(eltAnnual.AppendChild(eltAnnual.OwnerDocument.CreateElement("value2")), System.Xml.XmlElement)
            eltS.SetAttribute("date",
              Helpers.Utils.DateTimeHelper.ToString(myQZs(lngWY).CalendarDate))
            eltS.SetAttribute("wy", CStr(lngWY2))

          If Me.mblnCheckMissing = True Then
            If myQZs(lngWY).HasMissingDataZ = True Then
              eltS.InnerText = ""
            Else
              eltS.InnerText = myQZs(lngWY).Z.ToString("0.###############", getCulture)
            End If
          Else
            eltS.InnerText = myQZs(lngWY).Z.ToString("0.###############", getCulture)
          End If

        End If

        eltAnnual.AppendChild(meltDump.OwnerDocument.CreateTextNode(System.Environment.NewLine))

      Next

    End If

    ' The normal path returns here and never reaches the error label.
    Return myQZs

wayBadError:

    ' Any runtime error above lands here and is raised again as error 7103 with the localised
    ' message 01232, so callers see one error number whatever failed.
    Err.Raise(7103, Nothing, String.Format("{0}", ModLanguage.EFM_RM.GetString("01232")), Nothing, Nothing)

    Exit Function

  End Function

End Class
