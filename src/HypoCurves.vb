''' <summary>
''' Holds point curves keyed by integer ID, where key -901 holds the default curve that both the
''' constructor and SetFromOptions seed. SetFromOptions rebuilds the dictionary from XML. Each
''' "item" child of the default element fills -901, and each "HypoCurve" child gets its own list
''' under its "ID" attribute. Each point is cloned into its list, and a missing attribute leaves
''' that field Nothing.
''' </summary>
Public Class HypoCurves

    Private mdictHypoCurves As New System.Collections.Generic.Dictionary(Of Integer, System.Collections.Generic.List(Of HypoPoint))

    Public Sub New()
        ' Seeds the default curve so key -901 exists before any options are loaded.
        mdictHypoCurves.Add(-901, New List(Of HypoPoint))

    End Sub

    Public Property bm() As System.Collections.Generic.Dictionary(Of Integer, System.Collections.Generic.List(Of HypoPoint))
        Get
            Return mdictHypoCurves
        End Get
        Set(ByVal Value As System.Collections.Generic.Dictionary(Of Integer, System.Collections.Generic.List(Of HypoPoint)))
            mdictHypoCurves = Value
        End Set
    End Property


    Public Sub SetFromOptions(elemDefaultCurve As Xml.XmlElement, elemCurves As Xml.XmlElement)
        ' Clearing first makes a load replace earlier curves rather than merge with them.
        Me.mdictHypoCurves.Clear()
        Me.mdictHypoCurves.Add(-901, New List(Of HypoPoint))
        For Each elemHypo As Xml.XmlElement In elemDefaultCurve.SelectNodes("item")
            Dim pt As New HypoPoint
            ' Invariant format means "0.5" parses the same whatever the machine's locale.
            If elemHypo.HasAttribute("flowfreq") Then pt.FlowFreq = Double.Parse(elemHypo.GetAttribute("flowfreq"), System.Globalization.NumberFormatInfo.InvariantInfo)
            If elemHypo.HasAttribute("value") Then pt.Value = Double.Parse(elemHypo.GetAttribute("value"), System.Globalization.NumberFormatInfo.InvariantInfo)
            Me.mdictHypoCurves(-901).Add(pt.Clone)
        Next

        For Each elemCurve As Xml.XmlElement In elemCurves.SelectNodes("HypoCurve")
            ' Add throws on a repeated ID or an ID of -901, and CInt throws if ID is missing or
            ' non-numeric.
            Me.mdictHypoCurves.Add(CInt(elemCurve.GetAttribute("ID")), New List(Of HypoPoint))
            For Each elemHypo As Xml.XmlElement In elemCurve.SelectNodes("item")
                Dim pt As New HypoPoint
                If elemHypo.HasAttribute("flowfreq") Then pt.FlowFreq = Double.Parse(elemHypo.GetAttribute("flowfreq"), System.Globalization.NumberFormatInfo.InvariantInfo)
                If elemHypo.HasAttribute("value") Then pt.Value = Double.Parse(elemHypo.GetAttribute("value"), System.Globalization.NumberFormatInfo.InvariantInfo)
                Me.mdictHypoCurves.Item(CInt(elemCurve.GetAttribute("ID"))).Add(pt.Clone)
            Next
        Next
    End Sub
End Class

Public Class HypoPoint
    Implements System.ICloneable

    Public Property FlowFreq As Double?
    Public Property Value As Double?

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim pt As New HypoPoint
        pt.FlowFreq = Me.FlowFreq
        pt.Value = Me.Value
        Return pt
    End Function
End Class
