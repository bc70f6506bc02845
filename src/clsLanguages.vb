' Reads language entries from the child elements of an XML element into a dictionary sorted by
' upper-cased name, and writes them back out as a Languages element with one Language child per
' entry. clsLanguage holds one entry's file names, culture and three flags, and a copy of it is
' stored on load. GeoQueryTags keeps GeoQueryTag objects in insertion order under fresh GUID keys,
' with 1-based positional access, lookup and removal by name, and a comma-separated list of names.
Option Explicit On

Public Class clsLanguages

    Property Languages As New SortedDictionary(Of String, clsLanguage)

    Sub SetFromXML(eltLanguages As Xml.XmlElement)

        For Each eltLanguage As Xml.XmlElement In eltLanguages.ChildNodes
            If Not eltLanguage.HasAttribute("name") Then
                Continue For
            End If
            Dim strLanguageName As String = eltLanguage.GetAttribute("name")
            ' This check uses the name as written, but entries are stored under the upper-cased
            ' name, so a repeat that differs only in case gets past here and is dropped at the
            ' later check; for example, a second "English" after "English" leaves the first one in
            ' place.
            If Languages.ContainsKey(strLanguageName) Then
                Continue For
            End If
            Dim LanguageTarget As New clsLanguage

            LanguageTarget.Name = eltLanguage.GetAttribute("name")
            If eltLanguage.HasAttribute("language_file") Then
                LanguageTarget.LanguageFile = eltLanguage.GetAttribute("language_file")
            End If
            If eltLanguage.HasAttribute("quick_start_guide_file") Then
                LanguageTarget.QuickStartGuideFile = eltLanguage.GetAttribute("quick_start_guide_file")
            End If
            If eltLanguage.HasAttribute("demonstration_project") Then
                LanguageTarget.DemonstrationProject = eltLanguage.GetAttribute("demonstration_project")
            End If
            If eltLanguage.HasAttribute("language_culture") Then
                LanguageTarget.LanguageCulture = eltLanguage.GetAttribute("language_culture")
            End If
            If eltLanguage.HasAttribute("is_selected") Then
                ' TryParse accepts "true" or "false" in any case; any other text writes False back
                ' through the property, the same as its default.
                Boolean.TryParse(eltLanguage.GetAttribute("is_selected"), LanguageTarget.IsSelected)
            End If
            If eltLanguage.HasAttribute("is_associated") Then
                Boolean.TryParse(eltLanguage.GetAttribute("is_associated"), LanguageTarget.IsAssociated)
            End If
            If eltLanguage.HasAttribute("is_default") Then
                Boolean.TryParse(eltLanguage.GetAttribute("is_default"), LanguageTarget.IsDefault)
            End If
            If Not Languages.ContainsKey(LanguageTarget.Name.ToUpper()) Then
                ' The key is upper-cased while Name keeps its original casing, and the sorted
                ' order, which AsXML follows, is by key. The clone is the object that is stored.
                Languages.Add(LanguageTarget.Name.ToUpper(), CType(LanguageTarget.Clone(), clsLanguage))
            End If
        Next

    End Sub

    Function AsXML() As Xml.XmlElement

        Dim eltLanguages As Xml.XmlElement = Nothing
        Dim XMLDoc As New Xml.XmlDocument
        Dim eltLanguage As Xml.XmlElement = Nothing
        Try
            eltLanguages = XMLDoc.CreateElement("Languages")
            For Each LanguageTarget As clsLanguage In Languages.Values
                eltLanguage = XMLDoc.CreateElement("Language")
                eltLanguage.SetAttribute("name", LanguageTarget.Name)
                eltLanguage.SetAttribute("language_file", LanguageTarget.LanguageFile)
                eltLanguage.SetAttribute("quick_start_guide_file", LanguageTarget.QuickStartGuideFile)
                eltLanguage.SetAttribute("demonstration_project", LanguageTarget.DemonstrationProject)
                eltLanguage.SetAttribute("language_culture", LanguageTarget.LanguageCulture)
                ' Lower-case "true"/"false" is written, and SetFromXML parses it back.
                eltLanguage.SetAttribute("is_selected", LanguageTarget.IsSelected.ToString.ToLower)
                eltLanguage.SetAttribute("is_associated", LanguageTarget.IsAssociated.ToString.ToLower)
                eltLanguage.SetAttribute("is_default", LanguageTarget.IsDefault.ToString.ToLower)
                ' The appended node is a copy, so reusing eltLanguage on the next pass doesn't
                ' change the children already added.
                eltLanguages.AppendChild(XMLDoc.ImportNode(eltLanguage.CloneNode(True), True))
            Next
            Return eltLanguages
        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class

Public Class clsLanguage
    Implements ICloneable

    Property Name As String = ""
    Property LanguageFile As String = ""
    Property QuickStartGuideFile As String = ""
    Property DemonstrationProject As String = ""
    ''' <summary>
    ''' An entry whose XML has no language_culture attribute keeps "None".
    ''' </summary>
    Property LanguageCulture As String = "None"
    Property IsAssociated As Boolean = False
    Property IsSelected As Boolean = False
    Property IsDefault As Boolean = False

    Public Function Clone() As Object Implements ICloneable.Clone
        ' Every member is a String or a Boolean, so a shallow copy gives an object that can be
        ' changed without affecting the source.
        Return Me.MemberwiseClone
    End Function

End Class

Public Class GeoQueryTags
    Implements IEnumerable

    Public Sub Add(ByRef NewTag As GeoQueryTag)
        ' Each call gets a new GUID key, so the same tag, or several tags with the same name, can
        ' be added more than once. Keys are never used for lookup.
        mCol.Add(System.Guid.NewGuid().ToString(), NewTag)
    End Sub
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Integer) As GeoQueryTag
        Get
            ' The index is 1-based: 1 maps to position 0 of the OrderedDictionary. A value outside
            ' 1..Count throws.
            Return CType(mCol(vntIndexKey - 1), GeoQueryTag)
        End Get
    End Property
    Public Sub Clear()
        If Not IsNothing(mCol) Then
            mCol.Clear()
        End If
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mCol.GetEnumerator()
    End Function

    '  key is the Name of the Tag contained in the collection
    Public ReadOnly Property GetByName(ByVal TagName As String) As GeoQueryTag
        Get
            For I As Integer = 1 To mCol.Count
                ' Returns the first match in insertion order, or Nothing when no tag has that
                ' name.
                If mCol.Item(I - 1).Name = TagName Then
                    Return CType(mCol.Item(I - 1), GeoQueryTag)
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Sub Remove(ByRef vntIndexKey As Integer)
        mCol.RemoveAt(vntIndexKey - 1)
    End Sub

    Public Function FormTagsString() As String

        Dim sbTagsList As New System.Text.StringBuilder

        For I As Integer = 1 To mCol.Count
            If I = 1 Then
                ' The first name starts the text, and each later one is preceded by ", ". Tags A,
                ' B and C give "A, B, C"; an empty collection gives "".
                sbTagsList = New System.Text.StringBuilder(CType(mCol.Item(I - 1), GeoQueryTag).Name)
            Else
                sbTagsList.Append(", " & mCol.Item(I - 1).Name)
            End If
        Next
        Return sbTagsList.ToString
    End Function

    Public Sub RemoveByName(ByRef TagName As String)

        For I As Integer = 1 To mCol.Count
            If mCol.Item(I - 1).Name = TagName Then
                ' Only the first matching tag is removed. Exiting here also stops the loop from
                ' running with a bound that no longer fits the shrunken collection.
                mCol.RemoveAt(I - 1)
                Exit Sub
            End If
        Next

    End Sub

    '  Each entry has as Key: the GUID assigned to each tag
    Private mCol As System.Collections.Specialized.OrderedDictionary = New System.Collections.Specialized.OrderedDictionary
End Class
