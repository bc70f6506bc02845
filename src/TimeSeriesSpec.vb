' Holds settings for a time-series selection: a SpecType, water-year bounds or a single water
' year, a prior criterion number, exceedance and flow-duration options, and lookup settings kept
' as a single value, a single range, or ID-keyed tables of values and ranges. TssElem writes these
' settings to an XML element. SetFromXML reads that layout back and accepts older layouts that
' lack newer attributes and elements. SetFrom and Clone copy every setting, cloning each Range and
' refilling the dictionaries so no two instances share them.
Imports System
Imports System.Globalization
Imports System.Linq
Imports System.Xml

Public Class TimeSeriesSpec
    Implements ICloneable

    ''' <summary>
    ''' Fixed en-US culture used by ExceedenceYear, TssElem and SetFromXML, so 0.5 is written and
    ''' read as 0.5 rather than 0,5 whatever the machine culture is.
    ''' </summary>
    Private getCulture As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")

    Public Enum enuTsSpecType
        tsEntireRecord
        tsRange
        tsIndividual
        tsCritDefined
    End Enum

    Public Enum enuLookupType
        luSingleValue
        luTableOfValues
        luSingleRange
        luTableOfRanges
    End Enum


    ''' <summary>
    ''' Not initialized, so a new instance starts as tsEntireRecord, the enum's zero value; TssElem
    ''' stores it as its number.
    ''' </summary>
    Public Property SpecType As enuTsSpecType
    ''' <summary>
    ''' Exceedance and water-year values are kept as text and written verbatim to XML; only
    ''' ExceedenceYear parses ExceedanceFreqPct as a number.
    ''' </summary>
    Public Property ExceedanceFreqPct As String = ""
    Public Property WaterYearFrom As String = ""
    Public Property WaterYearTo As String = ""
    Public Property WaterYearIndividual As String = ""
    ''' <summary>
    ''' SetFromXML forces this to False whenever UseExceedanceFreqPct is False, whatever the Lookup
    ''' attribute says.
    ''' </summary>
    Public Property mblnLookup As Boolean = False
    Public Property LookupValue As String = ""
    ''' <summary>
    ''' Both bounds start without a value; TssElem writes min and max only when present, and
    ''' SetFromXML sets only the bounds it finds.
    ''' </summary>
    Public Property LookupRange As New Range() With {.Min = Nothing, .Max = Nothing}

    Public Property PriorCriterionNumber As Integer = -1

    Public Property UseExceedanceFreqPct As Boolean
    Public Property ExceedanceIsFrequency As Boolean = True
    Public Property IsFlowDurationOption As Boolean = False

    Public Property HandleOutOfRange0Or100 As Boolean = False

    Public Property IsFlowLookup As Boolean = True
    Public Property LookupType As enuLookupType = enuLookupType.luSingleValue

    ''' <summary>
    ''' Keyed by ID. TssElem writes each key as an ID attribute, and SetFromXML adds the keys back
    ''' with Add without clearing first, so the tables must be empty before loading or a repeated ID
    ''' throws.
    ''' </summary>
    Public Property TableLookupValues As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    Public Property TableLRangeValues As Dictionary(Of Integer, Range) = New Dictionary(Of Integer, Range)

    ''' <summary>
    ''' Kept as is when the XML has no FlowDurationOptionValue element.
    ''' </summary>
    Public Property FlowDurationOptionValue As Double = -901

    ''' <summary>
    ''' Returns 100 divided by the exceedance percent: 1 gives 100, 50 gives 2, 0 gives positive
    ''' infinity, and text that does not parse gives 0.
    ''' </summary>
    Public ReadOnly Property ExceedenceYear As Double
        Get
            Dim ef As Double = Double.NaN
            If Double.TryParse(ExceedanceFreqPct, NumberStyles.Any, getCulture, ef) Then
                Return 100 / ef
            Else
                Return 0
            End If
        End Get
    End Property


    ''' <summary>
    ''' Builds a fresh XmlDocument on each call and returns an element not attached to it; the
    ''' element still belongs to that document, so a caller putting it into another document must
    ''' import it first.
    ''' </summary>
    Friend ReadOnly Property TssElem() As XmlElement
        Get
            Dim tssElt As XmlElement = Nothing
            Dim definitionsDoc As New XmlDocument
            Dim elt As XmlElement
            tssElt = definitionsDoc.CreateElement("TimeSeriesSpecs")
            ' Enum values are stored as their numbers and Booleans as lowercase true or false, and
            ' SetFromXML reads both forms back.
            tssElt.SetAttribute("Type", CInt(SpecType))
            tssElt.SetAttribute("Lookup", mblnLookup.ToString.ToLower)
            tssElt.SetAttribute("LookupType", CStr(Convert.ToInt32(LookupType)))
            tssElt.SetAttribute("IsFlowLookup", IsFlowLookup.ToString.ToLower())
            tssElt.SetAttribute("HandleOutOfRange0Or100", HandleOutOfRange0Or100.ToString.ToLower)
            tssElt.SetAttribute("IsFlowDurationOption", IsFlowDurationOption.ToString().ToLower())

            tssElt.AppendChild(definitionsDoc.CreateElement("WaterYearRange"))
            ' FirstChild and LastChild depend on append order: WaterYearFrom is appended first and
            ' WaterYearTo last.
            elt = CType(tssElt.LastChild, XmlElement)
            elt.AppendChild(definitionsDoc.CreateElement("WaterYearFrom"))
            elt.FirstChild.InnerText = WaterYearFrom
            elt.AppendChild(definitionsDoc.CreateElement("WaterYearTo"))
            elt.LastChild.InnerText = WaterYearTo
            tssElt.AppendChild(definitionsDoc.CreateElement("WaterYearIndividual"))
            elt = CType(tssElt.LastChild, XmlElement)
            elt.InnerText = WaterYearIndividual
            ' AppendChild returns the appended node, so elt now refers to the ExceedanceFreqPct
            ' element that receives the attributes and text.
            elt = CType(tssElt.AppendChild(definitionsDoc.CreateElement("ExceedanceFreqPct")), XmlElement)
            elt.SetAttribute("Checked", UseExceedanceFreqPct.ToString().ToLower())
            elt.SetAttribute("IsFrequency", ExceedanceIsFrequency.ToString().ToLower())

            elt.InnerText = ExceedanceFreqPct
            tssElt.AppendChild(definitionsDoc.CreateElement("PriorCritID"))
            elt = CType(tssElt.LastChild, XmlElement)
            elt.InnerText = PriorCriterionNumber

            ' The single LookupValue is a direct child of the root, while table entries sit under
            ' LookupValues; SetFromXML relies on this because its direct-child lookup finds only
            ' this one.
            elt = definitionsDoc.CreateElement("LookupValue")
            elt.InnerText = LookupValue
            tssElt.AppendChild(elt.CloneNode(True))
            Dim ElemLookvals As XmlElement = definitionsDoc.CreateElement("LookupValues")
            ' Each table entry becomes a LookupValue with ID and Value attributes, and
            ' LookupValues is written even when the table is empty.
            For Each id As Integer In TableLookupValues.Keys
                elt = definitionsDoc.CreateElement("LookupValue")
                elt.SetAttribute("ID", CStr(id))
                elt.SetAttribute("Value", TableLookupValues.Item(id))
                ElemLookvals.AppendChild(elt.CloneNode(True))
            Next

            tssElt.AppendChild(ElemLookvals.CloneNode(True))
            ' A bound without a value gets no attribute, so a range with only Min set writes only
            ' min.
            elt = definitionsDoc.CreateElement("LookupRange")
            If LookupRange.Min.HasValue Then
                elt.SetAttribute("min", LookupRange.Min.Value.ToString(getCulture))
            End If
            If LookupRange.Max.HasValue Then
                elt.SetAttribute("max", LookupRange.Max.Value.ToString(getCulture))
            End If
            tssElt.AppendChild(elt.CloneNode(True))

            ' Table ranges reuse the LookupRange name under LookupRanges; SetFromXML's
            ' SelectSingleNode for LookupRange matches only the direct child written above.
            Dim ElemLrangvals As XmlElement = definitionsDoc.CreateElement("LookupRanges")
            For Each id As Integer In TableLRangeValues.Keys
                elt = definitionsDoc.CreateElement("LookupRange")
                elt.SetAttribute("ID", CStr(id))
                If TableLRangeValues.Item(id).Min.HasValue Then
                    elt.SetAttribute("min", TableLRangeValues.Item(id).Min.Value.ToString(getCulture))
                End If
                If TableLRangeValues.Item(id).Max.HasValue Then
                    elt.SetAttribute("max", TableLRangeValues.Item(id).Max.Value.ToString(getCulture))
                End If
                ElemLrangvals.AppendChild(elt.CloneNode(True))
            Next

            tssElt.AppendChild(ElemLrangvals.CloneNode(True))
            elt = definitionsDoc.CreateElement("FlowDurationOptionValue")
            elt.InnerText = FlowDurationOptionValue.ToString(getCulture)
            tssElt.AppendChild(elt.CloneNode(True))


            definitionsDoc = Nothing
            Return tssElt
        End Get
    End Property

    ''' <summary>
    ''' Overwrites every setting with those of source. The tables are cleared before refilling so
    ''' existing keys cause no duplicate-key error, and each Range is cloned so the two instances
    ''' never share one.
    ''' </summary>
    Public Sub SetFrom(ByRef source As TimeSeriesSpec)
        With source
            SpecType = .SpecType
            ExceedanceFreqPct = .ExceedanceFreqPct
            UseExceedanceFreqPct = .UseExceedanceFreqPct
            ExceedanceIsFrequency = .ExceedanceIsFrequency
            IsFlowDurationOption = .IsFlowDurationOption
            mblnLookup = .mblnLookup
            WaterYearFrom = .WaterYearFrom
            WaterYearTo = .WaterYearTo
            WaterYearIndividual = .WaterYearIndividual
            PriorCriterionNumber = .PriorCriterionNumber
            IsFlowLookup = .IsFlowLookup
            HandleOutOfRange0Or100 = .HandleOutOfRange0Or100
            LookupType = .LookupType
            LookupValue = .LookupValue
            TableLookupValues.Clear()
            For Each id As Integer In .TableLookupValues.Keys
                TableLookupValues.Add(id, .TableLookupValues.Item(id))
            Next
            LookupRange = CType(.LookupRange.Clone, Range)
            TableLRangeValues.Clear()
            For Each id As Integer In .TableLRangeValues.Keys
                TableLRangeValues.Add(id, CType(.TableLRangeValues.Item(id).Clone, Range))
            Next
            FlowDurationOptionValue = .FlowDurationOptionValue
        End With
    End Sub

    ''' <summary>
    ''' Reads the layout TssElem writes. Type must be numeric text. WaterYearRange/WaterYearFrom,
    ''' WaterYearRange/WaterYearTo, WaterYearIndividual, ExceedanceFreqPct and PriorCritID must be
    ''' present, because their nodes are used without a null check. Most other attributes and
    ''' elements are optional.
    ''' </summary>
    Friend Sub SetFromXML(ByVal elt As XmlElement)
        Dim xelt As XmlElement

        SpecType = CType(elt.GetAttribute("Type"), enuTsSpecType)

        ' IsSingleValueLookup is read first so that a LookupType attribute, when both are present,
        ' overrides it.
        If elt.HasAttribute("IsSingleValueLookup") Then
            'v4.0.2 =  True value
            If Convert.ToBoolean(elt.GetAttribute("IsSingleValueLookup")) Then
                LookupType = enuLookupType.luSingleValue
            Else
                LookupType = enuLookupType.luTableOfValues
            End If
        End If
        If elt.HasAttribute("LookupType") Then
            LookupType = CType(Convert.ToInt32(elt.GetAttribute("LookupType")), enuLookupType)
        End If
        If elt.HasAttribute("IsFlowLookup") Then
            IsFlowLookup = Convert.ToBoolean(elt.GetAttribute("IsFlowLookup"))
        End If
        'prior versions
        If Not elt.HasAttribute("Lookup") Then
            ' With no Lookup attribute, lookup is turned off.
            mblnLookup = False
        Else
            mblnLookup = CBool(elt.GetAttribute("Lookup"))
        End If

        If elt.HasAttribute("HandleOutOfRange0Or100") Then
            HandleOutOfRange0Or100 = CBool(elt.GetAttribute("HandleOutOfRange0Or100"))
        End If
        If elt.HasAttribute("IsFlowDurationOption") Then
            IsFlowDurationOption = CBool(elt.GetAttribute("IsFlowDurationOption"))
        End If

        WaterYearFrom = elt.SelectSingleNode("WaterYearRange/WaterYearFrom").InnerText
        WaterYearTo = elt.SelectSingleNode("WaterYearRange/WaterYearTo").InnerText
        xelt = CType(elt.SelectSingleNode("WaterYearIndividual"), XmlElement)
        WaterYearIndividual = xelt.InnerText
        xelt = CType(elt.SelectSingleNode("ExceedanceFreqPct"), XmlElement)

        UseExceedanceFreqPct = CBool(xelt.GetAttribute("Checked"))
        Dim value As Object = xelt.GetAttribute("IsFrequency")
        ' A missing IsFrequency attribute yields an empty string, which counts as True.
        ExceedanceIsFrequency = String.IsNullOrEmpty(CStr(value)) OrElse CBool(value)

        ExceedanceFreqPct = xelt.InnerText
        'handle old settings
        If Not UseExceedanceFreqPct Then
            ' Must follow the reads of Lookup and Checked, because it overrides the Lookup
            ' attribute whenever the exceedance option is off.
            mblnLookup = False
        End If
        xelt = CType(elt.SelectSingleNode("PriorCritID"), XmlElement)
        ' Val reads the leading number, so -1 stays -1 and non-numeric text becomes 0.
        PriorCriterionNumber = CInt(Val(xelt.InnerText))
        If IsNothing(elt.SelectSingleNode("LookupValue")) Then
            ' Without a LookupValue element the value becomes the text 1.
            LookupValue = 1
        Else
            xelt = CType(elt.SelectSingleNode("LookupValue"), XmlElement) 'constant value to lookup
            LookupValue = xelt.InnerText

        End If
        If Not IsNothing(elt.SelectSingleNode("LookupRange")) Then
            xelt = CType(elt.SelectSingleNode("LookupRange"), XmlElement)
            If xelt.HasAttribute("min") Then
                ' AllowExponent lets exponent-form values read back, for example 0.00001, which
                ' ToString writes as 1E-05.
                LookupRange.Min = Double.Parse(xelt.GetAttribute("min"), NumberStyles.Number Or NumberStyles.AllowExponent, getCulture)
            End If
            If xelt.HasAttribute("max") Then
                LookupRange.Max = Double.Parse(xelt.GetAttribute("max"), NumberStyles.Number Or NumberStyles.AllowExponent, getCulture)
            End If
        End If
        If Not IsNothing(elt.SelectSingleNode("LookupValues")) Then

            For Each xelt In elt.SelectNodes("LookupValues/LookupValue")
                TableLookupValues.Add(CInt(xelt.GetAttribute("ID")), xelt.GetAttribute("Value"))
            Next
        End If

        If Not IsNothing(elt.SelectSingleNode("LookupRanges")) Then
            For Each xelt In elt.SelectNodes("LookupRanges/LookupRange")
                Dim lrg As New Range
                If xelt.HasAttribute("min") Then
                    lrg.Min = Double.Parse(xelt.GetAttribute("min"), NumberStyles.Number Or NumberStyles.AllowExponent, getCulture)
                End If
                If xelt.HasAttribute("max") Then
                    lrg.Max = Double.Parse(xelt.GetAttribute("max"), NumberStyles.Number Or NumberStyles.AllowExponent, getCulture)
                End If
                TableLRangeValues.Add(CInt(xelt.GetAttribute("ID")), CType(lrg.Clone, Range))
            Next
        End If
        If Not IsNothing(elt.SelectSingleNode("FlowDurationOptionValue")) Then
            FlowDurationOptionValue = Double.Parse(elt.SelectSingleNode("FlowDurationOptionValue").InnerText, NumberStyles.Number Or NumberStyles.AllowExponent, getCulture)
        End If
    End Sub

    ''' <summary>
    ''' Builds a new instance and copies every setting as SetFrom does, adding table entries one by
    ''' one and cloning each Range, so changes to the copy leave this instance untouched.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim tsspec As New TimeSeriesSpec
        With tsspec
            .SpecType = SpecType
            .ExceedanceFreqPct = ExceedanceFreqPct
            .WaterYearFrom = WaterYearFrom
            .WaterYearTo = WaterYearTo
            .WaterYearIndividual = WaterYearIndividual
            .mblnLookup = mblnLookup
            .IsFlowDurationOption = IsFlowDurationOption
            .LookupValue = LookupValue
            .LookupRange = CType(LookupRange.Clone, Range)
            .PriorCriterionNumber = PriorCriterionNumber

            .UseExceedanceFreqPct = UseExceedanceFreqPct
            .ExceedanceIsFrequency = ExceedanceIsFrequency

            .LookupType = LookupType
            .IsFlowLookup = IsFlowLookup
            .HandleOutOfRange0Or100 = HandleOutOfRange0Or100

            For Each id As Integer In TableLookupValues.Keys
                .TableLookupValues.Add(id, TableLookupValues(id))
            Next
            For Each id As Integer In TableLRangeValues.Keys
                .TableLRangeValues.Add(id, CType(TableLRangeValues(id).Clone, Range))
            Next
            .FlowDurationOptionValue = FlowDurationOptionValue
        End With
        Return tsspec
    End Function

End Class
