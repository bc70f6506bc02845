' Group keeps a name and two separate ordered member lists, and a type string picks between them:
' "flowregimes", in any letter case, selects the flow-regime list, and any other string selects
' the relationship list. Members are loaded from and written to XML elements holding MemberID
' attributes. Internally each member is keyed by a fresh GUID, so one MemberID can appear more
' than once. Lookup, existence checks and deletion all scan the list by MemberID. Clone builds a
' new Group through AddMember, so the copy gets its own GroupMember objects and new keys.
Imports System.Xml
Imports System.Windows.Forms
Imports H5Assist
Imports System.Collections.Specialized

#Region "Groups"

Public Class Group
    Implements ICloneable

    Private mGroupName As String = ""
    ''' <summary>
    ''' Keys are GUID strings made in AddMember, not member IDs, so the dictionaries serve only for
    ''' insertion order and positional access.
    ''' </summary>
    Private mcolFlowRegimeGroupMembers As New OrderedDictionary
    Private mcolRelationshipGroupMembers As New OrderedDictionary

    ''' <summary>
    ''' Members are appended to whatever the selected list already holds, because the list is not
    ''' cleared first. A Member element without a MemberID attribute adds a member whose ID is the
    ''' empty string, since GetAttribute returns an empty string for a missing attribute.
    ''' </summary>
    Public Sub SetFromXML(ByVal strType As String, ByVal eltGroup As XmlElement)
        Dim eltMember As XmlElement
        Dim strID As String
        mGroupName = eltGroup.GetAttribute("Name")

        Dim nodelist As XmlNodeList = eltGroup.SelectNodes("GroupMembers/Member")
        ' The loop counts from 1, so the XmlNodeList position is i - 1.
        For i As Integer = 1 To nodelist.Count
            eltMember = CType(nodelist.Item(i - 1), XmlElement)
            If Len(eltMember.Name) > 0 Then
                strID = eltMember.GetAttribute("MemberID")
                Me.AddMember(strType, strID)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The element is created in a new XmlDocument of its own, so a caller must import it with
    ''' ImportNode before appending it to another document. If an error occurs, a message box is
    ''' shown and eltGroup is returned as it stands, which is either Nothing or a partly built
    ''' element.
    ''' </summary>
    Public Function AsXML(ByVal strType As String) As XmlElement
        Dim eltGroup As XmlElement = Nothing
        Try
            Dim eltMembers As XmlElement
            Dim eltMember As XmlElement

            'create our xml document with the root node
            Dim xmlDoc As New XmlDocument
            ' The root is named FlowRegimeGroup or RelationshipGroup here, but SetFromXML does not
            ' read the root name. There the list type comes only from its strType argument.
            If strType.ToLower = "flowregimes" Then
                eltGroup = xmlDoc.CreateElement("FlowRegimeGroup")
                eltGroup.SetAttribute("Name", mGroupName)

                eltMembers = eltGroup.AppendChild(xmlDoc.CreateElement("GroupMembers"))
                'get the members for the group...
                If Not IsNothing(mcolFlowRegimeGroupMembers) Then
                    For Each de As DictionaryEntry In mcolFlowRegimeGroupMembers
                        Dim g As GroupMember = CType(de.Value, GroupMember)
                        eltMember = eltMembers.AppendChild(xmlDoc.CreateElement("Member"))
                        eltMember.SetAttribute("MemberID", g.MemberID)
                    Next
                End If
            Else
                eltGroup = xmlDoc.CreateElement("RelationshipGroup")
                eltGroup.SetAttribute("Name", mGroupName)

                eltMembers = eltGroup.AppendChild(xmlDoc.CreateElement("GroupMembers"))
                'get the members for the group...
                If Not IsNothing(mcolRelationshipGroupMembers) Then
                    For Each de As DictionaryEntry In mcolRelationshipGroupMembers
                        Dim g As GroupMember = CType(de.Value, GroupMember)
                        eltMember = eltMembers.AppendChild(xmlDoc.CreateElement("Member"))
                        eltMember.SetAttribute("MemberID", g.MemberID)
                    Next
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Error in Group.AsXML " & ex.Message, Application.ProductName)
        End Try
        Return eltGroup
    End Function

    ''' <summary>
    ''' This is the default property, so group("flowregimes") returns the live dictionary, and any
    ''' change made through it changes this group.
    ''' </summary>
    Default Public ReadOnly Property GroupMembers(ByVal strtype As String) As OrderedDictionary
        Get
            If strtype.ToLower = "flowregimes" Then
                Return mcolFlowRegimeGroupMembers
            Else
                Return mcolRelationshipGroupMembers
            End If
        End Get
    End Property

    Public Property Name() As String
        Get
            Return mGroupName
        End Get
        Set(ByVal Value As String)
            mGroupName = Value
        End Set
    End Property

    ''' <summary>
    ''' The index starts at 1, so index 1 reads position 0. An index of 0 or past Count raises an
    ''' exception from OrderedDictionary.
    ''' </summary>
    Public ReadOnly Property MemberByIndex(ByVal strType As String, ByVal index As Integer) As GroupMember
        Get
            If strType.ToLower = "flowregimes" Then
                Return CType(mcolFlowRegimeGroupMembers.Item(index - 1), GroupMember)
            Else
                Return CType(mcolRelationshipGroupMembers.Item(index - 1), GroupMember)
            End If
        End Get
    End Property
    Public ReadOnly Property MemberCount(ByVal strType As String) As Integer
        Get
            If strType.ToLower = "flowregimes" Then
                Return mcolFlowRegimeGroupMembers.Count
            Else
                Return mcolRelationshipGroupMembers.Count
            End If
        End Get
    End Property

    Public Sub ClearMembers(ByVal strType As String)
        If strType.ToLower = "flowregimes" Then
            mcolFlowRegimeGroupMembers.Clear()
        Else
            mcolRelationshipGroupMembers.Clear()
        End If

    End Sub
    ''' <summary>
    ''' The scan stops at the first member whose MemberID equals ID. It returns False when the list
    ''' is empty.
    ''' </summary>
    Public Function MemberExist(ByVal strType As String, ByVal ID As String) As Boolean
        Dim bRet As Boolean = False
        Dim m As GroupMember
        If strType.ToLower = "flowregimes" Then
            For i As Integer = 0 To mcolFlowRegimeGroupMembers.Count - 1
                m = CType(mcolFlowRegimeGroupMembers(i), GroupMember)
                If (m.MemberID = ID) Then
                    bRet = True
                    Exit For
                End If
            Next
        Else
            'relationship
            For i As Integer = 0 To mcolRelationshipGroupMembers.Count - 1
                m = CType(mcolRelationshipGroupMembers(i), GroupMember)
                If (m.MemberID = ID) Then
                    bRet = True
                    Exit For
                End If
            Next
        End If


        Return bRet
    End Function
    ''' <summary>
    ''' Each call adds a new GUID key, so a duplicate ID is never rejected. Callers that need unique
    ''' IDs should check MemberExist first. The new member is returned so the caller can keep a
    ''' reference to it.
    ''' </summary>
    Public Function AddMember(ByVal strType As String, ByVal ID As String) As GroupMember
        Dim m As GroupMember = Nothing
        m = New GroupMember
        m.MemberID = ID
        If strType.ToLower = "flowregimes" Then
            mcolFlowRegimeGroupMembers.Add(System.Guid.NewGuid.ToString, m)
        Else
            mcolRelationshipGroupMembers.Add(System.Guid.NewGuid.ToString, m)
        End If
        Return m
    End Function

    ''' <summary>
    ''' The loop walks backwards so that RemoveAt does not shift positions still to be visited. It
    ''' removes every member with a matching ID and returns the count left. For example, with three
    ''' members of which two match, it returns 1.
    ''' </summary>
    Public Function DeleteMember(ByVal strType As String, ByVal ID As String) As Integer
        Dim m As GroupMember
        If strType.ToLower = "flowregimes" Then
            For i As Integer = mcolFlowRegimeGroupMembers.Count To 1 Step -1
                m = CType(mcolFlowRegimeGroupMembers(i - 1), GroupMember)
                If m.MemberID = ID Then mcolFlowRegimeGroupMembers.RemoveAt(i - 1)
            Next
            Return mcolFlowRegimeGroupMembers.Count
        Else
            For i As Integer = mcolRelationshipGroupMembers.Count To 1 Step -1
                m = CType(mcolRelationshipGroupMembers(i - 1), GroupMember)
                If m.MemberID = ID Then mcolRelationshipGroupMembers.RemoveAt(i - 1)
            Next
            Return mcolRelationshipGroupMembers.Count
        End If
    End Function

    Public Function Clone() As Object Implements System.ICloneable.Clone

        Dim g As New Group

        g.Name = Name

        For i As Integer = 0 To mcolFlowRegimeGroupMembers.Count - 1
            Dim k As GroupMember = CType(mcolFlowRegimeGroupMembers(i),
                                            GroupMember)

            g.AddMember("flowregimes", k.MemberID)
        Next
        For i As Integer = 0 To mcolRelationshipGroupMembers.Count - 1
            Dim k As GroupMember = CType(mcolRelationshipGroupMembers(i),
                                            GroupMember)

            ' The empty string goes through the Else branch of AddMember, which puts the copy into
            ' the relationship list.
            g.AddMember("", k.MemberID)
        Next

        Return g
    End Function
End Class

#End Region

#Region "Group Members"
Public Class GroupMember
    Property MemberID As String = ""
End Class

#End Region
