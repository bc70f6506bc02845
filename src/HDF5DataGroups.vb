''' <summary>
''' Holds in-memory descriptions of HDF5 content and import settings: table shapes, value
''' selections, flow-regime naming, compound flow-regime options with multivariate pairings, and a
''' tree of groups, datasets and attributes. Every class except CompoundFlowRegime implements
''' ICloneable. Classes whose properties are only strings, numbers, booleans and dates use
''' MemberwiseClone, while classes that hold lists or dictionaries build new collections so that a
''' copy does not share them with its source. HDF5Group clones recursively through its subgroups,
''' datasets and attributes. Compound flow-regime settings are loaded from XML by
''' CompoundFlowRegime.AsXML, which passes the same element on to MultivariateAnalysis.AsXML, and
''' that method fills Pairings.
''' </summary>
Public Class HDF5TimeSeriesTable

    Implements System.ICloneable

    Property Name As String = ""
    Property DataType As String = ""
    Property Units As String = ""
    Property Columns As Long = 0
    Property Rows As Long = 0
    Property TableType As String = "Single"

    ''' <summary>
    ''' Field-by-field copy; every property is a String or Long, so the copy and the original share
    ''' no collection.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Return Me.MemberwiseClone

    End Function


End Class


Public Class HDF5TimeSeriesValues

    Implements System.ICloneable

    Property TimeSeriesType As HDF5Import.TSType = HDF5Import.TSType.Instantaneous

    Property TimeSeriesTransformType As HDF5Import.TransFormType = HDF5Import.TransFormType.Mean
    Property ColumnRowsUseRows As Boolean = False
    Property ColumnRowsUseAll As Boolean = True
    Property ListSelectedColsRows As New List(Of Long)
    Property ColumnRowsStartOnColumnRowUse As Boolean = False
    Property ColumnRowsStartOnColumnRowValue As Long = 0
    Property MissingDataIdentifiers As New List(Of String)
    Property UseMissingDataIdentifiers As Boolean = False

    ''' <summary>
    ''' Copies each property by hand rather than using MemberwiseClone, because a memberwise copy
    ''' would leave both objects holding the same two List instances; here the clone gets its own
    ''' lists with the same elements in the same order, so adding to or removing from one list does
    ''' not affect the other.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Dim new_HDF5TimeSeriesValues As New HDF5TimeSeriesValues
        With new_HDF5TimeSeriesValues
            .TimeSeriesTransformType = Me.TimeSeriesTransformType
            .TimeSeriesType = Me.TimeSeriesType
            .ColumnRowsStartOnColumnRowUse = Me.ColumnRowsStartOnColumnRowUse
            .ColumnRowsStartOnColumnRowValue = Me.ColumnRowsStartOnColumnRowValue
            .ColumnRowsUseAll = Me.ColumnRowsUseAll
            .ColumnRowsUseRows = Me.ColumnRowsUseRows
            .UseMissingDataIdentifiers = Me.UseMissingDataIdentifiers

            For i As Integer = 0 To Me.MissingDataIdentifiers.Count - 1
                .MissingDataIdentifiers.Add(Me.MissingDataIdentifiers(i))
            Next

            For i As Integer = 0 To Me.ListSelectedColsRows.Count - 1
                .ListSelectedColsRows.Add(Me.ListSelectedColsRows(i))
            Next
        End With

        Return new_HDF5TimeSeriesValues
    End Function
End Class

Public Class HDF5FlowRegimeNaming

    Implements System.ICloneable

    Property Prefix As String = ""
    Property UseHDFLabelforSuffix As Boolean = True
    Property SuffixValue As Integer = 0
    Property UsePeriodOfRecordStarting As Boolean = False
    Property UsePeriodOfRecordEnding As Boolean = False
    ''' <summary>
    ''' Both date defaults read the clock when an instance is created, so on a fresh object the
    ''' ending date is about one day after the starting date.
    ''' </summary>
    Property PeriodOfRecordStarting As DateTime = Now
    Property PeriodOfRecordEnding As DateTime = DateAdd(DateInterval.Day, 1, Now)

    Property AssociateWithGroup As Boolean = False
    Property AssociateWithGroupID As Integer = 0
    Property AssociateWithGroupName As String = ""

    ''' <summary>
    ''' MemberwiseClone is enough here because no property holds a collection.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Return Me.MemberwiseClone

    End Function

End Class

Public Class CompoundFlowRegime
    Property IsApplyPairedDataSet As Boolean = False
    Property IsOutputTotalsForFlowRegime As Boolean = False
    Property IsReportParts As Boolean = False
    Property IsMultivariateAnalysis As Boolean = False
    Property MultivariateAnalysis As New MultivariateAnalysis

    ''' <summary>
    ''' Reads settings from the CompoundFlowRegimes child of the given element, and leaves
    ''' everything unchanged if that child is absent. The three required attributes must hold True
    ''' or False in any case; a missing attribute yields an empty string, which makes Boolean.Parse
    ''' throw.
    ''' </summary>
    Public Sub AsXML(ByVal xmlEcoValueSummation As System.Xml.XmlElement)
        If IsNothing(xmlEcoValueSummation.SelectSingleNode("CompoundFlowRegimes")) = False Then

            Dim xmlCompoundFlowRegimes As System.Xml.XmlElement = _
               xmlEcoValueSummation.SelectSingleNode("CompoundFlowRegimes")

            Me.IsApplyPairedDataSet = _
            Boolean.Parse(xmlCompoundFlowRegimes.GetAttribute("apply_paired_dataset"))

            Me.IsOutputTotalsForFlowRegime = _
            Boolean.Parse(xmlCompoundFlowRegimes.GetAttribute("output_totals"))
            Me.IsReportParts = _
            Boolean.Parse(xmlCompoundFlowRegimes.GetAttribute("report_parts"))

            ' multivariate_analysis is optional: when it is absent, IsMultivariateAnalysis and
            ' MultivariateAnalysis keep their current values; when it is present, the same
            ' CompoundFlowRegimes element is handed on so that MultivariateAnalysis can find its
            ' own child element.
            If xmlCompoundFlowRegimes.HasAttribute("multivariate_analysis") = True Then
                Me.IsMultivariateAnalysis = _
                Boolean.Parse(xmlCompoundFlowRegimes.GetAttribute("multivariate_analysis"))
                Me.MultivariateAnalysis.AsXML(xmlCompoundFlowRegimes)

            End If
        End If
    End Sub

End Class

Public Class MultivariateAnalysis
    Implements System.ICloneable
    Enum NumericalMethodType
        Product = 0
        ProductToNthRoot = 1
        Mean = 2
        Min = 3
    End Enum
    Property NumricalMethod As NumericalMethodType = NumericalMethodType.Product
    Property Pairings As New Pairings

    Public Sub AsXML(ByVal xmlCompoundFlowRegimes As System.Xml.XmlElement)
        ' Without a MultivariateAnalysis child element, this object is left exactly as it was.
        If IsNothing(xmlCompoundFlowRegimes.SelectSingleNode("MultivariateAnalysis")) = False Then
            Dim xmlMultivariateAnalysis As System.Xml.XmlElement = _
            xmlCompoundFlowRegimes.SelectSingleNode("MultivariateAnalysis")

            ' The attribute text goes through CInt and is cast with no range check, so "1" gives
            ' ProductToNthRoot, while "7" is stored as an enum value that has no name.
            Me.NumricalMethod = CType(CInt(xmlMultivariateAnalysis.GetAttribute("numerical_method")), NumericalMethodType)

            If IsNothing(xmlMultivariateAnalysis.SelectSingleNode("Pairings")) = False Then

                ' Old pairings are dropped only when a Pairings element exists, so the result
                ' replaces rather than merges. If an exception occurs partway through, only the
                ' entries read so far remain.
                Me.Pairings.FlowRegimes.Clear()

                For Each xmlFlowRegime As System.Xml.XmlElement In xmlMultivariateAnalysis.SelectNodes("Pairings/FlowRegime")
                    ' The attribute string is converted implicitly to Integer, and Add throws if
                    ' two FlowRegime elements share the same ID_FR.
                    Dim currentFRID As Integer = xmlFlowRegime.GetAttribute("ID_FR")
                    Me.Pairings.FlowRegimes.Add(currentFRID, New Dictionary(Of Integer, Integer))

                    For Each xmlPairing As System.Xml.XmlElement In xmlFlowRegime.SelectNodes("Pairing")
                        ' Each Pairing maps its ID_FR to its ID_Rel under the current flow regime.
                        ' For example, a Pairing with ID_FR="4" and ID_Rel="2" inside the
                        ' FlowRegime with ID_FR="1" gives FlowRegimes(1)(4) = 2. A repeated ID_FR
                        ' within one FlowRegime makes Add throw.
                        Me.Pairings.FlowRegimes(currentFRID).Add(xmlPairing.GetAttribute("ID_FR"), xmlPairing.GetAttribute("ID_Rel"))
                    Next
                Next


            End If

        End If

    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim newMultivariateAnalysis As New MultivariateAnalysis
        newMultivariateAnalysis.NumricalMethod = Me.NumricalMethod


        'DEEP CLONE ON PAIRINGS
        newMultivariateAnalysis.Pairings = DirectCast(Me.Pairings.Clone(), Pairings)

        Return newMultivariateAnalysis
    End Function
End Class

Public Class Pairings
    Implements System.ICloneable
    Property FlowRegimes As New Dictionary(Of Integer, Dictionary(Of Integer, Integer)) 'FR ID Key> selected FR pairings by ID and releationship
    ''' <summary>
    ''' Builds a new inner dictionary for every outer key, so editing a clone's pairings never
    ''' changes the source; the integer keys and values are copied directly.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim newPairings As New Pairings

        'DEEP CLONE

        For Each pairedFlowRegime As Integer In Me.FlowRegimes.Keys
            Dim currentPairings As New Dictionary(Of Integer, Integer)

            For Each relatedFlowRegime As Integer In Me.FlowRegimes(pairedFlowRegime).Keys
                currentPairings.Add(relatedFlowRegime, Me.FlowRegimes(pairedFlowRegime)(relatedFlowRegime))
            Next

            newPairings.FlowRegimes.Add(pairedFlowRegime, currentPairings)
        Next

        Return newPairings
    End Function
End Class

Public Class HDF5Group

    Implements System.ICloneable

    Property Path As String = ""
    Property Attributes As New List(Of HDF5Attribute)
    Property Datasets As New List(Of HDF5Dataset)
    Property Group As New List(Of HDF5Group)

    ''' <summary>
    ''' The recursion through Group copies the whole subtree of groups together with their datasets
    ''' and attributes, so no list in the clone is shared with the original.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Dim Newg As New HDF5Group

        With Newg
            .Path = Me.Path
            For Each att In Me.Attributes
                .Attributes.Add(CType(att.Clone, HDF5Attribute))
            Next
            For Each newgrp In Me.Group
                .Group.Add(CType(newgrp.Clone, HDF5Group))
            Next
            For Each ds In Me.Datasets
                .Datasets.Add(CType(ds.Clone, HDF5Dataset))
            Next
        End With

        Return Newg

    End Function
End Class
Public Class HDF5Dataset

    Implements System.ICloneable

    Property Attributes As New List(Of HDF5Attribute)

    Property Path As String = ""
    Property Rows As Long = 0
    ''' <summary>
    ''' Cols defaults to 1 while Rows defaults to 0, so a new dataset describes a single column with
    ''' no rows.
    ''' </summary>
    Property Cols As Long = 1
    Property DataType As String = ""

    ''' <summary>
    ''' Rebuilds the attribute list from clones of each attribute; the other properties are plain
    ''' values and are assigned directly.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone

        Dim Newd As New HDF5Dataset

        With Newd
            .Path = Me.Path
            .Rows = Me.Rows
            .Cols = Me.Cols
            .DataType = Me.DataType

            For Each att In Me.Attributes
                .Attributes.Add(CType(att.Clone, HDF5Attribute))
            Next
        End With

        Return Newd

    End Function
End Class

Public Class HDF5Attribute

    Implements System.ICloneable

    Property Name As String = ""
    Property DataType As String = ""
    Property Values As String = ""


    ''' <summary>
    ''' MemberwiseClone is enough here because all three properties are Strings.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone

    End Function

End Class
