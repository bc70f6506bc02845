' Wraps the H5Assist reader and writer so the rest of the program can catalogue an HDF5 file as
' XML, read and write two-dimensional tables by rows or columns, and join time-series blocks from
' several files. The catalogue walks the file recursively and turns groups, datasets and their
' attributes into nested XML elements. The range readers open a file, read a block of rows or
' columns, and reshape it into a SortedDictionary keyed by absolute row or column index, with a
' Double array under each key. FillHDFDict merges those dictionaries across files through the two
' append helpers and can drop time steps where one file meets the next. The remaining routines
' work out the period of record to display, recognise missing-value markers, name and copy tables
' in the project HDF database, and rebuild cached value pairs from it.
Imports H5Assist
Imports System.IO
Imports System.Reflection
Imports System.Globalization
Imports System.Windows.Forms
''' <summary>
''' The module has no fields of its own, so each routine works only on the reader, writer, objects
''' or file paths it is given.
''' </summary>
Module ModHDF5

    ''' <summary>
    ''' Builds the XML catalogue for one file. The caller supplies an XmlDocument, and the file's
    ''' whole tree ends up under a single HDFMetaData element whose label is the file path.
    ''' </summary>
    Public Sub CrawlThroughUsingHECH5Assist(ByVal filPath As String, ByVal xmlDoc As Xml.XmlDocument)
        Dim oElmntReader As Xml.XmlElement

        oElmntReader = xmlDoc.CreateElement("HDFMetaData")
        oElmntReader.SetAttribute("label", filPath)
        ' Appending to the document makes this element the document root. XmlDocument allows only
        ' one document element, so xmlDoc must not have a root yet.
        xmlDoc.AppendChild(oElmntReader)

        ' The reader lives only for this crawl, and Using disposes it even when the traversal
        ' throws part way through.
        Using hr As New H5Reader(filPath)

            ' Attributes on the file root are read from "/" before the walk starts. loopNodes then
            ' begins from the empty path, so child paths come out as "/name" and not "//name".
            HandleAttributes(hr, oElmntReader, "/", xmlDoc)
            loopNodes(hr, oElmntReader, "", xmlDoc)
        End Using
    End Sub

    ''' <summary>
    ''' Each Read wrapper passes an unassigned array to ReadDataset and returns whatever the reader
    ''' puts there. If the reader leaves it unset, the caller gets Nothing back.
    ''' </summary>
    Public Function HDFReadDatasetSingle(hr As H5Reader, path As String) As Single(,)
        Dim data(,) As Single = Nothing
        hr.ReadDataset(path, data)
        Return data
    End Function

    Public Function HDFReadDatasetDouble(hr As H5Reader, path As String) As Double(,)
        Dim data(,) As Double = Nothing
        hr.ReadDataset(path, data)
        Return data
    End Function

    Public Function HDFReadDatasetString(hr As H5Reader, path As String) As String(,)
        Dim data(,) As String = Nothing
        hr.ReadDataset(path, data)
        Return data
    End Function

    ''' <summary>
    ''' One-dimensional variant for string datasets stored as a flat list, where the two-dimensional
    ''' form would not fit.
    ''' </summary>
    Public Function HDRReadOneDDatasetString(hr As H5Reader, path As String) As String()
        Dim data() As String = Nothing
        hr.ReadDataset(path, data)
        Return data
    End Function

    ''' <summary>
    ''' A count of 1 uses the ReadRows overload that takes no count, and any other count is passed
    ''' through. Callers such as HDFReadRowSingle and ReadRowsDataRange index the result as (row,
    ''' column).
    ''' </summary>
    Public Function HDFReadRowsSingle(hr As H5Reader, path As String, IntStartRow As Integer, Optional NumberOfRows As Integer = 1) As Single(,)
        Dim data(,) As Single = Nothing

        If NumberOfRows = 1 Then
            hr.ReadRows(path, IntStartRow, data)
        Else
            hr.ReadRows(path, IntStartRow, NumberOfRows, data)
        End If
        Return data

    End Function


    Public Function HDFReadRowsString(hr As H5Reader, path As String, IntStartRow As Integer, Optional NumberOfRows As Integer = 1) As String(,)
        Dim data(,) As String = Nothing

        If NumberOfRows = 1 Then
            hr.ReadRows(path, IntStartRow, data)
        Else
            hr.ReadRows(path, IntStartRow, NumberOfRows, data)
        End If
        Return data

    End Function


    ''' <summary>
    ''' Column reader for string tables. The columns still lie along dimension 1 of the result, the
    ''' same layout that ReadColumnDataRange relies on.
    ''' </summary>
    Public Function HDFReadColsString(hr As H5Reader, path As String, IntStartCol As Integer, Optional NumberOfCols As Integer = 1) As String(,)
        Dim data(,) As String = Nothing

        If NumberOfCols = 1 Then
            hr.ReadColumns(path, IntStartCol, data)
        Else
            hr.ReadColumns(path, IntStartCol, NumberOfCols, data)
        End If
        Return data

    End Function

    Public Function HDFReadRowsDouble(hr As H5Reader, path As String, IntStartRow As Integer, Optional NumberOfRows As Integer = 1) As Double(,)
        Dim data(,) As [Double] = Nothing

        If NumberOfRows = 1 Then
            hr.ReadRows(path, IntStartRow, data)
        Else
            hr.ReadRows(path, IntStartRow, NumberOfRows, data)
        End If
        Return data

    End Function

    ''' <summary>
    ''' Fills an Int64 buffer. ReadRowsDataRange converts each value to Double afterwards.
    ''' </summary>
    Public Function HDFReadRowsLong(hr As H5Reader, path As String, IntStartRow As Integer, Optional NumberOfRows As Integer = 1) As Long(,)
        Dim data(,) As Int64 = Nothing

        If NumberOfRows = 1 Then
            hr.ReadRows(path, IntStartRow, data)
        Else
            hr.ReadRows(path, IntStartRow, NumberOfRows, data)
        End If
        Return data

    End Function

    Public Function HDFReadRowsInteger(hr As H5Reader, path As String, IntStartRow As Integer, Optional NumberOfRows As Integer = 1) As Integer(,)
        Dim data(,) As Integer = Nothing

        If NumberOfRows = 1 Then
            hr.ReadRows(path, IntStartRow, data)
        Else
            hr.ReadRows(path, IntStartRow, NumberOfRows, data)
        End If
        Return data

    End Function

    ''' <summary>
    ''' Reads exactly one row through the counted overload and flattens the 1-by-n result into a
    ''' plain array.
    ''' </summary>
    Public Function HDFReadRowSingle(hr As H5Reader, path As String, IntStartRow As Integer) As Single()
        Dim data(,) As Single = Nothing

        hr.ReadRows(path, IntStartRow, 1, data)

        ' UB is the last column index. A VB array declared with UB therefore holds UB+1 items: a
        ' row of 5 columns gives UB 4, and dataout has items 0 to 4.
        Dim UB As Integer = data.GetUpperBound(1)
        Dim dataout(UB) As Single

        For i As Integer = 0 To UB
            dataout(i) = data(0, i)
        Next
        Return dataout
    End Function

    ''' <summary>
    ''' Returns every named attribute of a dataset as trimmed text. Each one is read through the
    ''' string scalar overload, whatever type the reader reports for it.
    ''' </summary>
    Public Function HDFGetAttributes(hr As H5Reader, strPathToDataset As String) As Dictionary(Of String, String)
        Dim tyatts As List(Of KeyValuePair(Of String, Type))
        Dim oAttData As String
        Dim dict As New Dictionary(Of String, String)
        tyatts = hr.GetAttributeNamesAndTypes(strPathToDataset)
        For Index As Integer = 0 To tyatts.Count - 1
            ' Names that are empty or only whitespace are skipped.
            If tyatts(Index).Key.Trim.Length > 0 Then
                oAttData = ""
                ' The buffer is reset to an empty string before each read, so every read starts
                ' fresh and not from the previous attribute's value.
                hr.ReadAttributeScalar(strPathToDataset, tyatts(Index).Key, oAttData)
                ' Dictionary.Add throws if the same attribute name is reported twice.
                dict.Add(tyatts(Index).Key, oAttData.Trim)
            End If
        Next
        Return dict
    End Function

    ''' <summary>
    ''' Creates any missing parent groups, then a Single extendible dataset, then writes the given
    ''' attributes onto it.
    ''' </summary>
    Public Sub HDFCreateDataset(hw As H5Writer, strPathToDataset As String, dictatt As Dictionary(Of String, String), NumberOfRow As Integer, NumberOfColumns As Integer)

        ' For a path such as "/a/b/ds" the split gives "", "a", "b", "ds". The loop starts at 1 to
        ' skip the empty item before the leading slash and stops at Count-2 to leave out the
        ' dataset name, so it builds "/a" and then "/a/b".
        Dim LstPathname As New List(Of String)(strPathToDataset.Split("/"c))
        Dim strTemp As String = ""

        strTemp = ""
        For Index As Integer = 1 To LstPathname.Count - 2
            strTemp = String.Format("{0}/{1}", strTemp, LstPathname(Index))
            If Not hw.ExistsAsGroup(strTemp) Then
                hw.CreateGroup(strTemp)
            End If
        Next

        ' An existing dataset is left with its current shape and type, and is not resized to the
        ' counts passed in.
        If Not hw.ExistsAsDataset(strPathToDataset) Then
            hw.Create2dExtendibleDataset(strPathToDataset, GetType([Single]), NumberOfRow, NumberOfColumns)
        End If

        ' Attributes are written whether or not the dataset was just created, each value trimmed,
        ' so an existing dataset gets its attributes written again.
        For Each sKey As String In dictatt.Keys
            hw.WriteAttribute(strPathToDataset, sKey, dictatt.Item(sKey).Trim)
        Next

    End Sub


    ''' <summary>
    ''' Same steps as HDFCreateDataset, except that a new dataset is created with Double elements.
    ''' </summary>
    Public Sub HDFCreateDatasetAsDouble(hw As H5Writer, strPathToDataset As String, dictatt As Dictionary(Of String, String), NumberOfRow As Integer, NumberOfColumns As Integer)

        Dim LstPathname As New List(Of String)(strPathToDataset.Split("/"c))
        Dim strTemp As String = ""

        strTemp = ""
        For Index As Integer = 1 To LstPathname.Count - 2
            strTemp = String.Format("{0}/{1}", strTemp, LstPathname(Index))
            If Not hw.ExistsAsGroup(strTemp) Then
                hw.CreateGroup(strTemp)
            End If
        Next

        If Not hw.ExistsAsDataset(strPathToDataset) Then
            hw.Create2dExtendibleDataset(strPathToDataset, GetType([Double]), NumberOfRow, NumberOfColumns)
        End If

        For Each sKey As String In dictatt.Keys
            hw.WriteAttribute(strPathToDataset, sKey, dictatt.Item(sKey).Trim)
        Next

    End Sub

    ''' <summary>
    ''' Only a path that exists as a dataset is deleted. Groups and missing paths are left alone
    ''' without error.
    ''' </summary>
    Public Sub HDFDeleteDataset(hw As H5Writer, strPathToDataset As String)
        If hw.ExistsAsDataset(strPathToDataset) Then
            hw.Delete(strPathToDataset)
        End If


    End Sub

    ''' <summary>
    ''' The four Add routines pass the whole array to the writer in one call and differ only in
    ''' element type and in whether AddRows or AddColumns is used.
    ''' </summary>
    Public Sub HDFAddRowsDouble(hw As H5Writer, strPathToDataset As String, sngArrValues As Double(,))
        hw.AddRows(strPathToDataset, sngArrValues)
    End Sub

    Public Sub HDFAddColsDouble(hw As H5Writer, strPathToDataset As String, sngArrValues As Double(,))

        hw.AddColumns(strPathToDataset, sngArrValues)


    End Sub


    Public Sub HDFAddRowsSingle(hw As H5Writer, strPathToDataset As String, sngArrValues As Single(,))

        hw.AddRows(strPathToDataset, sngArrValues)

    End Sub

    Public Sub HDFAddColsSingle(hw As H5Writer, strPathToDataset As String, sngArrValues As Single(,))
        hw.AddColumns(strPathToDataset, sngArrValues)
    End Sub

    ''' <summary>
    ''' Column counterpart of HDFReadRowSingle. It reads one column as an n-by-1 array and copies
    ''' data(i, 0) into a flat array.
    ''' </summary>
    Public Function HDFReadColSingle(hr As H5Reader, path As String, IntStartCol As Integer) As Single()
        Dim data(,) As Single = Nothing

        hr.ReadColumns(path, IntStartCol, 1, data)

        ' Dimension 0 holds the rows here, so a 24-row column gives UB 23 and dataout has 24
        ' items.
        Dim UB As Integer = data.GetUpperBound(0)
        Dim dataout(UB) As Single

        For i As Integer = 0 To UB
            dataout(i) = data(i, 0)
        Next
        Return dataout

    End Function

    ''' <summary>
    ''' The column readers follow the same rule as the row readers: a count of 1 uses the overload
    ''' without a count. ReadColumnDataRange picks among these by table type.
    ''' </summary>
    Public Function HDFReadColsSingle(hr As H5Reader, path As String, IntStartCol As Integer, Optional NumberOfCols As Integer = 1) As Single(,)
        Dim data(,) As Single = Nothing

        If NumberOfCols = 1 Then
            hr.ReadColumns(path, IntStartCol, data)
        Else
            hr.ReadColumns(path, IntStartCol, NumberOfCols, data)
        End If

        Return data

    End Function

    Public Function HDFReadColsDouble(hr As H5Reader, path As String, IntStartCol As Integer, Optional NumberOfCols As Integer = 1) As Double(,)
        Dim data(,) As [Double] = Nothing

        If NumberOfCols = 1 Then
            hr.ReadColumns(path, IntStartCol, data)
        Else
            hr.ReadColumns(path, IntStartCol, NumberOfCols, data)
        End If

        Return data

    End Function

    Public Function HDFReadColsLong(hr As H5Reader, path As String, IntStartCol As Integer, Optional NumberOfCols As Integer = 1) As Long(,)
        Dim data(,) As [Int64] = Nothing

        If NumberOfCols = 1 Then
            hr.ReadColumns(path, IntStartCol, data)
        Else
            hr.ReadColumns(path, IntStartCol, NumberOfCols, data)
        End If

        Return data

    End Function

    Public Function HDFReadColsInteger(hr As H5Reader, path As String, IntStartCol As Integer, Optional NumberOfCols As Integer = 1) As Integer(,)
        Dim data(,) As Integer = Nothing

        If NumberOfCols = 1 Then
            hr.ReadColumns(path, IntStartCol, data)
        Else
            hr.ReadColumns(path, IntStartCol, NumberOfCols, data)
        End If

        Return data

    End Function

    ''' <summary>
    ''' Opens the file, reads intNumberofColumns columns starting at intStartCol, and returns one
    ''' Double array per column keyed by absolute column index. With start 10, 3 columns and 100
    ''' rows, the keys are 10, 11 and 12, each holding 100 values. Absolute keys let results from
    ''' different files line up by key in the append helpers.
    ''' </summary>
    Public Function ReadColumnDataRange(ByVal filPath As String, ByVal strPathToDataset As String, ByVal intStartCol As Integer,
                               ByVal intNumberofColumns As Integer, ByVal strTableType As String) As SortedDictionary(Of Long, Double())
        Dim dictformatted As New SortedDictionary(Of Long, Double())
        Dim startIndex As Long = intStartCol
        Using hr As New H5Reader(filPath)
            ' The type name is matched without regard to case against Double, Long and Integer.
            ' Any other name, including an empty one, falls through to the Single branch.
            If strTableType.ToUpper = "Double".ToUpper Then
                Dim dataAll(,) As Double = Nothing
                dataAll = HDFReadColsDouble(hr, strPathToDataset, intStartCol, intNumberofColumns)
                ' The outer loop walks columns (dimension 1) and the inner loop walks rows
                ' (dimension 0), which turns each column into its own array.
                For i As Long = 0 To dataAll.GetUpperBound(1)
                    Dim keyindex As Long = startIndex + i
                    Dim tempArr(dataAll.GetUpperBound(0)) As Double
                    For j As Long = 0 To dataAll.GetUpperBound(0)
                        tempArr(j) = dataAll(j, i)
                    Next
                    dictformatted.Add(keyindex, tempArr)
                    ' The dictionary already holds the filled array. ReDim without Preserve
                    ' allocates a fresh array for the local variable, so the stored array is left
                    ' untouched.
                    ReDim tempArr(0)
                    tempArr = Nothing
                Next
                dataAll = Nothing
            ElseIf strTableType.ToUpper = "Long".ToUpper Then
                Dim dataAll(,) As Long = Nothing
                dataAll = HDFReadColsLong(hr, strPathToDataset, intStartCol, intNumberofColumns)
                For i As Long = 0 To dataAll.GetUpperBound(1)
                    Dim keyindex As Long = startIndex + i
                    Dim tempArr(dataAll.GetUpperBound(0)) As Double
                    For j As Long = 0 To dataAll.GetUpperBound(0)
                        ' Long values are widened to Double. Magnitudes above 2^53 can lose their
                        ' lowest digits.
                        tempArr(j) = Convert.ToDouble(dataAll(j, i))
                    Next
                    dictformatted.Add(keyindex, tempArr)
                    ReDim tempArr(0)
                    tempArr = Nothing
                Next
                dataAll = Nothing
            ElseIf strTableType.ToUpper = "Integer".ToUpper Then
                Dim dataAll(,) As Integer = Nothing
                dataAll = HDFReadColsInteger(hr, strPathToDataset, intStartCol, intNumberofColumns)
                For i As Long = 0 To dataAll.GetUpperBound(1)
                    Dim keyindex As Long = startIndex + i
                    Dim tempArr(dataAll.GetUpperBound(0)) As Double
                    For j As Long = 0 To dataAll.GetUpperBound(0)
                        tempArr(j) = Convert.ToDouble(dataAll(j, i))
                    Next
                    dictformatted.Add(keyindex, tempArr)
                    ReDim tempArr(0)
                    tempArr = Nothing
                Next
                dataAll = Nothing
            Else
                Dim dataAll(,) As Single = Nothing
                dataAll = HDFReadColsSingle(hr, strPathToDataset, intStartCol, intNumberofColumns)
                For i As Long = 0 To dataAll.GetUpperBound(1)
                    Dim keyindex As Long = startIndex + i
                    Dim tempArr(dataAll.GetUpperBound(0)) As Double
                    For j As Long = 0 To dataAll.GetUpperBound(0)
                        ' Single values widen exactly to Double but keep their float error, so 0.1
                        ' stored as Single reads back as about 0.100000001490116.
                        tempArr(j) = CDbl(dataAll(j, i))
                    Next
                    dictformatted.Add(keyindex, tempArr)
                    ReDim tempArr(0)
                    tempArr = Nothing
                Next
                dataAll = Nothing
            End If
        End Using
        Return dictformatted
    End Function

    ''' <summary>
    ''' Row counterpart of ReadColumnDataRange: each key is an absolute row index and each array
    ''' holds that row's columns. Start 5 with 2 rows of 4 columns gives keys 5 and 6, each with 4
    ''' values.
    ''' </summary>
    Public Function ReadRowsDataRange(ByVal filPath As String, ByVal strPathToDataset As String, ByVal intStartRow As Integer,
                       ByVal intNumberofRows As Integer, ByVal strTableType As String) As SortedDictionary(Of Long, Double())
        Dim dictformatted As New SortedDictionary(Of Long, Double())
        Dim startIndex As Long = intStartRow
        Using hr As New H5Reader(filPath)

            If strTableType.ToUpper = "Double".ToUpper Then
                Dim dataAll(,) As Double = Nothing
                dataAll = HDFReadRowsDouble(hr, strPathToDataset, intStartRow, intNumberofRows)
                ' Here the outer loop walks dimension 0 (rows) and the inner loop walks dimension
                ' 1 (columns), the reverse of the column reader.
                For i As Long = 0 To dataAll.GetUpperBound(0)
                    Dim keyindex As Long = startIndex + i
                    Dim tempArr(dataAll.GetUpperBound(1)) As Double
                    For j As Long = 0 To dataAll.GetUpperBound(1)
                        tempArr(j) = dataAll(i, j)
                    Next
                    dictformatted.Add(keyindex, tempArr)
                Next
                dataAll = Nothing
            ElseIf strTableType.ToUpper = "Long".ToUpper Then
                Dim dataAll(,) As Long = Nothing
                dataAll = HDFReadRowsLong(hr, strPathToDataset, intStartRow, intNumberofRows)
                For i As Long = 0 To dataAll.GetUpperBound(0)
                    Dim keyindex As Long = startIndex + i
                    Dim tempArr(dataAll.GetUpperBound(1)) As Double
                    For j As Long = 0 To dataAll.GetUpperBound(1)
                        tempArr(j) = dataAll(i, j)
                    Next
                    dictformatted.Add(keyindex, tempArr)
                    ReDim tempArr(0)
                    tempArr = Nothing
                Next
                dataAll = Nothing
            ElseIf strTableType.ToUpper = "Integer".ToUpper Then
                Dim dataAll(,) As Integer = Nothing
                dataAll = HDFReadRowsInteger(hr, strPathToDataset, intStartRow, intNumberofRows)
                For i As Long = 0 To dataAll.GetUpperBound(0)
                    Dim keyindex As Long = startIndex + i
                    Dim tempArr(dataAll.GetUpperBound(1)) As Double
                    For j As Long = 0 To dataAll.GetUpperBound(1)
                        tempArr(j) = Convert.ToDouble(dataAll(i, j))
                    Next
                    dictformatted.Add(keyindex, tempArr)
                    ReDim tempArr(0)
                    tempArr = Nothing
                Next
                dataAll = Nothing
            Else
                Dim dataAll(,) As Single = Nothing
                dataAll = HDFReadRowsSingle(hr, strPathToDataset, intStartRow, intNumberofRows)
                For i As Long = 0 To dataAll.GetUpperBound(0)
                    Dim keyindex As Long = startIndex + i
                    Dim tempArr(dataAll.GetUpperBound(1)) As Double
                    For j As Long = 0 To dataAll.GetUpperBound(1)
                        tempArr(j) = dataAll(i, j)
                    Next
                    dictformatted.Add(keyindex, tempArr)
                Next
                dataAll = Nothing
            End If
        End Using
        Return dictformatted
    End Function

    ''' <summary>
    ''' For every key in dictAppend, adds that key's values from startIndex onward to the end of
    ''' dictAll's array for the same key, creating the key if needed. Keys that exist only in
    ''' dictAll are untouched. New key: 5 values with startIndex 2 gives an array of 3. Existing key
    ''' with 3 values: the same input grows it to 6, written at positions 3 to 5.
    ''' </summary>
    Public Sub AppendToSortedDictionary(ByRef dictAll As SortedDictionary(Of Long, Double()), ByVal dictAppend As SortedDictionary(Of Long, Double()), ByVal startIndex As Integer)

        Dim index As Long
        Dim arraySize As Long

        For Each lKey As Long In dictAppend.Keys
            Dim dValues() As Double = dictAppend(lKey)
            index = 0
            arraySize = -1
            ' A new key gets a Nothing placeholder. ReDim Preserve below allocates a Nothing array
            ' from scratch, and arraySize -1 makes the new upper bound come out as the count of
            ' copied values minus one.
            If Not dictAll.ContainsKey(lKey) Then
                dictAll.Add(lKey, Nothing)
            Else

                arraySize = dictAll(lKey).GetUpperBound(0)
                index = dictAll(lKey).GetUpperBound(0) + 1
            End If
            Dim arr() As Double = dictAll(lKey)
            ' CInt means the combined upper bound must fit in an Integer.
            ReDim Preserve arr(CInt(arraySize + dValues.GetUpperBound(0) + 1 - startIndex))
            ' Copying starts at startIndex, so FillHDFDict can drop the first N time steps of
            ' every file after the first.
            For i As Long = startIndex To CLng(dValues.Length) - 1
                arr(index) = dValues(i)
                index += 1
            Next
            ' ReDim Preserve allocates a new array, so it must be stored back. Without this line
            ' dictAll would keep the old, shorter array.
            dictAll(lKey) = arr
            dValues = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Like AppendToSortedDictionary, but first drops intRemoveCount values from the end of each
    ''' appended array. Sizing uses arraySize starting at 0, not -1. New key: 10 values with 2
    ''' removed gives 8. Existing key with 5 values: adding those 8 gives 13, written at positions 5
    ''' to 12.
    ''' </summary>
    Public Sub AppendToSortedDictionaryTrimEnd(ByRef dictAll As SortedDictionary(Of Long, Double()), ByVal dictAppend As SortedDictionary(Of Long, Double()), ByVal startIndex As Integer, ByVal intRemoveCount As Integer)

        Dim index As Long
        Dim arraySize As Long

        For Each lKey As Long In dictAppend.Keys
            Dim dValues() As Double = dictAppend(lKey)
            index = 0
            ' arraySize stays 0 for a key not yet in dictAll, and the first ReDim branch below
            ' sizes such a new array to exactly the kept values.
            arraySize = 0
            If Not dictAll.ContainsKey(lKey) Then
                dictAll.Add(lKey, Nothing)
            Else
                arraySize = dictAll(lKey).GetUpperBound(0)
                index = dictAll(lKey).GetUpperBound(0) + 1

            End If
            Dim arr() As Double = dictAll(lKey)
            If intRemoveCount <> 0 Then
                ' With 10 values (upper bound 9) and intRemoveCount 2, the new upper bound is 7,
                ' which keeps 8 values.
                Dim UpperForReduction As Integer = dValues.GetUpperBound(0) - intRemoveCount
                ' ReDim Preserve makes a new shortened array for the local variable, so the array
                ' held in dictAppend keeps its full length.
                ReDim Preserve dValues(UpperForReduction)
            End If
            ' The two branches make up for arraySize starting at 0 here: for a new key, the upper
            ' bound is the kept upper bound minus startIndex, without the extra +1 used when
            ' extending.
            If arraySize = 0 Then
                ReDim Preserve arr(CInt(arraySize + dValues.GetUpperBound(0) - startIndex))
            Else
                ReDim Preserve arr(CInt(arraySize + dValues.GetUpperBound(0) + 1 - startIndex))
            End If

            ' Unlike the other append routine, the loop stops at the trimmed upper bound, so the
            ' dropped tail values are never copied.
            For i As Long = startIndex To dValues.GetUpperBound(0)
                arr(index) = dValues(i)
                index += 1
            Next
            dictAll(lKey) = arr
            dValues = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Removes one element from an array in place. Array.Copy shifts the later elements down by
    ''' one, and ReDim Preserve cuts off the last slot. For {a,b,c,d} with index 1, the copy gives
    ''' {a,c,d,d} and the shrink gives {a,c,d}. ByRef is needed because ReDim Preserve replaces the
    ''' caller's array.
    ''' </summary>
    Public Sub RemoveAt(Of T)(ByRef a As T(), ByVal index As Integer)
        'Move items after index down
        Array.Copy(a, index + 1, a, index, UBound(a) - index)
        ReDim Preserve a(UBound(a) - 1)
    End Sub

    ''' <summary>
    ''' Returns dimension 0 when IsGetRow is set. Otherwise it returns dimension 1, or 1 for a
    ''' one-dimensional dataset, so the default call returns the column count.
    ''' </summary>
    Public Function GetRowOrColCount(hr As H5Reader, strPath As String, Optional IsGetRow As Boolean = False) As Long
        Dim ldims() As Long = hr.GetDatasetDimensions(strPath)
        Dim lcount As Long = 0
        If IsGetRow Then
            lcount = ldims(0)
        Else
            If ldims.Length > 1 Then
                lcount = ldims(1)
            Else
                lcount = 1
            End If
        End If
        Return lcount

    End Function


    ''' <summary>
    ''' Recursive part of the catalogue. At each path, every group becomes a Group element filled in
    ''' by a recursive call, and then every dataset becomes a Dataset element, so within a parent
    ''' the group elements come before the dataset elements.
    ''' </summary>
    Private Sub loopNodes(hr As H5Reader, ByVal oElmntParent As Xml.XmlElement, strPath As String, xmldoc As Xml.XmlDocument)

        Dim oElmnt As Xml.XmlElement
        ' The trailing slash turns the empty root path into "/" and "/a" into "/a/", which is the
        ' form the name queries are given.
        Dim lstGroupnames As List(Of String) = hr.GetGroupNames(strPath & "/")

        For Each studyName As String In lstGroupnames
            oElmnt = xmldoc.CreateElement("Group")
            oElmnt.SetAttribute("label", studyName)
            HandleAttributes(hr, oElmnt, strPath & "/" & studyName, xmldoc)
            ' AppendChild returns the node it attached, and that node becomes the parent for the
            ' next level, so a group's children nest inside its own element.
            loopNodes(hr, oElmntParent.AppendChild(oElmnt), strPath & "/" & studyName, xmldoc)
        Next

        ' Datasets are listed after the recursion into subgroups, so the whole subtree of every
        ' group is built before this level's datasets are added.
        Dim lstDatasetnames As List(Of String) = hr.GetDatasetNames(strPath & "/")

        For Each scenarioName As String In lstDatasetnames
            Dim oElmntScenarioName As Xml.XmlElement
            Dim dty As Type = Nothing
            oElmntScenarioName = xmldoc.CreateElement("Dataset")
            oElmntScenarioName.SetAttribute("label", scenarioName)
            oElmntScenarioName.SetAttribute("path", strPath & "/" & scenarioName)
            ' The dimensions are read outside the Try, so a failure here leaves this routine and
            ' ends the whole crawl, unlike a type lookup failure, which is caught below.
            Dim dims() As Long = hr.GetDatasetDimensions(strPath & "/" & scenarioName)
            Try
                dty = hr.GetDatasetType(strPath & "/" & scenarioName)
                ' If the reader returns no type, the dataset is labelled as text: "String()" when
                ' it has more than one dimension and "String" otherwise, with data_type_error
                ' marking that the type was not known.
                If Not IsNothing(dty) Then
                    oElmntScenarioName.SetAttribute("data_type", dty.Name)
                Else
                    If dims.Length > 1 Then
                        oElmntScenarioName.SetAttribute("data_type", "String()")
                        oElmntScenarioName.SetAttribute("data_type_error", "Unknown Type")
                    Else
                        oElmntScenarioName.SetAttribute("data_type", "String")
                        oElmntScenarioName.SetAttribute("data_type_error", "Unknown Type")
                    End If
                End If
            Catch e As Exception
                ' The inner exception text (the exception's own when it has none) is stored as
                ' the data type, so the dataset still appears in the catalogue.
                oElmntScenarioName.SetAttribute("data_type", If(e.InnerException, e).ToString)
            End Try

            ' Rows come from dimension 0. cols falls back to 1 for one-dimensional datasets,
            ' matching GetRowOrColCount.
            oElmntScenarioName.SetAttribute("rows", dims(0))
            If dims.Length > 1 Then
                oElmntScenarioName.SetAttribute("cols", dims(1))
            Else
                oElmntScenarioName.SetAttribute("cols", 1)
            End If

            ' The dataset's attributes are attached before the element is added to the tree, in
            ' the same layout that HandleAttributes uses for groups.
            HandleAttributes(hr, oElmntScenarioName, strPath & "/" & scenarioName, xmldoc)
            oElmntParent.AppendChild(oElmntScenarioName)
        Next

    End Sub

    ''' <summary>
    ''' Writes one Attribute element per attribute, with name, data_type and value. When the reader
    ''' reports a type, that type picks the read and the value format. When it reports none, a fixed
    ''' series of Try reads is probed, and the first one that succeeds decides both the label and
    ''' the value.
    ''' </summary>
    Private Sub HandleAttributes(hr As H5Reader, ByVal oElmntParent As Xml.XmlElement, strPath As String, xmldoc As Xml.XmlDocument)
        Dim oElmntAtt As Xml.XmlElement
        For Each a In hr.GetAttributeNamesAndTypes(strPath)
            oElmntAtt = xmldoc.CreateElement("Attribute")
            oElmntAtt.SetAttribute("name", a.Key)
            'Determine types here
            Dim DataValue As String = ""
            ' Each read receives a buffer of its target type, allocated here with one item (or 1
            ' by 1), whether or not the reader resizes it.
            Dim DataValueArray(0) As String
            Dim DatainValue2Int32 As Int32 = 0
            Dim DatainValue3Integer As Integer = 0
            Dim DatainValue4Long As Long = 0
            Dim DatainValue5Single As Single = 0.0
            Dim DatainValue6Double As Double = 0.0
            Dim DatainValue2Int32Array(0) As Int32
            Dim DatainValue3IntegerArray(0) As Integer
            Dim DatainValue4LongArray(0) As Int64
            Dim DatainValue5SingleArray(0) As Single
            Dim DatainValue6DoubleArray(0) As Double
            Dim DatainValue32Int32Array(0, 0) As Int32
            Dim DatainValue34LongArray(0, 0) As Int64
            Dim DatainValue35SingleArray(0, 0) As Single
            Dim DatainValue36DoubleArray(0, 0) As Double
            Dim DatainValue37StringArray(0, 0) As String


            ' The probe order matters: a string scalar is tried first and string arrays next, so
            ' an attribute readable as text never reaches the numeric probes, and integers are
            ' tried before Long, Single and Double.
            If IsNothing(a.Value) Then
                If hr.TryReadAttributeScalar(strPath, a.Key, DataValue) Then
                    oElmntAtt.SetAttribute("data_type", "String")
                    oElmntAtt.SetAttribute("value", DataValue.Trim)
                ElseIf hr.TryReadAttribute(strPath, a.Key, DatainValue37StringArray) Then
                    oElmntAtt.SetAttribute("data_type", "String(,)")
                    Dim InputValue As String = ""
                    ' Two-dimensional values are written as braced rows separated by commas, so a
                    ' 2-by-2 table a, b / c, d becomes "{a,b},{c,d}". In this probe branch each
                    ' cell is trimmed, unlike the typed String(,) branch further down.
                    For rows As Integer = 0 To DatainValue37StringArray.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue37StringArray.GetUpperBound(1)
                            If cols = DatainValue37StringArray.GetUpperBound(1) Then
                                InputValue &= DatainValue37StringArray(rows, cols).Trim
                            Else
                                InputValue &= DatainValue37StringArray(rows, cols).Trim & ","
                            End If
                        Next
                        If rows = DatainValue37StringArray.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)
                ElseIf hr.TryReadAttribute(strPath, a.Key, DataValueArray) Then
                    oElmntAtt.SetAttribute("data_type", "String()")
                    ' Each item has every space removed, not only the outer ones, and items are
                    ' joined with a bare comma, so "a b" and "c" give "ab,c". Numeric arrays are
                    ' joined with ", " instead.
                    oElmntAtt.SetAttribute("value", Join((From s As String In DataValueArray Select s.Replace(" ", "")).ToArray, ","))
                ElseIf hr.TryReadAttributeScalar(strPath, a.Key, DatainValue3IntegerArray) Then
                    oElmntAtt.SetAttribute("data_type", "Int32()")
                    oElmntAtt.SetAttribute("value", String.Join(", ", (From x As Int32 In DatainValue3IntegerArray Select x.ToString.Trim).ToArray))
                ElseIf hr.TryReadAttributeScalar(strPath, a.Key, DatainValue3Integer) Then
                    oElmntAtt.SetAttribute("data_type", "Integer")
                    oElmntAtt.SetAttribute("value", DatainValue3Integer.ToString.Trim)
                ElseIf hr.TryReadAttributeScalar(strPath, a.Key, DatainValue4Long) Then
                    oElmntAtt.SetAttribute("data_type", "Long")
                    oElmntAtt.SetAttribute("value", DatainValue4Long.ToString.Trim)
                ElseIf hr.TryReadAttributeScalar(strPath, a.Key, DatainValue5Single) Then
                    oElmntAtt.SetAttribute("data_type", "Single")
                    oElmntAtt.SetAttribute("value", DatainValue5Single.ToString.Trim)
                ElseIf hr.TryReadAttributeScalar(strPath, a.Key, DatainValue6Double) Then
                    oElmntAtt.SetAttribute("data_type", "Double")
                    oElmntAtt.SetAttribute("value", DatainValue6Double.ToString.Trim)
                ElseIf hr.TryReadAttributeScalar(strPath, a.Key, DatainValue2Int32) Then
                    oElmntAtt.SetAttribute("data_type", "Int32")
                    oElmntAtt.SetAttribute("value", DatainValue2Int32.ToString.Trim)
                ElseIf hr.TryReadAttribute(strPath, a.Key, DatainValue36DoubleArray) Then
                    oElmntAtt.SetAttribute("data_type", "Double(,)")
                    Dim InputValue As String = ""
                    For rows As Integer = 0 To DatainValue36DoubleArray.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue36DoubleArray.GetUpperBound(1)
                            If cols = DatainValue36DoubleArray.GetUpperBound(1) Then
                                ' The & operator turns each number into text using the current
                                ' culture, so the decimal separator follows the machine settings.
                                InputValue &= DatainValue36DoubleArray(rows, cols)
                            Else
                                InputValue &= DatainValue36DoubleArray(rows, cols) & ","
                            End If
                        Next
                        If rows = DatainValue36DoubleArray.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)

                ElseIf hr.TryReadAttribute(strPath, a.Key, DatainValue35SingleArray) Then
                    oElmntAtt.SetAttribute("data_type", "Single(,)")
                    Dim InputValue As String = ""
                    For rows As Integer = 0 To DatainValue35SingleArray.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue35SingleArray.GetUpperBound(1)
                            If cols = DatainValue35SingleArray.GetUpperBound(1) Then
                                InputValue &= DatainValue35SingleArray(rows, cols)
                            Else
                                InputValue &= DatainValue35SingleArray(rows, cols) & ","
                            End If
                        Next
                        If rows = DatainValue35SingleArray.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)
                ElseIf hr.TryReadAttribute(strPath, a.Key, DatainValue34LongArray) Then
                    oElmntAtt.SetAttribute("data_type", "Long(,)")
                    Dim InputValue As String = ""
                    For rows As Integer = 0 To DatainValue34LongArray.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue34LongArray.GetUpperBound(1)
                            If cols = DatainValue34LongArray.GetUpperBound(1) Then
                                InputValue &= DatainValue34LongArray(rows, cols)
                            Else
                                InputValue &= DatainValue34LongArray(rows, cols) & ","
                            End If
                        Next
                        If rows = DatainValue34LongArray.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)
                ElseIf hr.TryReadAttribute(strPath, a.Key, DatainValue32Int32Array) Then
                    oElmntAtt.SetAttribute("data_type", "Integer(,)")
                    Dim InputValue As String = ""
                    For rows As Integer = 0 To DatainValue32Int32Array.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue32Int32Array.GetUpperBound(1)
                            If cols = DatainValue32Int32Array.GetUpperBound(1) Then
                                InputValue &= DatainValue32Int32Array(rows, cols)
                            Else
                                InputValue &= DatainValue32Int32Array(rows, cols) & ","
                            End If
                        Next
                        If rows = DatainValue32Int32Array.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)
                End If
                ' This flag is set for every attribute whose type the reader did not report,
                ' including when one of the probes succeeded, so it marks a type inferred by
                ' probing.
                oElmntAtt.SetAttribute("data_type_error", "Unknown Type")
            Else
                Dim Value As String
                ' Type.Name uses brackets for arrays. Swapping them for parentheses turns
                ' "Double[]" into "Double()" and "Int32[,]" into "Int32(,)", matching the VB style
                ' of the probe labels above.
                Value = Replace(Replace(a.Value.Name, "[", "("), "]", ")")
                oElmntAtt.SetAttribute("data_type", Value)
                ' The reported type must be exactly one of the types listed here. Any other type
                ' keeps its data_type but gets no value attribute.
                If a.Value Is GetType(String) Then
                    hr.ReadAttributeScalar(strPath, a.Key, DataValue)
                    oElmntAtt.SetAttribute("value", DataValue.Trim)
                ElseIf a.Value Is GetType(String()) Then
                    hr.ReadAttribute(strPath, a.Key, DataValueArray)
                    oElmntAtt.SetAttribute("value", Join((From s As String In DataValueArray Select s.Replace(" ", "")).ToArray, ","))
                ElseIf a.Value Is GetType(Long) Then
                    hr.ReadAttributeScalar(strPath, a.Key, DatainValue4Long)
                    oElmntAtt.SetAttribute("value", DatainValue4Long.ToString.Trim)
                ElseIf a.Value Is GetType(Double) Then
                    hr.ReadAttributeScalar(strPath, a.Key, DatainValue6Double)
                    oElmntAtt.SetAttribute("value", DatainValue6Double.ToString.Trim)
                ElseIf a.Value Is GetType(Single) Then
                    hr.ReadAttributeScalar(strPath, a.Key, DatainValue5Single)
                    oElmntAtt.SetAttribute("value", DatainValue5Single.ToString.Trim)
                ElseIf a.Value Is GetType(Int32()) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue2Int32Array)
                    oElmntAtt.SetAttribute("value", String.Join(", ", (From x As Int32 In DatainValue2Int32Array Select x.ToString.Trim).ToArray))
                ElseIf a.Value Is GetType(Long()) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue4LongArray)
                    oElmntAtt.SetAttribute("value", String.Join(", ", (From x As Int64 In DatainValue4LongArray Select x.ToString.Trim).ToArray))
                ElseIf a.Value Is GetType(Single()) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue5SingleArray)
                    oElmntAtt.SetAttribute("value", String.Join(", ", (From x As Single In DatainValue5SingleArray Select x.ToString.Trim).ToArray))
                ElseIf a.Value Is GetType(Double()) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue6DoubleArray)
                    oElmntAtt.SetAttribute("value", String.Join(", ", (From x As Double In DatainValue6DoubleArray Select x.ToString.Trim).ToArray))
                ElseIf a.Value Is GetType(Integer()) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue3IntegerArray)
                    oElmntAtt.SetAttribute("value", String.Join(", ", (From x As Int32 In DatainValue3IntegerArray Select x.ToString.Trim).ToArray))
                ElseIf a.Value Is GetType(Double(,)) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue36DoubleArray)
                    Dim InputValue As String = ""
                    For rows As Integer = 0 To DatainValue36DoubleArray.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue36DoubleArray.GetUpperBound(1)
                            If cols = DatainValue36DoubleArray.GetUpperBound(1) Then
                                InputValue &= DatainValue36DoubleArray(rows, cols)
                            Else
                                InputValue &= DatainValue36DoubleArray(rows, cols) & ","
                            End If
                        Next
                        If rows = DatainValue36DoubleArray.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)

                ElseIf a.Value Is GetType(Single(,)) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue35SingleArray)
                    Dim InputValue As String = ""
                    For rows As Integer = 0 To DatainValue35SingleArray.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue35SingleArray.GetUpperBound(1)
                            If cols = DatainValue35SingleArray.GetUpperBound(1) Then
                                InputValue &= DatainValue35SingleArray(rows, cols)
                            Else
                                InputValue &= DatainValue35SingleArray(rows, cols) & ","
                            End If
                        Next
                        If rows = DatainValue35SingleArray.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)
                ElseIf a.Value Is GetType(Long(,)) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue34LongArray)
                    Dim InputValue As String = ""
                    For rows As Integer = 0 To DatainValue34LongArray.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue34LongArray.GetUpperBound(1)
                            If cols = DatainValue34LongArray.GetUpperBound(1) Then
                                InputValue &= DatainValue34LongArray(rows, cols)
                            Else
                                InputValue &= DatainValue34LongArray(rows, cols) & ","
                            End If
                        Next
                        If rows = DatainValue34LongArray.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)
                ElseIf a.Value Is GetType(Integer(,)) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue32Int32Array)
                    Dim InputValue As String = ""
                    For rows As Integer = 0 To DatainValue32Int32Array.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue32Int32Array.GetUpperBound(1)
                            If cols = DatainValue32Int32Array.GetUpperBound(1) Then
                                InputValue &= DatainValue32Int32Array(rows, cols)
                            Else
                                InputValue &= DatainValue32Int32Array(rows, cols) & ","
                            End If
                        Next
                        If rows = DatainValue32Int32Array.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)
                ElseIf a.Value Is GetType(String(,)) Then
                    hr.ReadAttribute(strPath, a.Key, DatainValue37StringArray)
                    Dim InputValue As String = ""
                    For rows As Integer = 0 To DatainValue37StringArray.GetUpperBound(0)
                        InputValue &= "{"
                        For cols As Integer = 0 To DatainValue37StringArray.GetUpperBound(1)
                            If cols = DatainValue37StringArray.GetUpperBound(1) Then
                                InputValue &= DatainValue37StringArray(rows, cols)
                            Else
                                InputValue &= DatainValue37StringArray(rows, cols) & ","
                            End If
                        Next
                        If rows = DatainValue37StringArray.GetUpperBound(0) Then
                            InputValue &= "}"
                        Else
                            InputValue &= "},"
                        End If
                    Next
                    oElmntAtt.SetAttribute("value", InputValue)
                Else

                End If
            End If
            ' A deep copy of the finished element is appended to the parent.
            oElmntParent.AppendChild(oElmntAtt.CloneNode(True))
        Next
    End Sub
    ''' <summary>
    ''' Formats any two-dimensional array in the same braced layout as HandleAttributes. A 2-by-3
    ''' array becomes "{a,b,c},{d,e,f}", using each item's ToString.
    ''' </summary>
    Public Function GetArrayAttribute(ByVal arrin(,) As Object) As String
        Dim attresponse As String = ""
        For rows As Integer = 0 To arrin.GetUpperBound(0)
            attresponse &= "{"
            For cols As Integer = 0 To arrin.GetUpperBound(1)
                If cols = arrin.GetUpperBound(1) Then
                    attresponse &= arrin(rows, cols).ToString
                Else
                    attresponse &= arrin(rows, cols).ToString & ","
                End If
            Next
            If rows = arrin.GetUpperBound(0) Then
                attresponse &= "}"
            Else
                attresponse &= "},"
            End If
        Next
        Return attresponse
    End Function

    ''' <summary>
    ''' Returns the absolute gap in minutes between the first two dates, for example 60 for hourly
    ''' steps and 1440 for daily steps, or 0 when the list has fewer than two items.
    ''' </summary>
    Public Function GetIntervalInMinutes(ByVal lstDates As List(Of Date)) As Long
        Dim lng As Long = 0
        If lstDates.Count > 1 Then
            lng = Math.Abs(DateDiff(DateInterval.Minute, lstDates(0), lstDates(1)))
        End If
        Return lng
    End Function

    ''' <summary>
    ''' Trims the text of each item and joins the results with ", ".
    ''' </summary>
    Public Function ConvertArrToString(ByRef valIn() As Object, Optional ByVal Delimiter As String = ",") As String


        Return String.Join(", ", (From x As Object In valIn Select x.ToString.Trim).ToArray)

    End Function

    ''' <summary>
    ''' Makes a new QZData for one HDF series from a template. It gets a fresh Guid and import
    ''' flags, and the template's identifier is kept as TSIdentifier_Regime. The new identifier is
    ''' the prefix, the template identifier, a dash and a suffix. With prefix "R", identifier "Q1"
    ''' and HDFID 7 it is "RQ1-7".
    ''' </summary>
    Public Function GetHDF5QZDATA(ByVal QZDataIn As QZData, ByVal index As Long, ByVal HDFID As Long) As QZData

        Dim newQzData As New QZData()
        With newQzData
            .ID = Guid.NewGuid
            .IsHDF5Import = True
            .IsHDF5Temp = True  ''Set this to true - this is used when passing the Hdf timeseries as temp multiple timeseries in model
            .HDFID = HDFID
            .TSRecordFile = QZDataIn.TSRecordFile
            .HDF5ImportObj = CType(QZDataIn.HDF5ImportObj.Clone(), HDF5Import)
            .IsReference = False
            .TSIdentifier_Regime = QZDataIn.TSIdentifier
            ' The suffix is the HDF ID when UseHDFLabelforSuffix is set. Otherwise it is
            ' SuffixValue plus index, so SuffixValue 100 and index 3 give "RQ1-103".
            If QZDataIn.HDF5ImportObj.FlowRegimeNaming.UseHDFLabelforSuffix = True Then
                .TSIdentifier = String.Format("{0}{1}-{2}", QZDataIn.HDF5ImportObj.FlowRegimeNaming.Prefix, QZDataIn.TSIdentifier, HDFID)
            Else
                .TSIdentifier = String.Format("{0}{1}-{2}", QZDataIn.HDF5ImportObj.FlowRegimeNaming.Prefix, QZDataIn.TSIdentifier, QZDataIn.HDF5ImportObj.FlowRegimeNaming.SuffixValue + index)
            End If
        End With
        Return newQzData

    End Function

    ''' <summary>
    ''' Fills the DSSInfo attributes for a flow part and a stage part. Both use the series
    ''' identifier and the given B and F parts, and they differ only in which table supplies the C
    ''' part.
    ''' </summary>
    Public Sub SetHDF5DSSInfo(ByRef QzDataIn As QZData, ByRef objHDF As HDF5Import, ByVal Bpart As String, ByVal FPart As String,
                              ByVal datStartDSS As Date, ByVal datEndDSS As Date, Optional ByVal isRatingcurve As Boolean = False)
        Dim enUSCulture As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
        With QzDataIn.DSSInfo
            .SetAttribute("ApartFlow", QzDataIn.TSIdentifier)
            .SetAttribute("BpartFlow", Bpart)
            .SetAttribute("FpartFlow", FPart)
            ' Comparing a Date with Nothing tests for the default Date value. If either date is
            ' unset, both date attributes are written empty.
            If datStartDSS = Nothing OrElse datEndDSS = Nothing Then
                .SetAttribute("starting", "")
                .SetAttribute("ending", "")
            Else
                ' In a custom format "/" is the culture's date separator, so en-US is used to keep
                ' slashes whatever the machine culture.
                .SetAttribute("starting", datStartDSS.ToString("MM/dd/yyyy", enUSCulture))
                .SetAttribute("ending", datEndDSS.ToString("MM/dd/yyyy", enUSCulture))
            End If
            ' The flow C part is the first table's data type in upper case.
            .SetAttribute("CpartFlow", QzDataIn.HDF5ImportObj.InputTimesSeriesTables(0).DataType.ToUpper)
            ' The stage C part comes from the second table only when both tables are in use.
            ' Otherwise it repeats the first table's type, so InputTimesSeriesTables(1) is read
            ' only when both are in use.
            If QzDataIn.HDF5ImportObj.UseBothInputTimesSeriesTables Then
                .SetAttribute("CpartStage", QzDataIn.HDF5ImportObj.InputTimesSeriesTables(1).DataType.ToUpper)
            Else
                .SetAttribute("CpartStage", QzDataIn.HDF5ImportObj.InputTimesSeriesTables(0).DataType.ToUpper)
            End If
            .SetAttribute("ApartStage", QzDataIn.TSIdentifier)
            .SetAttribute("BpartStage", Bpart)
            .SetAttribute("FpartStage", FPart)
            ' The flag is written as lower-case "true" or "false".
            .SetAttribute("RatingCurve", isRatingcurve.ToString.ToLower)
        End With

    End Sub

    ''' <summary>
    ''' Sets the ByRef dates to the first and last dates the transform returns. If the list is
    ''' empty, or getting it throws, the exception is discarded and the caller's dates stay as they
    ''' were.
    ''' </summary>
    Public Sub GetHDF5StartEndDates(ByRef datStart As Date, ByRef datEnd As Date, ByVal objHDF5Import As HDF5Import)

        Dim objTrans As New HDF5Transform
        Try
            Dim lstDateHDF As List(Of Date) = objTrans.GetDatesHDF5Import(objHDF5Import)
            If lstDateHDF.Count > 0 Then
                datStart = lstDateHDF.First
                datEnd = lstDateHDF.Last
            End If

        Catch ex As Exception

        End Try
        objTrans = Nothing
    End Sub

    ''' <summary>
    ''' StartDate and EndDate are first set to the table's first and last dates. They are narrowed
    ''' only when the series spans more than a day and midnight steps are found to start and end on.
    ''' </summary>
    Public Sub GetHDF5StartEndDatesForDisplay(ByRef StartDate As Date, ByRef EndDate As Date, ByVal objHDF5Import As HDF5Import)
        ' Display the full period of record using the dates (Hourly Values) from the table
        ' This way you get back the full POR when interpolated
        ' Except when the dataset is daily you need to extend the period by a day and 
        ' then clip the begin or the end of the array to get the proper output which
        ' varies depending on the Hydrographic transform
        Dim objTrans As New HDF5Transform
        ' Used to print the start date in a fixed month/day/year layout with a zero time, which is
        ' then parsed back at 967.
        Dim enUSCulture As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
        Try
            Dim lstDateHDF As List(Of Date) = objTrans.GetDatesHDF5Import(objHDF5Import)
            ' With no dates, the ByRef arguments are left as the caller passed them.
            If lstDateHDF.Count = 0 Then
                Exit Sub
            End If

            StartDate = lstDateHDF.First
            EndDate = lstDateHDF.Last

            Dim lstDateHDFArr() As Date = lstDateHDF.ToArray
            ' The step size comes from the first two dates: 60 for hourly data, 1440 for daily
            ' data. That value chooses the final shift at 1016.
            Dim intervalInMinutes As Long = Math.Abs(DateDiff(DateInterval.Minute, lstDateHDFArr(1), lstDateHDFArr(0)))
            ' Formatting with a 00:00:00 time and parsing back truncates the start to midnight of
            ' its day, so a first step at 06:00 gives midnight of that same day.
            Dim HDFStartdate As Date = DateTime.Parse(StartDate.ToString("MM/dd/yyyy 00:00:00", enUSCulture), CultureInfo.InvariantCulture)
            Dim HDFEndDate As Date = EndDate
            ' An end date with any time of day is passed to DateSnapped with a one-day
            ' (1440-minute) step. An end exactly at midnight is kept as it is.
            If EndDate.Minute + EndDate.Second + EndDate.Hour <> 0 Then
                HDFEndDate = objTrans.DateSnapped(EndDate, 1440)
            End If
            If lstDateHDFArr.GetUpperBound(0) > 0 Then  ''There are at least 2 time steps

                ' Series covering a day or less keep their raw first and last dates.
                If Math.Abs(DateDiff(DateInterval.Minute, lstDateHDFArr(0), lstDateHDFArr(lstDateHDFArr.GetUpperBound(0)))) > 1440 Then
                    ' Looks for the truncated midnight start among the table dates. -1 means the
                    ' table has no step at that midnight.
                    Dim start_index As Long = Array.FindIndex(lstDateHDFArr, Function(s As Date) s = HDFStartdate)
                    If start_index = -1 Then
                        ' If a series type or transform is set and the first step falls exactly
                        ' one interval after midnight, midnight is put in front so the range can
                        ' start there. For hourly data whose first step is 01:00, 00:00 is
                        ' inserted.
                        If (objHDF5Import.InputTimeSeriesValues.TimeSeriesType <> HDF5Import.TSType.None OrElse
                            objHDF5Import.InputTimeSeriesValues.TimeSeriesTransformType <> HDF5Import.TransFormType.None) AndAlso
                            lstDateHDFArr(0) = DateAdd(DateInterval.Minute, intervalInMinutes, HDFStartdate) Then
                            Dim dateextendList As List(Of Date) = lstDateHDFArr.ToList
                            dateextendList.Insert(0, HDFStartdate)
                            lstDateHDFArr = dateextendList.ToArray
                            start_index = 0
                            dateextendList.Clear()
                            dateextendList = Nothing
                        Else
                            ' Otherwise the range starts at the first step that falls exactly on
                            ' midnight.
                            For index As Long = 0 To lstDateHDFArr.GetUpperBound(0)
                                If lstDateHDFArr(index).Hour = 0 AndAlso lstDateHDFArr(index).Minute = 0 AndAlso lstDateHDFArr(index).Second = 0 Then
                                    start_index = index
                                    Exit For
                                End If
                            Next
                        End If

                    End If
                    ' The end index is the exact snapped end if it is present. Otherwise the scan
                    ' below finds the last midnight step, working backwards.
                    Dim end_index As Long = Array.FindIndex(lstDateHDFArr, Function(s As Date) s = HDFEndDate)
                    If end_index = -1 Then
                        For index As Long = lstDateHDFArr.GetUpperBound(0) To 0 Step -1
                            If lstDateHDFArr(index).Hour = 0 AndAlso lstDateHDFArr(index).Minute = 0 AndAlso lstDateHDFArr(index).Second = 0 Then
                                end_index = index
                                Exit For
                            End If
                        Next

                    End If
                    Dim HDFdatesRange() As Date
                    ' Both ends must be found and in order. The copy is inclusive, so start 2 and
                    ' end 26 give 25 dates.
                    If end_index >= start_index AndAlso start_index > -1 AndAlso end_index > -1 Then
                        ReDim HDFdatesRange(CInt(end_index - start_index))
                        Array.Copy(lstDateHDFArr, start_index, HDFdatesRange, 0, end_index - start_index + 1)
                    Else
                        ' With no midnight step to start and end on, the period shown stays the
                        ' table's first to last date.
                        Exit Sub
                    End If
                    StartDate = HDFdatesRange.First
                    ' Daily data moves both ends back one day. Other intervals keep the first
                    ' midnight as the start and move only the end back one day.
                    If intervalInMinutes = 1440 Then
                        StartDate = DateAdd(DateInterval.Day, -1, HDFdatesRange.First)
                        EndDate = DateAdd(DateInterval.Day, -1, HDFdatesRange.Last)
                    Else
                        'start date only change when the transform is Daily, the start date remain the same when it's Hourly
                        ' The application will use the EFM defined period of record if the interval is hourly
                        EndDate = DateAdd(DateInterval.Day, -1, HDFdatesRange.Last)
                    End If


                End If
            End If
        Catch ex As Exception
            ' The error goes back to the caller. Throw ex raises it again with a stack trace that
            ' starts here.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reads the same row or column range from each input file and joins the values into
    ''' dictHDFData by key. All FlowRegimeInputFiles are read when time-linking multiple files,
    ''' otherwise only the first. Skip mode First replaces the dictionary with the first file and
    ''' drops N leading values from each later file. The other skip mode trims N trailing values
    ''' from each file but the last. Without skipping, every file is appended whole to what the
    ''' dictionary already holds.
    ''' </summary>
    Public Sub FillHDFDict(ByVal HDF5ImportObj As HDF5Import, ByRef dictHDFData As SortedDictionary(Of Long, Double()),
                           ByRef lstRanges As Dictionary(Of Integer, List(Of Long)),
                           ByVal intlstIndex As Integer)
        ' IIf returns Object, which is converted to Integer here. When multiple files are not
        ' time-linked, only index 0 is read.
        Dim FileCount As Integer = IIf(HDF5ImportObj.UseTimeLinkMultipleHDFFiles = True, HDF5ImportObj.FlowRegimeInputFiles.Count, 1)
        For index As Integer = 0 To FileCount - 1
            ' Lets the message loop run between files, so the window keeps repainting during long
            ' reads.
            Application.DoEvents()
            Dim strHDFFile As String = HDF5ImportObj.FlowRegimeInputFiles(index)
            ' A missing file stops the whole fill with an exception whose message includes the
            ' file path, and earlier files stay merged.
            If File.Exists(strHDFFile) = False Then Throw New Exception(EFM_RM.GetString("01169") & " " & strHDFFile & " -- " & EFM_RM.GetString("01170"))
            ' First and Last of the range list are inclusive bounds, so a range of 10 to 59 reads
            ' 50 rows, or 50 columns on the column path.
            Dim intNumberofRows As Integer = (lstRanges(intlstIndex).Last - lstRanges(intlstIndex).First) + 1   ''This is the number of rows to read in
            ' Rows mode keys the dictionary by row with one array of columns per key. The Else
            ' branch keys it by column with one array of rows per key. The skip logic is the same
            ' in both.
            If HDF5ImportObj.InputTimeSeriesValues.ColumnRowsUseRows = True Then
                If HDF5ImportObj.UseFlowRegimeInputFilesTransitionSkip = True AndAlso
                HDF5ImportObj.FlowRegimeInputFilesNumberOfTimeStepsToSkip > 0 Then
                    ' In First mode, file 0 replaces dictHDFData outright, so anything the caller
                    ' passed in is dropped.
                    If HDF5ImportObj.FlowRegimeInputFilesTransitionType = HDF5Import.TransitionType.First Then
                        If index = 0 Then
                            dictHDFData = ReadRowsDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                                   CInt(lstRanges(intlstIndex).First),
                                                   intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)
                        Else
                            Dim dictHDFDataAppend As SortedDictionary(Of Long, Double()) = ReadRowsDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                                   CInt(lstRanges(intlstIndex).First),
                                                   intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)
                            ' startIndex equal to the skip count drops each later file's first N
                            ' values. With 24 values per key per file and a skip of 2, three files
                            ' give 24 + 22 + 22 = 68.
                            AppendToSortedDictionary(dictHDFData, dictHDFDataAppend, HDF5ImportObj.FlowRegimeInputFilesNumberOfTimeStepsToSkip)
                        End If
                    Else
                        ' In the other mode the last file is appended whole and every earlier file
                        ' loses its last N values: with three files of 24 and a skip of 2, that is
                        ' 22 + 22 + 24 = 68.
                        If index = FileCount - 1 Then
                            Dim dictHDFDataAppend As SortedDictionary(Of Long, Double()) = ReadRowsDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                                   CInt(lstRanges(intlstIndex).First),
                                                   intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)
                            AppendToSortedDictionary(dictHDFData, dictHDFDataAppend, 0)

                        Else
                            Dim dictHDFDataAppend As SortedDictionary(Of Long, Double()) = ReadRowsDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                                   CInt(lstRanges(intlstIndex).First),
                                                   intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)
                            ' The trim-end helper removes the trailing steps before they are
                            ' appended.
                            AppendToSortedDictionaryTrimEnd(dictHDFData, dictHDFDataAppend, 0, HDF5ImportObj.FlowRegimeInputFilesNumberOfTimeStepsToSkip)
                        End If
                    End If


                Else
                    ' Without skipping, every file is appended to the existing contents, so the
                    ' caller is expected to pass in a dictionary that is empty or already holds
                    ' earlier data.
                    Dim dictHDFDataAppend As SortedDictionary(Of Long, Double()) = ReadRowsDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                           CInt(lstRanges(intlstIndex).First),
                                           intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)
                    AppendToSortedDictionary(dictHDFData, dictHDFDataAppend, 0)
                End If
            Else
                If HDF5ImportObj.UseFlowRegimeInputFilesTransitionSkip = True AndAlso
                   HDF5ImportObj.FlowRegimeInputFilesNumberOfTimeStepsToSkip > 0 Then
                    If HDF5ImportObj.FlowRegimeInputFilesTransitionType = HDF5Import.TransitionType.First Then
                        If index = 0 Then
                            ' Same file-joining rules as the rows path, but each key is a column
                            ' and its array holds that column's rows.
                            dictHDFData = ReadColumnDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                                   CInt(lstRanges(intlstIndex).First),
                                                   intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)
                        Else
                            Dim dictHDFDataAppend As SortedDictionary(Of Long, Double()) = ReadColumnDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                                   CInt(lstRanges(intlstIndex).First),
                                                   intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)
                            AppendToSortedDictionary(dictHDFData, dictHDFDataAppend, HDF5ImportObj.FlowRegimeInputFilesNumberOfTimeStepsToSkip)
                        End If
                    Else
                        If index = FileCount - 1 Then
                            Dim dictHDFDataAppend As SortedDictionary(Of Long, Double()) = ReadColumnDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                                   CInt(lstRanges(intlstIndex).First),
                                                   intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)
                            AppendToSortedDictionary(dictHDFData, dictHDFDataAppend, 0)
                        Else
                            Dim dictHDFDataAppend As SortedDictionary(Of Long, Double()) = ReadColumnDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                                   CInt(lstRanges(intlstIndex).First),
                                                   intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)

                            AppendToSortedDictionaryTrimEnd(dictHDFData, dictHDFDataAppend, 0, HDF5ImportObj.FlowRegimeInputFilesNumberOfTimeStepsToSkip)
                        End If
                    End If

                Else
                    Dim dictHDFDataAppend As SortedDictionary(Of Long, Double()) = ReadColumnDataRange(strHDFFile, HDF5ImportObj.InputTimesSeriesTables(0).Name,
                                           CInt(lstRanges(intlstIndex).First),
                                           intNumberofRows, HDF5ImportObj.InputTimesSeriesTables(0).TableType)
                    AppendToSortedDictionary(dictHDFData, dictHDFDataAppend, 0)

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns -901.0 for any value IsMissingData flags, and otherwise parses the text with the
    ''' current culture. strval is never changed despite being ByRef.
    ''' </summary>
    Public Function CheckSetMissingValue(ByRef strval As String, ByVal mdictMDI As IDictionary) As Double

        ' The same -901.0 marker fills the placeholder pairs that GetHDFInfo builds.
        If IsMissingData(strval, mdictMDI) Then Return -901.0

        Return Double.Parse(strval)

    End Function

    ''' <summary>
    ''' A value counts as missing when it does not parse as a number, when it is a key of mdictMDI,
    ''' when Val reads it as -901 or -902, or when a numeric key's text equals it exactly.
    ''' </summary>
    Private Function IsMissingData(ByRef strval As String, ByVal mdictMDI As IDictionary) As Boolean

        Dim bIsMDI As Boolean = False
        Dim dblValueTest As Double
        ' TryParse follows the current culture, and NumberStyles.Number allows no exponent, so
        ' "1E5" fails to parse and counts as missing.
        Dim nfi As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
        Dim bIsDbl As Boolean = Double.TryParse(strval, System.Globalization.NumberStyles.Number, nfi, dblValueTest)
        ' Contains on the IDictionary checks its keys, so a value listed as a key is missing even
        ' if it is valid numeric text.
        If bIsDbl = False OrElse mdictMDI.Contains(strval) Then
            bIsMDI = True
        ElseIf bIsDbl Then
            ' Val reads only a period as the decimal separator, so "-901.0" and "-902" are caught
            ' here whatever the culture.
            If Val(strval) = -901.0 OrElse Val(strval) = -902.0 Then
                bIsMDI = True
            Else
                Dim dblValuecompare As Double
                ' This compares text exactly, so a key "5" matches "5" but not "5.0". It catches
                ' keys that are not stored as String but whose text matches.
                For Each objVal As Object In mdictMDI.Keys
                    If Double.TryParse(Convert.ToString(objVal), System.Globalization.NumberStyles.Number, nfi, dblValuecompare) Then
                        If Convert.ToString(objVal) = strval Then
                            bIsMDI = True
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        Return bIsMDI
    End Function

    ''' <summary>
    ''' Joins the working folder and project name into "folder\project-Tables.hdf"; folder "W" and
    ''' project "P" give "W\P-Tables.hdf".
    ''' </summary>
    Public Function GetHDFProjectDatabasePathName(ByVal WorkingPath As String, ByVal ProjectNameIn As String) As String

        Return String.Format("{0}\{1}-{2}.hdf", WorkingPath, ProjectNameIn, "Tables")
    End Function

    ''' <summary>
    ''' Opens the source file, takes the dataset's attributes and row or column count if the dataset
    ''' exists, then adds fixed bookkeeping entries. Any exception is caught, so the caller always
    ''' gets a dictionary, possibly without the later entries.
    ''' </summary>
    Public Function GetHDFAttributes(ByVal HdfFileIn As String, ByVal DBPathname As String,
                                     ByVal HDFImport As HDF5Import, ByVal isRows As Boolean) As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)
        Dim enUSCulture As CultureInfo = CultureInfo.CreateSpecificCulture("en-US")
        Dim hr As H5Reader = Nothing
        Try
            hr = New H5Reader(HdfFileIn)
            ' -901 stays as the count when the dataset is not in the file, and GetHDFInfo reads it
            ' back as RowColCount.
            Dim lngRowColCount As Long = -901
            If hr.ExistsAsDataset(DBPathname) Then
                lngRowColCount = GetRowOrColCount(hr, DBPathname, isRows)
                dict = ModHDF5.HDFGetAttributes(hr, DBPathname)
            End If
            ' Add throws if the dataset already had an attribute with one of these names. The
            ' exception ends in the empty Catch, and the entries after that point are left out.
            dict.Add("DateModified", Now.ToString("MM/dd/yyyy HH:mm:ss", enUSCulture))
            dict.Add("ColumnID_1", "HDF ID")
            dict.Add("ColumnID_2", "Value")
            dict.Add("TableName_1", HDFImport.InputTimesSeriesTables(0).Name)
            dict.Add("TableName_2", IIf(HDFImport.InputTimesSeriesTables.Count > 1, HDFImport.InputTimesSeriesTables(1).Name, ""))
            dict.Add("IsRows", isRows.ToString)
            ' The Long count is stored as text through implicit conversion. GetHDFInfo converts it
            ' back to a number.
            dict.Add("RowColCount", lngRowColCount)
            dict.Add("UseHDFLabelforSuffix", HDFImport.FlowRegimeNaming.UseHDFLabelforSuffix.ToString)
            dict.Add("SuffixValue", HDFImport.FlowRegimeNaming.SuffixValue)
            dict.Add("Prefix", HDFImport.FlowRegimeNaming.Prefix)

        Catch ex As Exception

        Finally
            ' The reader is disposed in Finally, so it is closed on both the normal and the
            ' exception path.
            If IsNothing(hr) = False Then
                hr.Dispose()
                hr = Nothing
            End If
        End Try
        Return dict
    End Function

    ''' <summary>
    ''' Within one project file, copies each listed series table from the old relationship name to
    ''' the new one. Tables that do not exist are skipped.
    ''' </summary>
    Public Sub CopyHDFTablesIfExist(ByVal strHDFFileIn As String, ByVal RelationshipID_OLD As String,
                                    ByVal RelationshipID_New As String, ByVal lstOfTimeSeriesID As List(Of String))

        Dim h5write As H5Writer = Nothing
        ' Nothing is opened when the file is missing or the list is empty.
        If File.Exists(strHDFFileIn) = True AndAlso lstOfTimeSeriesID.Count > 0 Then
            h5write = New H5Writer(strHDFFileIn, True)
            For Each tsID As String In lstOfTimeSeriesID

                ' The placeholders put the series ID first: series "12" with relationship "A"
                ' gives "12_A", which is copied to "12_B".
                Dim CurrentDBpath As String = String.Format("{1}_{0}", RelationshipID_OLD, tsID)

                If h5write.ExistsAsDataset(CurrentDBpath) Then
                    Dim NewDBpath As String = String.Format("{1}_{0}", RelationshipID_New, tsID)
                    h5write.CopyTo(h5write, CurrentDBpath, NewDBpath)
                End If
            Next
        End If
        If IsNothing(h5write) = False Then
            h5write.Dispose()
            h5write = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Builds the value pairs for one series. The cached table "{series ID}_{relationship}" in the
    ''' project database is used when its row count matches the source's stored RowColCount.
    ''' Otherwise the pairs are placeholders with IDs 0 to n-1 and value -901. If the first input
    ''' file is missing, the result is an empty set with no attributes.
    ''' </summary>
    Public Function GetHDFInfo(ByVal RelationshipID As String, ByVal index As Integer, ByVal ModelDataIn As ModelData,
                               ByVal HDF_ProjectDatabase As String) As PairDataSet
        Dim IntTS_ID As Integer = ModelDataIn.TimeSeriesID(index)
        Dim ObjHDFImport As HDF5Import = ModelDataIn(index).HDF5ImportObj
        Dim HDFFile() As String = ObjHDFImport.FlowRegimeInputFiles.ToArray
        Dim FirstHDFFile As String = ""
        Dim HDFTables As String = ObjHDFImport.InputTimesSeriesTables(0).Name
        Dim IsRows As Boolean = ObjHDFImport.InputTimeSeriesValues.ColumnRowsUseRows
        ' Same naming scheme as CopyHDFTablesIfExist, with the series ID before the relationship
        ' ID.
        Dim ProjectDBpath As String = String.Format("{1}_{0}", RelationshipID, IntTS_ID)
        Dim hsr As H5Reader = Nothing
        Dim lng_AttributeRowCount As Long = 0
        Dim lngActualRowCount As Long = 0
        Dim AlldValuesInProjectDB As New List(Of dValue)
        Dim dictHDF As New Dictionary(Of String, String)
        Dim PairDatsetOutput As PairDataSet = Nothing


        If HDFFile.Count > 0 AndAlso File.Exists(HDFFile(0)) Then
            FirstHDFFile = HDFFile(0)
            dictHDF = ModHDF5.GetHDFAttributes(FirstHDFFile, HDFTables, ObjHDFImport, IsRows)

            ' The stored count comes back as text and is converted to Long. It is -901 when the
            ' source dataset was absent.
            If dictHDF.ContainsKey("RowColCount") Then lng_AttributeRowCount = dictHDF.Item("RowColCount")
            If File.Exists(HDF_ProjectDatabase) Then

                hsr = New H5Reader(HDF_ProjectDatabase)
                If hsr.ExistsAsDataset(ProjectDBpath) Then
                    lngActualRowCount = GetRowOrColCount(hsr, ProjectDBpath, True)
                End If
                ' A cached table whose row count differs from the source count is treated as out
                ' of date and is not read.
                If lng_AttributeRowCount = lngActualRowCount Then
                    Dim data(,) As Double = Nothing
                    Using h As New H5Reader(HDF_ProjectDatabase)
                        data = ModHDF5.HDFReadDatasetDouble(h, ProjectDBpath)
                        For i As Long = 0 To data.GetUpperBound(0)
                            ' Column 0 holds the ID and column 1 the value, matching ColumnID_1
                            ' "HDF ID" and ColumnID_2 "Value" in GetHDFAttributes. Convert.ToInt32
                            ' rounds the ID to the nearest whole number, and values are rounded to
                            ' 15 decimal places.
                            AlldValuesInProjectDB.Add(New dValue(Convert.ToInt32(data(i, 0)), Math.Round(data(i, 1), 15)))
                        Next
                    End Using
                    PairDatsetOutput = New PairDataSet(AlldValuesInProjectDB)
                    PairDatsetOutput.HDFInfo = CType(ObjHDFImport.Clone, HDF5Import)
                    PairDatsetOutput.HasChanged = False
                    PairDatsetOutput.Attibutes = dictHDF
                Else
                    ' A mismatch leaves AlldValuesInProjectDB empty, which sends control into the
                    ' placeholder branch below.
                    lngActualRowCount = 0

                End If
            End If
            If IsNothing(hsr) = False Then
                hsr.Dispose()
                hsr = Nothing
            End If
        End If
        ' With RowColCount 3 this gives (0,-901), (1,-901) and (2,-901). A count of -901 or 0
        ' makes the loop run zero times, so the result is an empty set that still carries the
        ' attributes.
        If AlldValuesInProjectDB.Count = 0 Then
            For i As Long = 0 To lng_AttributeRowCount - 1
                AlldValuesInProjectDB.Add(New dValue(i, -901.0))
            Next
            PairDatsetOutput = New PairDataSet(AlldValuesInProjectDB)
            PairDatsetOutput.HDFInfo = CType(ObjHDFImport.Clone, HDF5Import)
            PairDatsetOutput.HasChanged = False
            PairDatsetOutput.Attibutes = dictHDF
        End If
        Return PairDatsetOutput
    End Function

End Module
