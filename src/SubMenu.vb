' Holds a named submenu whose MenuItem entries are keyed by each item's Name, and converts it to
' and from XML. SetFromXML reads the name attribute and every Items/Item child, storing a clone of
' each parsed item. AsXML builds a SubMenu element holding an Items element with each item's XML.
' Clone copies the name and clones each item, so the copy shares no items with the original.
Option Strict On
Imports System.ComponentModel.DataAnnotations
Imports System.Xml

Public Class SubMenu
    Implements ICloneable

    Sub New()
    End Sub
    Public Property Name As String = ""


    Public Property Items As Dictionary(Of String, MenuItem) = New Dictionary(Of String, MenuItem)

    Public Sub SetFromXML(eltMenu As XmlElement)
        Name = eltMenu.GetAttribute("name")
        For Each xmlItem As XmlElement In eltMenu.SelectNodes("Items/Item")
            Dim menuItem As New MenuItem
            menuItem.SetFromXML(xmlItem)
            ' Dictionary.Add throws on a repeated name, so duplicate item names stop loading
            ' partway; items already present are kept, not replaced.
            Items.Add(menuItem.Name, CType(menuItem.Clone, MenuItem))
        Next
    End Sub

    Public Function AsXML() As XmlElement
        Dim elemMenu As XmlElement = Nothing
        Dim elemItems As XmlElement = Nothing
        Dim xmlDocument As New XmlDocument

        Try

            elemMenu = xmlDocument.CreateElement("SubMenu")
            elemMenu.SetAttribute("name", Name)

            elemItems = xmlDocument.CreateElement("Items")
            For Each item In Items.Values
                ' ImportNode copies the item's element into this document, since a node can only
                ' be appended within the document that owns it.
                elemItems.AppendChild(xmlDocument.ImportNode(item.AsXML, True))
            Next
            elemMenu.AppendChild(xmlDocument.ImportNode(elemItems, True))

        Catch ex As Exception
            Throw ex
        End Try

        Return elemMenu
    End Function

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim clonedSubMenu As New SubMenu
        clonedSubMenu.Name = Name
        For Each item In Items.Values
            clonedSubMenu.Items.Add(item.Name, CType(item.Clone, MenuItem))
        Next
        Return clonedSubMenu
    End Function

End Class
