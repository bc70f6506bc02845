' Keeps one on/off flag per OutputSelectionType, stored as OutputSelection entries keyed by the
' enum member's name, plus an overall Enabled flag. The constructor fills the list with every enum
' name set to True. SetFromXML replaces the list from an OutputSelections element, or restores
' those defaults when given Nothing, and AsXML writes the same shape back. Lookups compare the
' stored names with enum name strings, so names read from XML must match them exactly.
Option Strict On
Imports System.ComponentModel.DataAnnotations
Imports System.Xml
Imports H5Assist


Public Class OutputSelections
    Implements ICloneable
    Public Enum OutputSelectionType
        TimeSeriesSeasonalExtract = 0
        TimeSeriesComputationsDurationAndRateOfChange = 1
        TimeSeriesSeasonalResults = 2
        ExceedanceCurves = 3
        ExceedanceRanges = 4
        ExceedanceStatisticalResults = 5
        OtherEcovalues = 6
        OtherShifts = 7
        OtherDates = 8
        OtherSummations = 9
    End Enum
    Public Sub New()
        GetDefaults()
    End Sub

    Private mOutputSelections As New List(Of OutputSelection)
    Public Property Enabled As Boolean

    Public Property OutputSelection As List(Of OutputSelection)
        Get
            Return mOutputSelections
        End Get
        Set(value As List(Of OutputSelection))
            mOutputSelections = value
        End Set
    End Property

    Public Function GetOutSelection(typOutSel As OutputSelectionType) As OutputSelection
        ' Find returns Nothing when no entry has the name, for example after loading XML that left
        ' out a type.
        Return mOutputSelections.Find(Function(p) p.Name = typOutSel.ToString)
    End Function

    Private Sub GetDefaults()
        'Initialize OutputSelections to True
        mOutputSelections.Clear()
        ' GetNames lists names in order of value, so the defaults run from
        ' TimeSeriesSeasonalExtract to OtherSummations.
        For Each strOutSelType As String In [Enum].GetNames(GetType(OutputSelectionType))
            mOutputSelections.Add(New OutputSelection(strOutSelType, True))
        Next
    End Sub

#Region "XML"

    Public Function AsXML() As XmlElement
        Dim elemOutputSelection As XmlElement = Nothing
        Dim xmlDocument As New XmlDocument

        elemOutputSelection = xmlDocument.CreateElement("OutputSelections")
        ' Flags are written as lowercase "true" or "false", which Convert.ToBoolean in SetFromXML
        ' reads back.
        elemOutputSelection.SetAttribute("enabled", Enabled.ToString().ToLower)

        For Each outSel In mOutputSelections
            Dim xmlOutputSelection As XmlElement = xmlDocument.CreateElement("OutputSelection")
            xmlOutputSelection.SetAttribute("name", outSel.Name)
            xmlOutputSelection.SetAttribute("enabled", outSel.Enabled.ToString.ToLower)
            elemOutputSelection.AppendChild(xmlOutputSelection.CloneNode(True))
        Next

        Return CType(elemOutputSelection.CloneNode(True), XmlElement)

    End Function

    Public Sub SetFromXML(elemOutputSelection As XmlElement)
        If Not IsNothing(elemOutputSelection) Then
            ' Convert.ToBoolean throws if an enabled attribute is absent or is not a boolean word.
            Enabled = Convert.ToBoolean(elemOutputSelection.GetAttribute("enabled"))
            mOutputSelections.Clear()
            ' Each child is read as an entry without checking its tag; a non-element child such as
            ' a comment fails the cast to XmlElement.
            For Each xmlOutSel As XmlElement In elemOutputSelection.ChildNodes
                mOutputSelections.Add(New OutputSelection(xmlOutSel.GetAttribute("name"), Convert.ToBoolean(xmlOutSel.GetAttribute("enabled"))))
            Next
        Else
            'Default is to incude all variables
            GetDefaults()
        End If
    End Sub

#End Region

    Public Function Clone() As Object Implements ICloneable.Clone
        'Set child properties
        Dim objClone As New OutputSelections

        With objClone
            .Enabled = Me.Enabled

            ' The new instance already holds defaults from its constructor, so they are cleared
            ' before the copies are added.
            .OutputSelection.Clear()
            For Each objOutSelection As OutputSelection In Me.OutputSelection
                ' Adds copies of the items, so changing Enabled on the clone leaves the original.
                .OutputSelection.Add(CType(objOutSelection.Clone, OutputSelection))
            Next

        End With

        Return objClone
    End Function
End Class

Public Class OutputSelection
    Implements ICloneable
    Public Sub New()
    End Sub
    Public Sub New(NameIn As String, EnabledIn As Boolean)
        Name = NameIn
        Enabled = EnabledIn
    End Sub
    Public Property Name As String = ""
    Public Property Enabled As Boolean = True

    Public Function Clone() As Object Implements ICloneable.Clone
        ' A shallow copy is enough because the only state is a String and a Boolean.
        Return Me.MemberwiseClone()
    End Function
End Class
