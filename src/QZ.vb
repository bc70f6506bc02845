''' <summary>
''' Holds one discharge (Q) and stage (Z) sample, with optional date, rank and frequency, and
''' serializes it to XML. Each optional part has its own flag, and setting CalendarDate, Rank or
''' Freq turns that flag on. AsXML2 writes only the parts whose flags are set, using en-US
''' formatting so the decimal point does not depend on the machine's culture, and Clone copies the
''' values together with their flags.
''' </summary>
Public Class QZ
    Public Q As Double
    Public Z As Double
    ''' <summary>
    ''' Set by the CalendarDate setter; it controls both WY and whether AsXML2 writes the wy and
    ''' date attributes.
    ''' </summary>
    Public DateMeaningful As Boolean
    Public Property HasMissingDataQ() As Boolean
        Get
            Return (mHasMissingDataQ)
        End Get
        Set(ByVal value As Boolean)
            mHasMissingDataQ = value
        End Set
    End Property
    Public Property HasMissingDataZ() As Boolean
        Get
            HasMissingDataZ = mHasMissingDataZ
        End Get
        Set(ByVal value As Boolean)
            mHasMissingDataZ = value
        End Set
    End Property
    ''' <summary>
    ''' Rank is write-only; its value is read only by AsXML2 and Clone, and setting it marks the
    ''' rank as meaningful, as the Freq setter also does.
    ''' </summary>
    Public WriteOnly Property Rank() As Integer
        Set(ByVal value As Integer)
            mlngRank = value
            mRankMeaningful = True
        End Set
    End Property
    Public Property Freq() As Double
        Get
            Freq = msngFreq
        End Get
        Set(ByVal Value As Double)
            msngFreq = Value
            mRankMeaningful = True
        End Set
    End Property
    Public Property StageMeaningful() As Boolean
        Get
            StageMeaningful = mStageMeaningful
        End Get
        Set(ByVal Value As Boolean)
            mStageMeaningful = Value
        End Set
    End Property
    Public Property CalendarDate() As Date
        Get
            CalendarDate = mCalendarDate
        End Get
        Set(ByVal value As Date)
            mCalendarDate = value
            DateMeaningful = True
        End Set
    End Property
    Public Property UseFrequency() As Boolean
        Get
            UseFrequency = mUseFrequency
        End Get
        Set(ByVal Value As Boolean)
            mUseFrequency = Value
        End Set
    End Property
    'Return the day of the water year
    Public Function DayOfWY() As Integer
        ' For example, 15 March 2021 gives water-year start 2020, and the count from 30 September
        ' 2020 is 166; 1 October 2020 gives 1.
        Dim intYear As Integer

        'Determine which year the water year begins
        If CalendarDate.Month >= 10 Then
            intYear = CalendarDate.Year
        Else
            intYear = CalendarDate.Year - 1
        End If

        'Compute the number of days since the last 30 September
        DayOfWY = CInt(DateDiff("d", DateSerial(intYear, 9, 30), CalendarDate))

    End Function

    ''' <summary>
    ''' Returns 0 when no date is set. October through December count toward the next year, so
    ''' October 2020 and March 2021 both give 2021.
    ''' </summary>
    Public Function WY() As Integer

        WY = 0
        'Check to see if the date is meaningful
        If (DateMeaningful) Then
            WY = CalendarDate.Year
            If (CalendarDate.Month >= 10) Then WY += 1
        End If

    End Function

    Public Function AsXML() As Xml.XmlElement
        Return AsXML2("qz", Me.mRankMeaningful)
    End Function
    ''' <summary>
    ''' Rank and frequency are written only when the caller asks for them and a rank or frequency
    ''' has been set. AsXML passes the object's own flag, so it includes them whenever they exist.
    ''' </summary>
    Friend Function AsXML2(ByVal nodename As String, Optional ByRef blnRankFreq As Boolean = False) As Xml.XmlElement
        AsXML2 = Nothing
        Dim xElt As Xml.XmlElement
        Dim xmldoc As Xml.XmlDocument = New Xml.XmlDocument
        AsXML2 = xmldoc.CreateElement(nodename)
        With AsXML2
            xElt = CType(.AppendChild(xmldoc.CreateElement("q")), Xml.XmlElement)
            ' The format keeps up to 15 decimals and drops trailing zeros, so 12.5 is written as
            ' 12.5.
            xElt.InnerText = Q.ToString("0.###############", getCulture)
            If mStageMeaningful Then
                xElt = CType(.AppendChild(xmldoc.CreateElement("z")), Xml.XmlElement)
                xElt.InnerText = Z.ToString("0.###############", getCulture)
            End If
            If (DateMeaningful) Then
                .SetAttribute("wy", CStr(WY()))
                .SetAttribute("date", Helpers.Utils.DateTimeHelper.ToString(Me.mCalendarDate))
            End If
            If blnRankFreq Then
                If (mRankMeaningful) Then
                    ' The "#" format writes nothing for zero, so rank 0 gives an empty attribute.
                    ' For freq, the leading "#" drops the integer zero, so 0.5 becomes ".50000".
                    .SetAttribute("rank", String.Format("{0:#}", mlngRank))
                    .SetAttribute("freq", msngFreq.ToString("#.00000##########", getCulture))
                End If
            End If
        End With

    End Function


    Public Function Clone() As QZ
        Clone = New QZ
        Clone.CalendarDate = mCalendarDate
        Clone.DateMeaningful = Me.DateMeaningful
        Clone.Q = Q
        If mStageMeaningful = True Then Clone.Z = Z
        If mStageMeaningful = True Then
            Clone.StageMeaningful = True
        End If
        If (mRankMeaningful = True) Then
            Clone.Rank = mlngRank
            Clone.Freq = msngFreq
        End If
        Clone.HasMissingDataQ = Me.mHasMissingDataQ
        Clone.HasMissingDataZ = Me.mHasMissingDataZ
    End Function
    Friend Sub New()
        'Set defaults for stage not meaningful
        mStageMeaningful = False
        mRankMeaningful = False
    End Sub

    Dim mRankMeaningful As Boolean
    Dim mUseFrequency As Boolean
    Dim mStageMeaningful As Boolean
    Dim mCalendarDate As Date
    Dim msngFreq As Double
    Dim mlngRank As Integer
    Dim mHasMissingDataQ As Boolean
    Dim mHasMissingDataZ As Boolean
    ''' <summary>
    ''' A fixed en-US culture, used so numbers always use "." as the decimal separator whatever the
    ''' machine's settings.
    ''' </summary>
    Dim getCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
End Class
