' Converts ranked Q/Z records into frequency results in both directions. ComputePP goes from a
' wanted frequency to an interpolated discharge or stage. ReverseLookupFlow and ReverseLookupStage
' go from a requested value to its plotting-position frequency, and ReverseLookup and
' ReverseLookupRange pick between them by IsFlowLookup. Every lookup reaches the records through
' lngRanked, whose entries are 1-based indexes into oQZData, and gets frequencies from
' GetFreqFromRank for the setting in mlngPPuserSetting. Reverse lookups report out-of-range
' requests through the shared fields blnReverseLookupErr, sngReverseLookupErr and
' strReverseLookupErr, which callers clear before each lookup, while ComputePP raises error 7108.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Globalization
Imports StringWriter = System.IO.StringWriter

Partial Public Class QZData
  Implements System.ICloneable

  ''' <summary>
  ''' Builds a "value" element from result.AsXML2, blanks its wy and rank attributes, sets sel to -1
  ''' and overwrites the child named by nodename_qz ("q" by default) with the requested value; the
  ''' steps match BuildLookupValue.
  ''' </summary>
  Private Sub BuildLookupValueErr(ByVal result As QZ, ByRef eltFreqAnalysis As Xml.XmlElement, ByVal sngFlowStageRequested As Double, Optional ByVal nodename_qz As String = "q")

    Dim newnode As Xml.XmlElement
    newnode = result.AsXML2("value", True)
    newnode.SetAttribute("wy", "")
    ' Zero is written as "0"; other values get up to 15 decimals with no trailing zeros or
    ' exponent, using getCulture's separator.
    newnode.SelectSingleNode(nodename_qz).InnerText = IIf(sngFlowStageRequested = 0, "0", sngFlowStageRequested.ToString("0.###############", getCulture))
    newnode.SetAttribute("rank", "")
    newnode.SetAttribute("sel", -1)

    ' ImportNode deep-copies the element into the document that owns eltFreqAnalysis, because
    ' AppendChild accepts only nodes owned by that document; the newline text node then puts each
    ' value on its own line.
    newnode = CType(eltFreqAnalysis.OwnerDocument.ImportNode(newnode, True), Xml.XmlElement)
    eltFreqAnalysis.AppendChild(newnode)
    eltFreqAnalysis.AppendChild(eltFreqAnalysis.OwnerDocument.CreateTextNode(Environment.NewLine))
  End Sub

  ''' <summary>
  ''' Appends one lookup result to eltFreqAnalysis as a "value" element whose nodename_qz child
  ''' echoes the requested flow or stage instead of the result's own value.
  ''' </summary>
  Private Sub BuildLookupValue(ByVal result As QZ, ByRef eltFreqAnalysis As Xml.XmlElement, _
                               ByVal sngFlowStageRequested As Double, Optional ByVal nodename_qz As String = "q")
    Dim newnode As Xml.XmlElement
    newnode = result.AsXML2("value", True)

    newnode.SetAttribute("wy", "")
    newnode.SelectSingleNode(nodename_qz).InnerText = IIf(sngFlowStageRequested = 0, "0", sngFlowStageRequested.ToString("0.###############", getCulture))
    newnode.SetAttribute("rank", "")
    newnode.SetAttribute("sel", -1)

    newnode = CType(eltFreqAnalysis.OwnerDocument.ImportNode(newnode, True), Xml.XmlElement)
    eltFreqAnalysis.AppendChild(newnode)
    eltFreqAnalysis.AppendChild(eltFreqAnalysis.OwnerDocument.CreateTextNode(Environment.NewLine))
  End Sub

  ''' <summary>
  ''' Converts a 1-based rank into a frequency, 1 minus the plotting position for the setting chosen
  ''' by PPChoice; the ByRef arguments are only read.
  ''' </summary>
  Private Function GetFreqFromRank(ByRef lngRank As Integer, ByRef PPChoice As enuPlotPosnSelection, _
                                  ByRef lngN As Integer, ByRef sngB As Double) As Double
    Select Case mlngPPuserSetting(PPChoice)
      Case enuPlotPosns.ppCalifornia
        ' California: 1 - (rank - 1)/N, so N=10 and rank 3 give 0.8, and rank 1 gives 1.
        Return (1 - (lngRank - 1) / lngN)
      Case enuPlotPosns.ppMedian
        Return (1 - MedianPPFreq(lngN, lngRank))
      Case Else
        ' General formula with constant sngB: N=9, b=0 and rank 3 give 1 - 3/10 = 0.7.
        Return (1 - (lngRank - sngB) / (lngN + 1 - 2 * sngB))
    End Select
  End Function

  ''' <summary>
  ''' Looks up the frequency of msngFlowStageRequested by the flow or stage scan; lngRank and
  ''' sngFreqResult come back ByRef and any out-of-range state comes back in the shared error
  ''' fields.
  ''' </summary>
  Private Function ReverseLookup(ByRef oQZData() As QZ, ByRef lngRanked() As Integer, ByVal lngN As Integer, ByRef lngRank As Integer, ByRef sngFreqResult As Double, ByRef PPChoice As enuPlotPosnSelection, ByRef sngB As Double) As QZ
    Dim result As QZ = Nothing
    ' Error state is cleared first so flags left by an earlier lookup are not read as this one's result.
    strReverseLookupErr = ""
    Me.blnReverseLookupErr = False
    Me.sngReverseLookupErr = -901

    If IsFlowLookup Then
      result = ReverseLookupFlow(oQZData, lngRanked, lngN, lngRank, sngFreqResult, PPChoice, sngB, msngFlowStageRequested)
    Else
      result = ReverseLookupStage(oQZData, lngRanked, lngN, lngRank, sngFreqResult, PPChoice, sngB, msngFlowStageRequested)
    End If
    Return result
  End Function

  ''' <summary>
  ''' Runs the lookup for both the Min and the Max of msngRangeFlowStageRequested and returns the
  ''' two results keyed "Min" and "Max"; slot 0 of the rank and frequency lists holds the Min
  ''' outputs and slot 1 the Max outputs.
  ''' </summary>
  Private Function ReverseLookupRange(ByRef oQZData() As QZ, ByRef lngRanked() As Integer, ByVal lngN As Integer, _
                                ByRef lngRank As List(Of Integer), ByRef sngFreqResult As List(Of Double), ByRef PPChoice As enuPlotPosnSelection, ByRef sngB As Double) As Dictionary(Of String, QZ)
    Dim hash As New Dictionary(Of String, QZ)
    Dim ResultMin As QZ = Nothing
    Dim ResultMax As QZ = Nothing

    ' Both slots must exist before the calls, since each call writes into a list element, which VB
    ' copies back after a ByRef call.
    lngRank = New List(Of Integer)(New Integer() {0, 0})
    sngFreqResult = New List(Of Double)(New Double() {0, 0})

    Dim blnRangeError As Boolean = False
    ' -901 means no error value was recorded for that end; it is tested after both lookups.
    Dim sngRangeError_MinFlow As Double = -901
    Dim sngRangeError_MaxFlow As Double = -901
    Dim strRangeError As String = ""
    strReverseLookupErr = ""
    Me.blnReverseLookupErr = False
    Me.sngReverseLookupErr = -901

    If IsFlowLookup Then
      Try
        ResultMin = ReverseLookupFlow(oQZData, lngRanked, lngN, lngRank(0), sngFreqResult(0), PPChoice, sngB, msngRangeFlowStageRequested.Min.Value)
        ' An out-of-range lookup flags the shared fields instead of throwing, so the Min end's
        ' value and message are saved here before the fields are reset.
        If blnReverseLookupErr Then
          blnRangeError = True
          sngRangeError_MinFlow = sngReverseLookupErr
          strRangeError = strReverseLookupErr
        End If
      Catch ex As Exception
        ' An exception whose message is a number is taken as that end's error value; any other
        ' exception is rethrown.
        If IsNumeric(ex.Message) Then
          blnRangeError = True
          sngRangeError_MinFlow = CDbl(ex.Message)
          strRangeError = strReverseLookupErr
        Else
          Throw
        End If
      End Try
      ' Resetting the shared fields between calls keeps the Min lookup's flags from being read as
      ' the Max lookup's.
      blnReverseLookupErr = False
      strReverseLookupErr = ""
      sngReverseLookupErr = -901

      Try
        ResultMax = ReverseLookupFlow(oQZData, lngRanked, lngN, lngRank(1), sngFreqResult(1), PPChoice, sngB, msngRangeFlowStageRequested.Max.Value)
        If blnReverseLookupErr Then
          blnRangeError = True
          sngRangeError_MaxFlow = sngReverseLookupErr
          strRangeError = strReverseLookupErr
        End If
      Catch ex As Exception
        blnRangeError = True
        If IsNumeric(ex.Message) Then
          blnRangeError = True
          sngRangeError_MaxFlow = CDbl(ex.Message)
          strRangeError = strReverseLookupErr
          strRangeError = ex.Message
        Else
          Throw
        End If
      End Try

    Else
      Try
        ResultMin = ReverseLookupStage(oQZData, lngRanked, lngN, lngRank(0), sngFreqResult(0), PPChoice, sngB, msngRangeFlowStageRequested.Min.Value)
        If blnReverseLookupErr Then
          blnRangeError = True
          sngRangeError_MinFlow = sngReverseLookupErr
          strRangeError = strReverseLookupErr
        End If
      Catch ex As Exception
        If IsNumeric(ex.Message) Then
          blnRangeError = True
          sngRangeError_MinFlow = CDbl(ex.Message)
          strRangeError = ex.Message
        Else
          Throw
        End If
      End Try
      blnReverseLookupErr = False
      strReverseLookupErr = ""
      sngReverseLookupErr = -901

      Try
        ResultMax = ReverseLookupStage(oQZData, lngRanked, lngN, lngRank(1), sngFreqResult(1), PPChoice, sngB, msngRangeFlowStageRequested.Max.Value)
        If blnReverseLookupErr Then
          blnRangeError = True
          sngRangeError_MaxFlow = sngReverseLookupErr
          strRangeError = strReverseLookupErr
        End If
      Catch ex As Exception
        blnRangeError = True
        If IsNumeric(ex.Message) Then
          blnRangeError = True
          sngRangeError_MaxFlow = CDbl(ex.Message)
          strRangeError = ex.Message
        Else
          Throw
        End If
      End Try
    End If

    ' The combined error is the gap between the ends in percent, each end using its recorded error
    ' value or else 100 times its frequency; a Min below the data (100) and a Max at frequency 0.3
    ' give |30 - 100| = 70.
    If blnRangeError = True Then
      Dim temp1 As Double = sngRangeError_MaxFlow
      Dim temp2 As Double = sngRangeError_MinFlow

      If sngRangeError_MaxFlow = -901 Then temp1 = 100 * ResultMax.Freq
      If sngRangeError_MinFlow = -901 Then temp2 = 100 * ResultMin.Freq

      Dim temp As Double = System.Math.Abs(temp1 - temp2)

      Me.blnReverseLookupErr = True
      Me.sngReverseLookupErr = temp
      Me.strReverseLookupErr = strRangeError

      ' With mHandleOutOfRange0Or100 the message becomes the number itself, so 70 is written as
      ' 70.0 in getCulture's format.
      If mHandleOutOfRange0Or100 Then strReverseLookupErr = sngReverseLookupErr.ToString("##0.0##############", getCulture)
    End If

    ' Out-of-range ends are still stored, as the placeholder records their lookups returned.
    hash.Add("Min", ResultMin)
    hash.Add("Max", ResultMax)

    Return hash
  End Function

  ''' <summary>
  ''' Finds the frequency of a requested stage, scanning lngRanked as positions in ascending stage.
  ''' A stage above the last ranked one gives frequency 0, and one below the first gives 1, each as
  ''' a placeholder with Q = -901 and the error fields set. Otherwise the frequency is interpolated
  ''' between the bracketing ranks' plotting positions, and lngRank is returned counted from the top
  ''' as N - rank + 1.
  ''' </summary>
  Private Function ReverseLookupStage(ByRef oQZData() As QZ, ByRef lngRanked() As Integer, ByVal lngN As Integer, ByRef lngRank As Integer, ByRef sngFreqResult As Double, ByRef PPChoice As enuPlotPosnSelection, ByRef sngB As Double, ByVal sngStageRequested As Double) As QZ

    Dim intOrdering As Integer
    Dim intOrderLower As Integer   'order of data to the left and right of interpolation stage
    Dim intOrderUpper As Integer
    Dim sngProbability(1) As Double 'array holding freq of the 2 values nearest the interp value
    Dim sngQValues(1) As Double 'array holding discharges for 2 values nearest the interp value
    Dim sngZValues(1) As Double    'array holding stage values for 2 values nearest the interp value
    Dim result As QZ = Nothing  'returns the original data; result.Rank is the interpolated rank whose freq is retrieved

    CheckSetEFM_RM()

    ' Above the highest ranked stage: frequency 0 and error value 0; mHandleOutOfRange0Or100 swaps
    ' the message for the bare percent.
    If sngStageRequested > oQZData(lngRanked(lngN - 1) - 1).Z Then
      blnReverseLookupErr = True
      sngReverseLookupErr = 0
      strReverseLookupErr = EFM_RM.GetString("01238")
      result = New QZ
      result.Q = -901
      result.Z = sngStageRequested
      result.Freq = 0
      result.Rank = 0
      result.StageMeaningful = True
      If mHandleOutOfRange0Or100 Then strReverseLookupErr = "0"
      Return result
    End If


    ' lngRank ends at the position of the first ranked stage at or above the request, or one less
    ' for a negative request; if none qualifies the loop runs out at N + 1, and intOrdering keeps
    ' the exit position.
    lngRank = 1
    For intOrdering = 1 To lngN
      If sngStageRequested < 0 Then
        If sngStageRequested <= oQZData(lngRanked(intOrdering - 1) - 1).Z Then
          lngRank = lngRank - 1
          Exit For
        End If
      Else
        If sngStageRequested <= oQZData(lngRanked(intOrdering - 1) - 1).Z Then
          Exit For
        End If
      End If
      lngRank = lngRank + 1
    Next intOrdering

    ' Rank 0, or rank 1 with the request under the lowest stage, puts the request below the data:
    ' frequency 1 and error value 100.
    If lngRank = 0 OrElse (lngRank = 1 AndAlso sngStageRequested < oQZData(lngRanked(lngRank - 1) - 1).Z) Then
      blnReverseLookupErr = True
      sngReverseLookupErr = 100
      strReverseLookupErr = EFM_RM.GetString("01239")
      sngFreqResult = 1
      result = New QZ
      result.Q = -901
      result.Z = sngStageRequested
      result.Freq = 1
      result.Rank = 0
      result.StageMeaningful = True
      If mHandleOutOfRange0Or100 Then strReverseLookupErr = "100"
      Return result
    End If

    If lngRank = lngN + 1 Then
      'if this is true then set sngProb to zero and exit.
      sngReverseLookupErr = 0
      strReverseLookupErr = EFM_RM.GetString("01238")
      blnReverseLookupErr = True
      result = New QZ
      result.Q = -901
      result.Z = sngStageRequested
      result.Freq = 0
      result.Rank = lngN + 1
      result.StageMeaningful = True
      If mHandleOutOfRange0Or100 Then strReverseLookupErr = "0"
      Return result
    End If

    ' The result starts from a clone of the upper bracketing record; its Q, date or rank may be
    ' replaced below.
    result = oQZData(lngRanked(lngRank - 1) - 1).Clone

    intOrderLower = intOrdering - 1
    intOrderUpper = intOrdering

    Select Case intOrderUpper
      ' Upper position 1 means the request equals the lowest stage, so that rank's plotting
      ' position is used and Rank is counted from the top, e.g. 10 when N=10.
      Case 1
        sngZValues(1) = oQZData(lngRanked(intOrderUpper - 1) - 1).Z
        sngFreqResult = GetFreqFromRank(lngRank, PPChoice, lngN, sngB)
        result.Rank = lngN - lngRank + 1
      Case Else
        'get adjacent stage and freq values to be used in interpolation
        sngZValues(0) = oQZData(lngRanked(intOrderLower - 1) - 1).Z
        sngZValues(1) = oQZData(lngRanked(intOrderUpper - 1) - 1).Z
        ' Interpolation runs only when the request is more than 0.005% inside both bracketing
        ' stages; between 2.0 and 3.0 it must exceed 2.0001 and stay below 2.99985.
        If sngStageRequested > 1.00005 * sngZValues(0) AndAlso sngStageRequested < 0.99995 * sngZValues(1) Then
          ' Bracket frequencies come from the two orderings, e.g. N=9 and b=0 at orderings 4 and 5
          ' give 0.6 and 0.5; Q is interpolated against stage the same way.
          sngProbability(0) = GetFreqFromRank(intOrderLower, PPChoice, lngN, sngB)
          sngProbability(1) = GetFreqFromRank(intOrderUpper, PPChoice, lngN, sngB)
          sngFreqResult = InterpFreq(sngZValues, sngProbability, sngStageRequested)

          sngQValues(0) = oQZData(lngRanked(intOrderLower - 1) - 1).Q
          sngQValues(1) = oQZData(lngRanked(intOrderUpper - 1) - 1).Q
          result.Q = InterpFreq(sngZValues, sngQValues, sngStageRequested)

          ' Rank and date follow the nearer bracketing record: 2.4 between 2.0 and 3.0 is nearer
          ' the lower one, so rank 5 becomes 4 and, with N=9, is reported as 6.
          If (sngStageRequested - sngZValues(0)) < (sngZValues(1) - sngStageRequested) Then
            'closer to the lower stage
            lngRank = lngRank - 1
            result.CalendarDate = oQZData(lngRanked(intOrderLower - 1) - 1).CalendarDate
          End If

          lngRank = lngN - lngRank + 1
        ElseIf sngStageRequested = sngZValues(0) Then
          ' An exact match on the lower stage still goes through InterpFreq at that endpoint, and
          ' lngRank is flipped without moving to the lower rank.
          sngProbability(0) = GetFreqFromRank(intOrderLower, PPChoice, lngN, sngB)
          sngProbability(1) = GetFreqFromRank(intOrderUpper, PPChoice, lngN, sngB)
          sngFreqResult = InterpFreq(sngZValues, sngProbability, sngStageRequested)

          sngQValues(0) = oQZData(lngRanked(intOrderLower - 1) - 1).Q
          sngQValues(1) = oQZData(lngRanked(intOrderUpper - 1) - 1).Q
          result.Q = InterpFreq(sngZValues, sngQValues, sngStageRequested)

          lngRank = lngN - lngRank + 1
        Else
          ' The request lies in the 0.005% band of a bracket or equals the upper stage, so the
          ' upper rank's plotting position is used without interpolation.
          sngFreqResult = GetFreqFromRank(lngRank, PPChoice, lngN, sngB)
          result.Rank = lngN - lngRank + 1
          lngRank = lngN - lngRank + 1
        End If
    End Select

    ' The returned record carries the requested stage and the frequency found.
    result.Z = sngStageRequested
    result.Freq = sngFreqResult
    Return result
  End Function

  ''' <summary>
  ''' Does the same scan and interpolation as ReverseLookupStage, keyed on Q with Z interpolated
  ''' alongside, and reads lngRanked as ascending flow. Out-of-range placeholders carry Z = -901 and
  ''' also set lngRank and sngFreqResult: 0 and 0 above the data, N + 1 and 1 below it.
  ''' </summary>
  Private Function ReverseLookupFlow(ByRef oQZData() As QZ, ByRef lngRanked() As Integer, ByVal lngN As Integer, ByRef lngRank As Integer, ByRef sngFreqResult As Double, ByRef PPChoice As enuPlotPosnSelection, ByRef sngB As Double, ByVal sngFlowRequested As Double) As QZ

    Dim intOrdering As Integer
    Dim intOrderLower As Integer   'order of data to the left and right of interpolation flow
    Dim intOrderUpper As Integer
    Dim sngProbability(1) As Double 'consists of two values; freqs to left and right of the interp flow
    Dim sngQValues(1) As Double   'consists of two values; flows to left and right of interp point
    Dim sngZValues(1) As Double  'array holding 2 stage values that are used to interpolate; include stage value if stage data included
    CheckSetEFM_RM()

    ' Above the largest ranked flow: frequency 0 and error value 0.
    If sngFlowRequested > oQZData(lngRanked(lngN - 1) - 1).Q Then
      blnReverseLookupErr = True
      strReverseLookupErr = EFM_RM.GetString("01238")
      sngReverseLookupErr = 0
      lngRank = 0           'don't return a rank
      sngFreqResult = 0
      Dim result0 As New QZ
      result0.Q = sngFlowRequested
      result0.Z = -901
      result0.Freq = 0
      result0.Rank = 0
      If mHandleOutOfRange0Or100 Then strReverseLookupErr = "0"
      Return result0
    End If
    ' lngRank becomes the position of the first flow at or above the request, less one for a
    ' negative request.
    lngRank = 1
    For intOrdering = 1 To lngN
      If sngFlowRequested < 0 Then
        If sngFlowRequested <= oQZData(lngRanked(intOrdering - 1) - 1).Q Then
          lngRank = lngRank - 1
          Exit For
        End If
      Else
        If sngFlowRequested <= oQZData(lngRanked(intOrdering - 1) - 1).Q Then
          Exit For
        End If
      End If
      lngRank = lngRank + 1
    Next intOrdering

    ' Below the data: frequency 1 and error value 100 percent.
    If lngRank = 0 OrElse (lngRank = 1 AndAlso sngFlowRequested < oQZData(lngRanked(lngRank - 1) - 1).Q) Then
      blnReverseLookupErr = True
      strReverseLookupErr = EFM_RM.GetString("01239")
      sngReverseLookupErr = 100
      sngFreqResult = 1  '100% frequency
      lngRank = lngN + 1
      Dim result0 As New QZ
      result0.Q = sngFlowRequested
      result0.Z = -901
      result0.Freq = 1
      result0.Rank = 0
      If mHandleOutOfRange0Or100 Then strReverseLookupErr = "100"
      Return result0
    End If

    ' Reached when the scan finds no flow at or above the request, leaving lngRank at N + 1.
    If lngRank = lngN + 1 Then
      'if this is true then set sngProb to zero and exit because we have < q requested than min q in data set
      blnReverseLookupErr = True
      strReverseLookupErr = EFM_RM.GetString("01238")
      sngReverseLookupErr = 0
      sngFreqResult = 0
      Dim result0 As New QZ
      result0.Q = sngFlowRequested
      result0.Z = -901
      result0.Freq = 0
      result0.Rank = lngN + 1
      If mHandleOutOfRange0Or100 Then strReverseLookupErr = "0"
      Return result0
    End If

    ' The upper bracketing record's clone is the base of the result.
    Dim result As QZ = oQZData(lngRanked(lngRank - 1) - 1).Clone

    intOrderLower = intOrdering - 1
    intOrderUpper = intOrdering
    Select Case intOrderUpper
      Case 1
        sngQValues(1) = oQZData(lngRanked(intOrderUpper - 1) - 1).Q
        sngFreqResult = GetFreqFromRank(lngRank, PPChoice, lngN, sngB)
        result.Rank = lngN - lngRank + 1
      Case Else
        'get adjacent flow and freq values to be used in interpolation
        sngQValues(0) = oQZData(lngRanked(intOrderLower - 1) - 1).Q
        sngQValues(1) = oQZData(lngRanked(intOrderUpper - 1) - 1).Q
        'Compare requested flow to values on either side of interp flow;
        'if very close to one or the other limits, set given freq to referenced limit
        If sngFlowRequested > 1.00005 * sngQValues(0) AndAlso sngFlowRequested < 0.99995 * sngQValues(1) Then
          ' Strictly inside the 0.005% band: frequency and stage are both interpolated from the
          ' two bracketing records.
          sngProbability(0) = GetFreqFromRank(intOrderLower, PPChoice, lngN, sngB)
          sngProbability(1) = GetFreqFromRank(intOrderUpper, PPChoice, lngN, sngB)
          sngFreqResult = InterpFreq(sngQValues, sngProbability, sngFlowRequested)

          sngZValues(0) = oQZData(lngRanked(intOrderLower - 1) - 1).Z
          sngZValues(1) = oQZData(lngRanked(intOrderUpper - 1) - 1).Z
          result.Z = InterpFreq(sngQValues, sngZValues, sngFlowRequested)

          ' Nearer the lower flow: rank and date come from the lower record.
          If (sngFlowRequested - sngQValues(0)) < (sngQValues(1) - sngFlowRequested) Then
            'closer to the lower flow
            lngRank = lngRank - 1
            result.CalendarDate = oQZData(lngRanked(intOrderLower - 1) - 1).CalendarDate
          End If

          lngRank = lngN - lngRank + 1
        ElseIf sngFlowRequested = sngQValues(0) Then 'Flow on lower limit
          sngProbability(0) = GetFreqFromRank(intOrderLower, PPChoice, lngN, sngB)
          sngProbability(1) = GetFreqFromRank(intOrderUpper, PPChoice, lngN, sngB)
          sngFreqResult = InterpFreq(sngQValues, sngProbability, sngFlowRequested)

          sngZValues(0) = oQZData(lngRanked(intOrderLower - 1) - 1).Z
          sngZValues(1) = oQZData(lngRanked(intOrderUpper - 1) - 1).Z
          result.Z = InterpFreq(sngQValues, sngZValues, sngFlowRequested)

          lngRank = lngN - lngRank + 1
        Else
          ' In the band of a bracket or equal to the upper flow: the upper rank's plotting
          ' position, with no interpolation.
          sngFreqResult = GetFreqFromRank(lngRank, PPChoice, lngN, sngB)
          result.Rank = lngN - lngRank + 1
          lngRank = lngN - lngRank + 1
        End If
    End Select

    result.Q = sngFlowRequested
    result.Freq = sngFreqResult
    Return result
  End Function

  ''' <summary>
  ''' Maps sngFreqWanted to a fractional rank with the inverse of the chosen plotting-position
  ''' formula, then interpolates Q, or Z when stage is selected, between the two bracketing ranked
  ''' records, rank 1 being lngRanked(0). Past either end it clamps to the end record and raises
  ''' 7108 unless the frequency matches exactly; an unknown setting raises 7107. The returned rank
  ''' is counted from the top, and the frequency is complemented.
  ''' </summary>
  Private Function ComputePP(ByRef PPChoice As enuPlotPosnSelection, ByRef oQZ() As QZ, ByRef lngRanked() As Integer, _
                             ByRef lngN As Integer, ByRef sngFreqWanted As Double, ByRef sngRankWanted As Double, _
                             ByRef lngLowerBracketingRank As Integer, ByRef sngB As Double, _
                             ByRef lngRankResult As Integer, ByRef sngFreqResult As Double) As QZ
    Dim sngD As Double
    Dim sngQ(1) As Double     'Q or Z adjacent to freq (decided based on flnStage ; dim of 1 is for add/sub of 1 rank
    Dim sngProbability(1) As Double 'probability coincident with sngQ
    Dim sngZ(1) As Double
    Dim noerror As Boolean = True
    Dim result As QZ = Nothing
    Dim generalPP As enuPlotPosns

    CheckSetEFM_RM()
    If mlngPPuserSetting(PPChoice) <= enuPlotPosns.ppDiscrete Then
      'sets the on-screen plot position setting to the actual schema ID number
      'the on-screen settings are 0-based for easy index access.
      'the schema ID is not.
      generalPP = mlngPPuserSetting(PPChoice)
    End If

    Select Case mlngPPuserSetting(PPChoice)
      Case enuPlotPosns.ppCalifornia
        ' California inverse: rank = 1 + N*f, so N=20 and f=0.25 give 6, bracketed by ranks 6 and
        ' 7.
        sngRankWanted = 1 + lngN * sngFreqWanted
        lngLowerBracketingRank = System.Math.Floor(sngRankWanted)
        If lngLowerBracketingRank = 1 Then
          noerror = True 'Ok- no error.  No need to set sngFreqWanted
          sngProbability(0) = lngLowerBracketingRank
          sngProbability(1) = lngLowerBracketingRank + 1
          sngQ(0) = lngLowerBracketingRank / lngN
          sngQ(1) = (lngLowerBracketingRank + 1) / lngN
        ElseIf lngLowerBracketingRank >= lngN Then
          noerror = False
          lngRankResult = lngN
          sngFreqResult = 1 'pp limits at 1.0 in california PP method
          result = oQZ(lngRanked(lngN - 1) - 1).Clone
          If mblnHasStageData Then result.Z = InterpRatingCurve(msngRCQ, msngRCZ, result.Q)
          Err.Raise(7108, , EFM_RM.GetString("01238"))
        Else
          sngProbability(0) = lngLowerBracketingRank
          sngProbability(1) = lngLowerBracketingRank + 1
          sngQ(0) = lngLowerBracketingRank / lngN
          sngQ(1) = (lngLowerBracketingRank + 1) / lngN
        End If

      Case enuPlotPosns.ppMedian
        ' Median inverse with d = 0.5^(1/N): N=2 and f=0.5 give d of about 0.7071 and rank (0.5 +
        ' 2.1213 - 2)/0.4142 = 1.5, bracketed by ranks 1 and 2.
        sngD = (0.5) ^ (1 / lngN)
        sngRankWanted = ((lngN - 1) * sngFreqWanted + (lngN + 1) * sngD - lngN) / (2 * sngD - 1)
        lngLowerBracketingRank = System.Math.Floor(sngRankWanted)
        ' Below rank 1: clamp to the lowest record at its median plotting position and raise 7108.
        If lngLowerBracketingRank = 0 Then
          noerror = False
          lngRankResult = 1
          sngFreqResult = MedianPPFreq(lngN, 1)
          result = oQZ(lngRanked(0) - 1).Clone
          If mblnHasStageData Then result.Z = InterpRatingCurve(msngRCQ, msngRCZ, result.Q)
          Err.Raise(7108, , EFM_RM.GetString("01239"))
        ElseIf lngLowerBracketingRank >= lngN Then
          noerror = False
          lngRankResult = lngN
          sngFreqResult = MedianPPFreq(lngN, lngN)
          result = oQZ(lngRanked(lngN - 1) - 1).Clone
          If mblnHasStageData Then result.Z = InterpRatingCurve(msngRCQ, msngRCZ, result.Q)
          Err.Raise(7108, , EFM_RM.GetString("01238"))
        Else
          sngProbability(0) = lngLowerBracketingRank
          sngProbability(1) = lngLowerBracketingRank + 1
          sngQ(0) = MedianPPFreq(lngN, lngLowerBracketingRank)
          sngQ(1) = MedianPPFreq(lngN, lngLowerBracketingRank + 1)
        End If

      ' Select Case takes the first match, so California and Median are tested before this general
      ' case. generalPP is set only for settings up to 5; any other unmatched setting falls to
      ' Case Else.
      Case generalPP
        sngB = msngPPGenConst(mlngPPuserSetting(PPChoice))    'zero for weibull,
        ' General inverse: rank = b + (N + 1 - 2b)f, so N=9, b=0 and f=0.35 give 3.5.
        sngRankWanted = sngB + (lngN + 1 - 2 * sngB) * sngFreqWanted
        lngLowerBracketingRank = System.Math.Floor(sngRankWanted)
        ' Below rank 1 the lowest record is used, and the raise is skipped only when its plotting
        ' position equals the wanted frequency exactly.
        If lngLowerBracketingRank = 0 Then
          noerror = False
          lngRankResult = 1
          sngFreqResult = (1 - sngB) / (lngN + 1 - 2 * sngB)
          result = oQZ(lngRanked(0) - 1).Clone
          If mblnHasStageData Then result.Z = InterpRatingCurve(msngRCQ, msngRCZ, result.Q)
          'if computed freq is alread equal to 100% then raise no error
          If sngFreqResult = sngFreqWanted Then
          Else
            Err.Raise(7108, , EFM_RM.GetString("01239"))
          End If
        ElseIf lngLowerBracketingRank >= lngN Then
          ' At or above rank N: N=9, b=0 and f=0.9 give rank 9 and position 0.9, equal to the
          ' wanted value, so nothing is raised and the flip below yields rank 1 and frequency 0.1.
          noerror = False
          lngRankResult = lngN
          sngFreqResult = (lngN - sngB) / (lngN + 1 - 2 * sngB)
          result = oQZ(lngRanked(lngN - 1) - 1).Clone
          If mblnHasStageData Then result.Z = InterpRatingCurve(msngRCQ, msngRCZ, result.Q)
          If sngFreqResult = sngFreqWanted Then
            'computed freq is already equal to 0% so raise no error
          Else
            Err.Raise(7108, , EFM_RM.GetString("01238"))
          End If
        Else
          sngProbability(0) = lngLowerBracketingRank
          sngProbability(1) = lngLowerBracketingRank + 1
          sngQ(0) = (lngLowerBracketingRank - sngB) / (lngN + 1 - 2 * sngB)
          sngQ(1) = (lngLowerBracketingRank + 1 - sngB) / (lngN + 1 - 2 * sngB)
        End If

      Case Else
        ' An unrecognized setting drops meltDump and raises 7107.
        noerror = False
        If Not (IsNothing(meltDump)) Then meltDump = Nothing
        Err.Raise(7107, , String.Format("{0}", EFM_RM.GetString("01240")))

    End Select

    ' Skipped whenever a branch above clamped to an end record.
    If noerror Then
      'Interpolate discharge or stage at given frequency for user selected param
      sngFreqResult = sngFreqWanted

      ' The nearer ranked record is chosen by rounding the fractional rank: 3.5 has fraction 0.5,
      ' so rank 4 is used.
      If sngRankWanted - lngLowerBracketingRank < 0.5 Then
        lngRankResult = lngLowerBracketingRank
      Else
        lngRankResult = lngLowerBracketingRank + 1
      End If

      result = oQZ(lngRanked(lngRankResult - 1) - 1).Clone


      ' The x values are the bracketing ranks in sngProbability and the point is sngRankWanted, so
      ' sngQ is first refilled with the two records' flows; stage follows from the rating curve
      ' when present.
      If mParmSelection <> enuParmSelections.psUseStage OrElse Not mblnHasStageData Then
        sngQ(0) = oQZ(lngRanked(lngLowerBracketingRank - 1) - 1).Q
        sngQ(1) = oQZ(lngRanked(lngLowerBracketingRank) - 1).Q
        result.Q = InterpFreq(sngProbability, sngQ, sngRankWanted)
        'return corresponding stage if available
        If mblnHasStageData Then result.Z = InterpRatingCurve(msngRCQ, msngRCZ, result.Q)
      Else
        'return stage if stage was selected
        If mblnHasStageData Then
          ' Stage selected: stage is interpolated the same way, and Q is read back from the rating
          ' curve with its axes swapped.
          sngZ(0) = oQZ(lngRanked(lngLowerBracketingRank - 1) - 1).Z
          sngZ(1) = oQZ(lngRanked(lngLowerBracketingRank + 1 - 1) - 1).Z
          result.Z = InterpFreq(sngProbability, sngZ, sngRankWanted)
          result.Q = InterpRatingCurve(msngRCZ, msngRCQ, result.Z)
        End If
      End If

    End If
    ' Rank is reported from the top and frequency as its complement: rank 4 of 9 at f=0.35 returns
    ' rank 6 and 0.65.
    lngRankResult = lngN - lngRankResult + 1
    sngFreqResult = 1 - sngFreqResult
    Return result
  End Function

  'Public Methods
  Public Function AverageOf(ByRef oQZin() As QZ) As QZ
    ' Averages the non-Nothing records whose water year is not in mdictMissingWY: mean Q with Z
    ' from the rating curve in flow mode, or mean Z with Q read back when stage is selected.
    ' Returns Nothing when no record qualifies.
    Dim oQZ As QZ = Nothing 'to be returned
    Dim lngIndex As Integer

    Dim sngSum As Double
    Dim sngStageSum As Double
    Dim lngTotalCount As Integer
    Dim oCopy() As QZ

    lngTotalCount = 0
    sngSum = 0
    sngStageSum = 0
    ' oCopy starts with one empty slot, so when nothing qualifies it holds a single Nothing that
    ' the sum loop skips, leaving the count at 0.
    ReDim oCopy(0)

    For lngIndex = oQZin.GetLowerBound(0) To oQZin.GetUpperBound(0)
      Dim intWY As Integer = GetWYFromQZ(oQZin(lngIndex))
      If oQZin(lngIndex) Is Nothing Then
        'do nothing
      Else
        If mdictMissingWY.Contains(intWY) = False Then 'Only examine the data if the WY is not on the list
          lngTotalCount = lngTotalCount + 1
          ' Each accepted record is cloned into a new last slot.
          ReDim Preserve oCopy(lngTotalCount - 1)
          oCopy(lngTotalCount - 1) = oQZin(lngIndex).Clone
        End If
      End If
    Next  'do summation on the clones

    ' The count restarts so it counts only the records actually summed.
    lngTotalCount = 0
    For intPosn As Integer = oCopy.GetLowerBound(0) + 1 To oCopy.GetUpperBound(0) + 1
      If oCopy(intPosn - 1) Is Nothing Then
        'don't include in summation
      Else
        sngSum = sngSum + oCopy(intPosn - 1).Q
        If mblnHasStageData Then
          sngStageSum = sngStageSum + oCopy(intPosn - 1).Z
        End If
        lngTotalCount = lngTotalCount + 1
      End If
    Next intPosn

    ' E.g. qualifying flows 10 and 20, with a third dropped for its listed water year, average to
    ' 15.
    If lngTotalCount > 0 Then
      oQZ = New QZ
      oQZ.StageMeaningful = mblnHasStageData
      If mParmSelection <> enuParmSelections.psUseStage Then
        oQZ.Q = sngSum / lngTotalCount
        If mblnHasStageData Then oQZ.Z = InterpRatingCurve(msngRCQ, msngRCZ, oQZ.Q)
      Else
        oQZ.Z = sngStageSum / lngTotalCount
        oQZ.Q = InterpRatingCurve(msngRCZ, msngRCQ, oQZ.Z)
      End If

    Else
      'can't compute average if all key variables
    End If
    Return oQZ
  End Function

  ''' <summary>
  ''' October to December count toward the next year, so a November day of year Y is in water year Y
  ''' + 1 and a September day in Y.
  ''' </summary>
  Private Function WaterYear(ByVal dat As Date) As Integer
    If dat.Month < 10 Then     'month is less than october
      WaterYear = dat.Year
    Else
      WaterYear = dat.Year + 1
    End If
  End Function

  ''' <summary>
  ''' Averages the Q and Z series over the inclusive index range, e.g. indices 3 to 5 holding 4, 5
  ''' and 9 give 18 / 3 = 6; GetQZMissing reports whether each series has gaps there.
  ''' </summary>
  Private Function GetMeans(ByVal lngIndexLower As Integer, ByVal lngIndexUpper As Integer) As QZ

    Dim oQZ As QZ = Nothing
    oQZ = New QZ
    Dim sngSumQ As Double
    Dim sngSumZ As Double
    Dim blnQMissingData As Boolean
    Dim blnZMissingData As Boolean
    Dim intOrder As Integer

    GetQZMissing(lngIndexLower, lngIndexUpper, blnQMissingData, blnZMissingData)
    oQZ.HasMissingDataQ = blnQMissingData
    oQZ.HasMissingDataZ = blnZMissingData

    If blnQMissingData Then
      oQZ.Q = -901
    End If

    If blnZMissingData Then
      oQZ.Z = -901
    End If

    ' In flow mode a Q gap, or a Z gap when stage data exist, voids the record with -901 values
    ' and both missing flags; in stage mode only a Z gap does.
    If mParmSelection = enuParmSelections.psUseFlow Then
      If blnQMissingData = True OrElse (mblnHasStageData AndAlso blnZMissingData) Then
        oQZ.HasMissingDataQ = True
        oQZ.HasMissingDataZ = True
        oQZ.Q = -901
        oQZ.Z = -901
        Return oQZ
      End If
    ElseIf mParmSelection = enuParmSelections.psUseStage Then

      If blnZMissingData Then
        oQZ.HasMissingDataZ = True
        oQZ.HasMissingDataQ = True
        oQZ.Q = -901
        oQZ.Z = -901
        Return oQZ
      End If
    End If

    ' A series with gaps is left out of the sum.
    For intOrder = lngIndexLower To lngIndexUpper
      If Not blnQMissingData Then
        sngSumQ = sngSumQ + msngQ.Value(intOrder)
      End If

      If mblnHasStageData Then
        If Not blnZMissingData Then
          sngSumZ = sngSumZ + msngZ.Value(intOrder)
        End If
      End If
    Next intOrder

    oQZ.StageMeaningful = mblnHasStageData

    ' The divisor is the full range length, lngIndexUpper - lngIndexLower + 1.
    Dim intCount As Integer = lngIndexUpper - lngIndexLower + 1
    oQZ.Q = sngSumQ / intCount
    If mblnHasStageData Then
      oQZ.Z = sngSumZ / intCount
    End If

    Return oQZ
  End Function

End Class
