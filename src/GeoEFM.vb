' Holds a project's XML-backed settings: small value classes for tags and combo relationships that
' read from and write to XmlElements, and a GeoEFM wrapper around a GeoEFM node. Before GeoEFM's
' lookup functions are called, its node must be set through CreateNew or GeoEFMNode and then a
' regime chosen through CurrentFlowRegime, because each lookup queries relative to that
' flow-regime node. Each lookup returns a deep copy of the matching element, or a newly built
' default element when nothing matches, so callers can edit the result without touching the stored
' tree. ProjComboRel keeps a primary layer name plus an ordered collection of connected layers,
' and its rename and delete methods keep the two consistent.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports System.Collections.Specialized
Imports System.Windows.Forms

Public Class ProjectTag
    Implements ICloneable

    Public Property Name As String = ""
    Public Property ID As Integer = 0

    Public Sub New()

    End Sub
    ''' <summary>
    ''' A Nothing element leaves both properties unchanged. ID is replaced only when the attribute
    ''' exists and is numeric, so ID="abc" keeps the previous value. Name is always overwritten, and
    ''' GetAttribute yields an empty string when the attribute is absent.
    ''' </summary>
    Public Sub SetFromXML(ByVal eltProjTag As XmlElement)
        If ((IsNothing(eltProjTag) = False)) Then
            If eltProjTag.HasAttribute("ID") AndAlso (IsNumeric(eltProjTag.GetAttribute("ID"))) Then
                Me.ID = Convert.ToInt32(eltProjTag.GetAttribute("ID"))
            End If
            Me.Name = eltProjTag.GetAttribute("Name")
        End If
    End Sub
    ''' <summary>
    ''' The element belongs to a new throwaway XmlDocument, so a caller must import it into its own
    ''' document before appending it there.
    ''' </summary>
    Public Function AsXML() As XmlElement
        Dim eltProjectTag As XmlElement = Nothing
        Dim xmlDoc As XmlDocument = New XmlDocument
        eltProjectTag = xmlDoc.CreateElement("ProjectTag")
        With eltProjectTag
            .SetAttribute("ID", Me.ID.ToString)
            .SetAttribute("Name", Me.Name)
        End With
        Return eltProjectTag
    End Function
    ''' <summary>
    ''' A memberwise copy is enough here because both members are a String and an Integer.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
Public Class GeoQueryTag
    Implements ICloneable

    Public Property Name As String = ""
    Public Property TagDescription As String = ""
    Public Property QueryESRI As String = ""
    Public Property ID As Integer

    Public Sub New()

    End Sub
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
Public Class GeoEFM
    ''' <summary>
    ''' Root of the model; CreateNew, RenameElements and the flow-regime selection all start from
    ''' this node.
    ''' </summary>
    Private mGeoEFMNode As XmlNode
    ''' <summary>
    ''' Scratch element shared by RenameElements and DefaultGeoNode; it holds no state between
    ''' calls.
    ''' </summary>
    Private melt As XmlElement
    Private _dom As XmlDocument = Nothing
    Private mFlowRegime As String = ""
    ''' <summary>
    ''' Context node for the relative "./" searches in the lookup functions. CurrentFlowRegime and
    ''' RenameElements set it, and it stays Nothing until one of them runs.
    ''' </summary>
    Private mFlowRegimeNode As XmlNode

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Serves as the factory for CreateNew's root and for the default elements. Those elements are
    ''' created but never appended to this document, so they stay detached.
    ''' </summary>
    Private Property dom() As XmlDocument
        Get
            'lazy instantiation
            If _dom Is Nothing Then _dom = New XmlDocument
            Return _dom
        End Get
        Set(ByVal value As XmlDocument)
            _dom = value
        End Set
    End Property
    Public Sub CreateNew()
        mGeoEFMNode = dom.CreateElement("GeoEFM")

    End Sub
    Public Property GeoEFMNode() As XmlNode
        Get
            GeoEFMNode = mGeoEFMNode
        End Get
        Set(ByVal value As XmlNode)
            mGeoEFMNode = value
        End Set
    End Property
    Public Property CurrentFlowRegime() As String
        Get
            CurrentFlowRegime = mFlowRegime
        End Get
        Set(ByVal value As String)
            mFlowRegime = value

            ' The absolute "//" path searches the whole tree that holds mGeoEFMNode, matching on
            ' the text of an Identifier child; for example "Low" matches a FlowRegime whose
            ' Identifier element contains Low.
            mFlowRegimeNode = mGeoEFMNode.SelectSingleNode("//FlowRegime[Identifier='" & value & "']")
            If (mFlowRegimeNode Is Nothing) Then
                ' When no regime matches, an empty FlowRegimes element is appended and becomes
                ' current, so later lookups find nothing and return defaults. mGeoEFMNode must
                ' already be set or this line fails with a NullReferenceException.
                mFlowRegimeNode = mGeoEFMNode.AppendChild(mGeoEFMNode.OwnerDocument.CreateElement("FlowRegimes"))
            End If
        End Set

    End Property
    ''' <summary>
    ''' The kind of element to rename is chosen by strElementName through SearchString. A FlowRegime
    ''' gets new text in its first child; every other kind gets a new Name attribute. If mGeoEFMNode
    ''' is not set, nothing happens.
    ''' </summary>
    Public Sub RenameElements(ByVal strElementName As String, ByVal strOldValue As String, ByVal strNewValue As String)
        If mGeoEFMNode Is Nothing Then
            Exit Sub
        End If
        Dim eltList As XmlNodeList = mGeoEFMNode.SelectNodes(SearchString(strElementName, strOldValue))
        If strElementName = "FlowRegime" Then
            For Each eltFlowRegime As XmlNode In eltList
                ' Only the first child is rewritten, so the Identifier must be the FlowRegime's
                ' first child for the rename to change the value that was matched.
                eltFlowRegime.FirstChild.InnerText = strNewValue
            Next
        Else
            For Each eltFlowRegime As XmlNode In eltList
                melt = CType(eltFlowRegime, XmlElement)
                melt.SetAttribute("Name", strNewValue)
            Next
        End If
        ' Afterwards the context moves to the first FlowRegime in the document while mFlowRegime
        ' keeps its old text, so a caller needing a specific regime should set CurrentFlowRegime
        ' again.
        mFlowRegimeNode = mGeoEFMNode.SelectSingleNode("//FlowRegime")
    End Sub
    Private Function SearchString(ByRef strElementName As String, ByRef strValue As String) As String
        Dim strSearchString As String = String.Empty
        Select Case strElementName
            Case "FlowRegime"
                strSearchString = "//FlowRegimes/FlowRegime[Identifier='" & strValue & "']"
            Case "Relationship"
                strSearchString = "//Relationship[@Name='" & strValue & "']"
            Case "Tag"
                strSearchString = "//Tag[@Name='" & strValue & "']"
            Case "ComboRelationship"
                strSearchString = "//ComboRelationships/ComboRelationship[@Name='" & strValue & "']"
            Case "PrimaryLayer"
                strSearchString = "//ComboRelationship/PrimaryLayer[@Name='" & strValue & "']"
            Case "ConnectedLayer"
                strSearchString = "//ConnectedLayers/ConnectedLayer[@Name='" & strValue & "']"
        End Select
        Return (strSearchString)
    End Function
    Public Function TagNode(ByVal strRelationship As String, ByVal strTagName As String, ByVal intTagID As Integer) As XmlNode
        TagNode = Nothing

        Dim strSearch As String = "./Relationships/Relationship[@Name='" & _
              strRelationship & "']/Tags/Tag[@ID='" & intTagID & "']"
        TagNode = mFlowRegimeNode.SelectSingleNode(strSearch)

        If (TagNode Is Nothing) = True Then
            TagNode = DefaultGeoNode("Tag", strTagName, intTagID)

        Else
            ' The deep clone has no parent, so edits to the returned node do not reach the stored
            ' model until the caller writes them back.
            TagNode = TagNode.CloneNode(True)
        End If

    End Function
    Public Function ComboRelResultNode(ByVal strComboRelationship As String) As XmlNode
        ComboRelResultNode = Nothing
        Dim strSearch As String = "./ComboRelationships/ComboRelationship[@Name='" & _
                                  strComboRelationship & "']/Result"
        ComboRelResultNode = mFlowRegimeNode.SelectSingleNode(strSearch)
        If (ComboRelResultNode Is Nothing) = True Then
            ' The default gets ID 0 and a derived name; for example, combo "Mix" gives "Mix
            ' Result".
            ComboRelResultNode = DefaultGeoNode("Result", strComboRelationship & " Result")
        Else
            ComboRelResultNode = ComboRelResultNode.CloneNode(True)
        End If

    End Function
    Public Function ComboRelOtherMapsNode(ByVal strComboRelationship As String) As XmlNode
        ComboRelOtherMapsNode = Nothing
        Dim strSearch As String = "./ComboRelationships/ComboRelationship[@Name='" & _
                                  strComboRelationship & "']/OtherMaps"
        ComboRelOtherMapsNode = mFlowRegimeNode.SelectSingleNode(strSearch)
        If (ComboRelOtherMapsNode Is Nothing) = True Then
            ' Unlike the other lookups, the default here is a bare OtherMaps element with no
            ' attributes or children.
            ComboRelOtherMapsNode = dom.CreateElement("OtherMaps")
        Else
            ComboRelOtherMapsNode = ComboRelOtherMapsNode.CloneNode(True)
        End If
    End Function
    Public Function RelOtherMapsNode(ByVal strRelationship As String) As XmlNode
        RelOtherMapsNode = Nothing
        Dim strSearch As String = "./Relationships/Relationship[@Name='" & _
                                  strRelationship & "']/OtherMaps"
        RelOtherMapsNode = mFlowRegimeNode.SelectSingleNode(strSearch)
        If (RelOtherMapsNode Is Nothing) = True Then
            ' The same bare-element default as ComboRelOtherMapsNode, but searched under
            ' Relationships.
            RelOtherMapsNode = dom.CreateElement("OtherMaps")
        Else
            RelOtherMapsNode = RelOtherMapsNode.CloneNode(True)
        End If
    End Function
    Public Function PrimaryLayerNode(ByVal strComboRelationship As String, ByVal strPrimaryLayerName As String) As XmlNode
        PrimaryLayerNode = Nothing
        ' Both the combo relationship name and the layer name must match for the stored node to be
        ' used.
        Dim str As String = "./ComboRelationships/ComboRelationship[@Name='" & strComboRelationship &
                            "']/PrimaryLayer[@Name='" & strPrimaryLayerName & "']"
        PrimaryLayerNode = mFlowRegimeNode.SelectSingleNode(str)
        If (PrimaryLayerNode Is Nothing) = True Then
            PrimaryLayerNode = DefaultGeoNode("PrimaryLayer", strPrimaryLayerName)
        Else
            PrimaryLayerNode = PrimaryLayerNode.CloneNode(True)
        End If
    End Function
    Public Function ConnectedLayerNode(ByVal strComboRelationship As String, ByVal strConnectedLayerName As String) As XmlNode
        ConnectedLayerNode = Nothing
        ' The connected layer is found through the ConnectedLayers list of the named combo
        ' relationship in the current regime.
        Dim str As String = "./ComboRelationships/ComboRelationship[@Name='" & strComboRelationship &
                            "']/ConnectedLayers/ConnectedLayer[@Name='" & strConnectedLayerName & "']"
        ConnectedLayerNode = mFlowRegimeNode.SelectSingleNode(str)
        If (ConnectedLayerNode Is Nothing) = True Then
            ConnectedLayerNode = DefaultGeoNode("ConnectedLayer", strConnectedLayerName)
        Else
            ConnectedLayerNode = ConnectedLayerNode.CloneNode(True)
        End If
    End Function
    ''' <summary>
    ''' Builds an element of the form &lt;strNodeName ID Name&gt; with empty Filename, Path and
    ''' DisplayProperties children. melt walks down to each child in turn and back up through
    ''' ParentNode, so the last ParentNode is the new element itself.
    ''' </summary>
    Private Function DefaultGeoNode(ByVal strNodeName As String, _
                                    ByVal strName As String, Optional ByVal intID As Integer = 0) As XmlNode
        melt = dom.CreateElement(strNodeName)
        melt.SetAttribute("ID", intID.ToString)
        melt.SetAttribute("Name", strName)
        ' AppendChild returns the appended child, so melt now points at Filename, and the
        ' following lines reach siblings through its parent.
        melt = CType(melt.AppendChild(dom.CreateElement("Filename")), XmlElement)
        melt.InnerText = ""
        melt = CType(melt.ParentNode.AppendChild(dom.CreateElement("Path")), XmlElement)
        melt.InnerText = ""
        melt = CType(melt.ParentNode.AppendChild(dom.CreateElement("DisplayProperties")), XmlElement)
        melt.InnerText = ""
        DefaultGeoNode = melt.ParentNode
    End Function
End Class
''' <summary>
''' A name and action pair stored in ProjComboRel's collection; its Friend constructor means outside
''' code obtains one through AddNewConnectedLayer.
''' </summary>
Public Class ProjConnectedLayer
    Public Property Action As String = ""
    Public Property Name As String = ""

    Friend Sub New()

    End Sub
End Class
Public Class ProjComboRel
    Private mID As Integer 'The ID
    Private mPrimaryLayer As String = "" 'The primary layer name
    ''' <summary>
    ''' Keys are fresh GUID strings, so all access in this class is by position and duplicate layer
    ''' names are allowed.
    ''' </summary>
    Private mcolConnectedLayers As OrderedDictionary 'Collection of Connected layer names and Actions
    Private mProjComboRelName As String = "" 'Project Combo Relationship Name


    ''' <summary>
    ''' Connected layers are appended to whatever the collection already holds, so loading twice
    ''' duplicates them. A ProjectPrimaryLayer child is required, because GetAttribute is called on
    ''' it without a Nothing check.
    ''' </summary>
    Public Sub SetFromXML(ByVal eltProjCR As XmlElement)
        Dim strConnectLayer As String
        Dim strAction As String
        Dim eltPrimaryLayer As XmlElement
        Dim eltConnectLayer As XmlElement
        Dim eltLayers As XmlNodeList

        If ((IsNothing(eltProjCR) = False)) Then
            If eltProjCR.HasAttribute("ID") AndAlso (IsNumeric(eltProjCR.GetAttribute("ID"))) Then
                mID = Convert.ToInt32(eltProjCR.GetAttribute("ID"))
            End If
            mProjComboRelName = eltProjCR.GetAttribute("Name")

            eltPrimaryLayer = CType(eltProjCR.SelectSingleNode("ProjectPrimaryLayer"), XmlElement)
            mPrimaryLayer = eltPrimaryLayer.GetAttribute("Name")

            eltLayers = eltProjCR.SelectNodes("ProjectConnectedLayers/ProjectConnectedLayer")
            For i As Integer = 1 To eltLayers.Count
                eltConnectLayer = CType(eltLayers.Item(i - 1), XmlElement)
                If (eltConnectLayer.Name.Trim.Length > 0) Then
                    strConnectLayer = eltConnectLayer.GetAttribute("Name")
                    strAction = eltConnectLayer.GetAttribute("Action")
                    AddNewConnectedLayer(strConnectLayer, strAction)
                End If
            Next
        End If


    End Sub
    Public Function AsXML() As XmlElement
        Dim eltProjectCR As XmlElement = Nothing
        Dim eltPrimaryLayers As XmlElement
        Dim eltConnectedLayer As XmlElement
        Dim eltConnectedLayers As XmlElement
        Dim xmlDoc As XmlDocument

        Try

            xmlDoc = New XmlDocument
            eltProjectCR = xmlDoc.CreateElement("ProjectComboRelationship")
            eltProjectCR.SetAttribute("ID", mID.ToString)
            eltProjectCR.SetAttribute("Name", mProjComboRelName)
            eltPrimaryLayers = CType(eltProjectCR.AppendChild(xmlDoc.CreateElement("ProjectPrimaryLayer")), XmlElement)
            eltPrimaryLayers.SetAttribute("Name", mPrimaryLayer)
            eltConnectedLayers = CType(eltProjectCR.AppendChild(xmlDoc.CreateElement("ProjectConnectedLayers")), XmlElement)
            For i As Integer = 1 To mcolConnectedLayers.Count
                eltConnectedLayer = CType(eltConnectedLayers.AppendChild(xmlDoc.CreateElement("ProjectConnectedLayer")), XmlElement)
                ' With Option Strict Off, .Name and .Action are late-bound on the value that the
                ' OrderedDictionary integer indexer returns by position.
                eltConnectedLayer.SetAttribute("Name", mcolConnectedLayers(i - 1).Name)
                eltConnectedLayer.SetAttribute("Action", mcolConnectedLayers(i - 1).Action)
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return (eltProjectCR)

    End Function
    ''' <summary>
    ''' Returns the live collection, so changes made through it alter this object.
    ''' </summary>
    Public ReadOnly Property ProjConnectedLayers() As OrderedDictionary
        Get
            ProjConnectedLayers = mcolConnectedLayers
        End Get
    End Property
    Public Property Name() As String
        Get
            Name = mProjComboRelName
        End Get
        Set(ByVal Value As String)
            mProjComboRelName = Value
        End Set
    End Property
    ''' <summary>
    ''' The index is 1-based: index 1 reads position 0. An index of 0, or one above
    ''' ConnectedLayerCount, makes the OrderedDictionary throw ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property ConnectedLayerByIndex(ByVal index As Integer) As ProjConnectedLayer
        Get
            ConnectedLayerByIndex = CType(mcolConnectedLayers(index - 1), ProjConnectedLayer)
        End Get
    End Property
    Public ReadOnly Property ConnectedLayerCount() As Integer
        Get
            Return mcolConnectedLayers.Count
        End Get
    End Property
    Public Property PrimaryLayerName() As String
        Get
            PrimaryLayerName = mPrimaryLayer
        End Get
        Set(ByVal Value As String)
            mPrimaryLayer = Value
        End Set
    End Property
    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    ''' <summary>
    ''' The collection is created here because SetFromXML, AsXML and the count and index members all
    ''' use it without a Nothing check.
    ''' </summary>
    Friend Sub New()
        mcolConnectedLayers = New OrderedDictionary
    End Sub
    Public Function AddNewConnectedLayer(ByVal Name As String, ByVal Action As String) As ProjConnectedLayer


        AddNewConnectedLayer = Nothing

        Dim newConnectedLayer As ProjConnectedLayer = New ProjConnectedLayer
        newConnectedLayer.Name = Name
        newConnectedLayer.Action = Action
        ' Each add gets a new GUID key, so the same name can be added any number of times.
        mcolConnectedLayers.Add(System.Guid.NewGuid.ToString, newConnectedLayer)

        Return (newConnectedLayer)

    End Function
    ''' <summary>
    ''' Both the primary name and every connected layer with exactly the old name are changed.
    ''' </summary>
    Public Sub RenameLayer(ByVal OldName As String, ByVal NewName As String)

        If mPrimaryLayer = OldName Then
            mPrimaryLayer = NewName
        End If
        For Each theItem As ProjConnectedLayer In mcolConnectedLayers.Values
            If theItem.Name = OldName Then
                theItem.Name = NewName
            End If
        Next

    End Sub
    ''' <summary>
    ''' For example, with primary A and connected B, C, B: DeleteLayer("B") leaves C and returns 1,
    ''' while DeleteLayer("A") clears the primary and all connected layers and returns 0.
    ''' </summary>
    Public Function DeleteLayer(ByVal Name As String) As Integer

        'Delete the primary layer if it matches name
        If mPrimaryLayer = Name Then
            mPrimaryLayer = ""
            For i As Integer = mcolConnectedLayers.Count To 1 Step -1
                mcolConnectedLayers.RemoveAt(i - 1)
            Next
        End If

        ' The loop walks backward so that RemoveAt does not shift entries that have not been
        ' visited yet.
        For i As Integer = mcolConnectedLayers.Count To 1 Step -1
            Dim theItem As ProjConnectedLayer = CType(mcolConnectedLayers(i - 1), ProjConnectedLayer)
            If theItem.Name = Name Then
                mcolConnectedLayers.RemoveAt(i - 1)
            End If
        Next

        Return (mcolConnectedLayers.Count)

    End Function
End Class
