' Holds one custom menu: a name plus submenus keyed by each SubMenu's own Name, converted to and
' from XML. SetFromXML reads the name attribute and each SubMenu child element. AsXML writes a
' CustomMenu element holding every submenu's XML. Clone and SetFromXML store copies made by
' SubMenu.Clone, so submenus are not shared between instances.
Imports System.Xml

'--- Custom menubar menu
Public Class MenuCustom
    Implements ICloneable

#Region " Public properties "

    Public Property Name As String = "mnuFileSelectStyleSheets"
    Public Property Menus As New Dictionary(Of String, SubMenu)

#End Region

#Region " SetFromXML "

    Public Sub SetFromXML(ByVal eltMenu As XmlElement)
        Me.Name = eltMenu.GetAttribute("name")
        For Each eltSubMenu As XmlElement In eltMenu.SelectNodes("SubMenu")
            Dim subMenu As New SubMenu
            subMenu.SetFromXML(eltSubMenu)
            ' A later SubMenu element with the same name replaces the earlier one. Existing
            ' entries are not cleared first, so submenus absent from the XML are kept.
            If Not Me.Menus.ContainsKey(subMenu.Name) Then
                Me.Menus.Add(subMenu.Name, CType(subMenu.Clone(), SubMenu))
            Else
                Me.Menus.Item(subMenu.Name) = CType(subMenu.Clone(), SubMenu)
            End If
        Next
    End Sub

#End Region

#Region " AsXML "

    Public Function AsXML() As XmlElement
        Dim eltMenu As XmlElement = Nothing
        Dim xmldoc As New XmlDocument
        Try
            eltMenu = xmldoc.CreateElement("CustomMenu")
            eltMenu.SetAttribute("name", Me.Name)
            For Each subMenu As SubMenu In Me.Menus.Values
                ' The submenu element belongs to another XmlDocument, so it must be imported
                ' before AppendChild accepts it.
                eltMenu.AppendChild(xmldoc.ImportNode(subMenu.AsXML(), True))
            Next
        Catch ex As Exception
            Throw
        End Try
        Return eltMenu
    End Function

#End Region

#Region " Clone "

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim cloned As New MenuCustom
        cloned.Name = Me.Name
        For Each sName As String In Me.Menus.Keys
            ' Each submenu is cloned, so later changes to the copy leave this instance's submenus
            ' untouched.
            cloned.Menus.Add(sName, CType(Me.Menus.Item(sName).Clone(), SubMenu))
        Next
        Return cloned
    End Function

#End Region

End Class
