' Represents a single menu entry with name, type, text, value and checked state, stored as
' attributes of an Item element. SetFromXML and AsXML mirror each other, so an element written by
' AsXML reads back into an equal item.
Imports System.Xml

Public Class MenuItem
    Implements ICloneable

#Region " Public properties "

    Public Enum EFMMenuType
        StaticMenuItem = 0
        CustomMenuItem = 1
    End Enum
    Public Property Name As String
    Public Property Type As EFMMenuType
    Public Property Text As String
    Public Property Value As String
    Public Property IsChecked As Boolean = False

#End Region

#Region " SetFromXML "

    Public Sub SetFromXML(ByVal eltMenuitem As XmlElement)
        Try
            Me.Name = eltMenuitem.GetAttribute("name")
            ' CInt throws on non-numeric text. An integer outside the enum is still stored without
            ' error, because CType does not check enum membership.
            Me.Type = CType(CInt(eltMenuitem.GetAttribute("type")), EFMMenuType)
            Me.Text = eltMenuitem.GetAttribute("text")
            Me.Value = eltMenuitem.GetAttribute("value")
            ' Boolean.Parse accepts only "true" or "false", ignoring case, and throws
            ' FormatException on any other text.
            Me.IsChecked = Boolean.Parse(eltMenuitem.GetAttribute("ischecked"))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region " AsXML "

    Public Function AsXML() As XmlElement
        Dim eltItem As XmlElement = Nothing
        Dim xmldoc As New XmlDocument
        Try
            eltItem = xmldoc.CreateElement("Item")
            eltItem.SetAttribute("name", Me.Name)
            ' The enum is written as its number, so CustomMenuItem becomes "1", which matches what
            ' SetFromXML parses back.
            eltItem.SetAttribute("type", Convert.ToInt32(Me.Type).ToString)
            eltItem.SetAttribute("text", Me.Text)
            eltItem.SetAttribute("value", Me.Value)
            ' True.ToString gives "True", which is lowered to "true".
            eltItem.SetAttribute("ischecked", Me.IsChecked.ToString.ToLower)
        Catch ex As Exception
            Throw ex
        End Try
        Return eltItem
    End Function

#End Region

#Region " Clone "

    Public Function Clone() As Object Implements ICloneable.Clone
        ' A shallow copy is enough here, because every member is either an immutable string or a
        ' value type.
        Return Me.MemberwiseClone
    End Function

#End Region

End Class
