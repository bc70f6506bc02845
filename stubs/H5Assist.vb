' Stand-in for the H5Assist HDF5 access library (H5Reader, H5Writer), which is not to be had for net48.
' It hands the real work on to Debian's libhdf5 (package libhdf5-103-1, library libhdf5_serial.so.103)
' through DllImport. It has only the members that ModHDF5.vb and HDF5Transform.vb call.
' Tables come back shaped [row, col]; a 1-D dataset or attribute counts as one column, a scalar as 1 x 1.
' Strings may be fixed-length or variable-length; trailing NULs and spaces are cut off.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace H5Assist

    ''' <summary>Reads an HDF5 file, opened read-only.</summary>
    Public Class H5Reader
        Implements IDisposable

        Private fileId As Long

        Public Sub New(path As String)
            fileId = H5Lib.OpenFile(path, False, False)
        End Sub

        ''' <summary>The whole dataset as a table.</summary>
        Public Sub ReadDataset(Of T)(path As String, ByRef data As T(,))
            data = H5Lib.ReadTable(Of T)(fileId, path, 0, -1, 0, -1)
        End Sub

        ''' <summary>Every element of the dataset in storage order.</summary>
        Public Sub ReadDataset(Of T)(path As String, ByRef data As T())
            Using h As New H5Ids
                Dim dset = h.Add(H5Lib.H5Dopen2(fileId, path, 0), "open dataset " & path)
                Dim space = h.Add(H5Lib.H5Dget_space(dset), "dataspace of " & path)
                data = New T(CInt(H5Lib.H5Sget_simple_extent_npoints(space)) - 1) {}
                H5Lib.ReadInto(dset, False, space, data)
            End Using
        End Sub

        ''' <summary>One row: a 1 x cols table.</summary>
        Public Sub ReadRows(Of T)(path As String, startRow As Long, ByRef data As T(,))
            ReadRows(path, startRow, 1, data)
        End Sub

        Public Sub ReadRows(Of T)(path As String, startRow As Long, count As Long, ByRef data As T(,))
            data = H5Lib.ReadTable(Of T)(fileId, path, startRow, count, 0, -1)
        End Sub

        ''' <summary>One column: a rows x 1 table.</summary>
        Public Sub ReadColumns(Of T)(path As String, startColumn As Long, ByRef data As T(,))
            ReadColumns(path, startColumn, 1, data)
        End Sub

        Public Sub ReadColumns(Of T)(path As String, startColumn As Long, count As Long, ByRef data As T(,))
            data = H5Lib.ReadTable(Of T)(fileId, path, 0, -1, startColumn, count)
        End Sub

        ''' <summary>
        ''' Name and .NET type of each attribute of the object at path: String, Integer, Long, Single or
        ''' Double for a scalar, the 1-D or 2-D array type for an array, Nothing for a type with no match.
        ''' </summary>
        Public Function GetAttributeNamesAndTypes(path As String) As List(Of KeyValuePair(Of String, Type))
            Dim result As New List(Of KeyValuePair(Of String, Type))
            Using h As New H5Ids
                Dim obj = h.Add(H5Lib.H5Oopen(fileId, path, 0), "open " & path)
                For Each name In H5Lib.Names(obj, True)
                    Using ha As New H5Ids
                        Dim attr = ha.Add(H5Lib.H5Aopen(obj, name, 0), "open attribute " & name)
                        Dim elem = H5Lib.ElementType(ha.Add(H5Lib.H5Aget_type(attr), "type of " & name))
                        Dim rank = H5Lib.H5Sget_simple_extent_ndims(ha.Add(H5Lib.H5Aget_space(attr), "dataspace of " & name))
                        Dim t As Type = Nothing
                        If elem IsNot Nothing Then
                            Select Case rank
                                Case 0 : t = elem
                                Case 1 : t = elem.MakeArrayType()
                                Case 2 : t = elem.MakeArrayType(2)
                            End Select
                        End If
                        result.Add(New KeyValuePair(Of String, Type)(name, t))
                    End Using
                Next
            End Using
            Return result
        End Function

        ''' <summary>
        ''' A single value. Read as String, any attribute gives text (numbers in invariant form; several
        ''' values joined with ", "). An array type for T reads the attribute as that array.
        ''' </summary>
        Public Sub ReadAttributeScalar(Of T)(path As String, name As String, ByRef value As T)
            Dim wanted = GetType(T)
            If wanted.IsArray Then
                value = DirectCast(CObj(H5Lib.ReadAttribute(fileId, path, name, wanted.GetElementType(), wanted.GetArrayRank())), T)
                Return
            End If
            Dim values = H5Lib.ReadAttribute(fileId, path, name, wanted, 1)
            If wanted Is GetType(String) AndAlso values.Length <> 1 Then
                value = DirectCast(CObj(String.Join(", ", DirectCast(values, String()))), T)
            ElseIf values.Length = 1 Then
                value = DirectCast(values.GetValue(0), T)
            Else
                Throw New InvalidOperationException(String.Format("HDF5: attribute {0} of {1} holds {2} values, not one", name, path, values.Length))
            End If
        End Sub

        Public Sub ReadAttribute(Of T)(path As String, name As String, ByRef values As T())
            values = DirectCast(H5Lib.ReadAttribute(fileId, path, name, GetType(T), 1), T())
        End Sub

        Public Sub ReadAttribute(Of T)(path As String, name As String, ByRef values As T(,))
            values = DirectCast(H5Lib.ReadAttribute(fileId, path, name, GetType(T), 2), T(,))
        End Sub

        Public Function TryReadAttributeScalar(Of T)(path As String, name As String, ByRef value As T) As Boolean
            Try
                ReadAttributeScalar(path, name, value)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function TryReadAttribute(Of T)(path As String, name As String, ByRef values As T()) As Boolean
            Try
                ReadAttribute(path, name, values)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function TryReadAttribute(Of T)(path As String, name As String, ByRef values As T(,)) As Boolean
            Try
                ReadAttribute(path, name, values)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Names (not paths) of the groups in the group at path, in name order.</summary>
        Public Function GetGroupNames(path As String) As List(Of String)
            Return H5Lib.ChildNames(fileId, path, H5Lib.H5I_GROUP)
        End Function

        ''' <summary>Names (not paths) of the datasets in the group at path, in name order.</summary>
        Public Function GetDatasetNames(path As String) As List(Of String)
            Return H5Lib.ChildNames(fileId, path, H5Lib.H5I_DATASET)
        End Function

        ''' <summary>The size of each dimension; a scalar dataset gives {1}.</summary>
        Public Function GetDatasetDimensions(path As String) As Long()
            Using h As New H5Ids
                Dim dset = h.Add(H5Lib.H5Dopen2(fileId, path, 0), "open dataset " & path)
                Dim dims = H5Lib.Dimensions(h.Add(H5Lib.H5Dget_space(dset), "dataspace of " & path))
                If dims.Length = 0 Then Return New Long() {1}
                Return Array.ConvertAll(dims, Function(d) CLng(d))
            End Using
        End Function

        ''' <summary>Element type (String, Integer, Long, Single, Double), or Nothing when there is no match.</summary>
        Public Function GetDatasetType(path As String) As Type
            Using h As New H5Ids
                Dim dset = h.Add(H5Lib.H5Dopen2(fileId, path, 0), "open dataset " & path)
                Return H5Lib.ElementType(h.Add(H5Lib.H5Dget_type(dset), "type of " & path))
            End Using
        End Function

        Public Function ExistsAsDataset(path As String) As Boolean
            Return H5Lib.Kind(fileId, path) = H5Lib.H5I_DATASET
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            H5Lib.CloseFile(fileId)
        End Sub
    End Class

    ''' <summary>Writes an HDF5 file, opened for reading and writing.</summary>
    Public Class H5Writer
        Implements IDisposable

        Private fileId As Long

        ''' <summary>An existing file is opened as it is (never emptied); a missing one is created when
        ''' createIfMissing is True, and is an error otherwise.</summary>
        Public Sub New(path As String, createIfMissing As Boolean)
            fileId = H5Lib.OpenFile(path, True, createIfMissing)
        End Sub

        Public Function ExistsAsGroup(path As String) As Boolean
            Return H5Lib.Kind(fileId, path) = H5Lib.H5I_GROUP
        End Function

        Public Function ExistsAsDataset(path As String) As Boolean
            Return H5Lib.Kind(fileId, path) = H5Lib.H5I_DATASET
        End Function

        ''' <summary>Creates one group; its parent must exist.</summary>
        Public Sub CreateGroup(path As String)
            Using h As New H5Ids
                h.Add(H5Lib.H5Gcreate2(fileId, path, 0, 0, 0), "create group " & path)
            End Using
        End Sub

        ''' <summary>A chunked rows x cols dataset of Single or Double that can grow without limit both ways.</summary>
        Public Sub Create2dExtendibleDataset(path As String, elementType As Type, rows As Long, cols As Long)
            Dim unlimited = ULong.MaxValue
            Using h As New H5Ids
                Dim space = h.Add(H5Lib.H5Screate_simple(2, {CULng(rows), CULng(cols)}, {unlimited, unlimited}), "dataspace for " & path)
                Dim dcpl = h.Add(H5Lib.H5Pcreate(H5Lib.DatasetCreateClass), "property list for " & path)
                H5Lib.Check(H5Lib.H5Pset_chunk(dcpl, 2, {ChunkSide(rows), ChunkSide(cols)}), "chunking of " & path)
                h.Add(H5Lib.H5Dcreate2(fileId, path, H5Lib.NativeType(elementType), space, 0, dcpl, 0), "create dataset " & path)
            End Using
        End Sub

        Private Shared Function ChunkSide(n As Long) As ULong
            Return CULng(If(n <= 0, 32, Math.Min(n, 256)))
        End Function

        ''' <summary>Sets a scalar string attribute on the group or dataset at path, replacing any of that name.</summary>
        Public Sub WriteAttribute(path As String, name As String, value As String)
            Dim bytes = Encoding.UTF8.GetBytes(If(value, "") & ChrW(0))
            Using h As New H5Ids
                Dim obj = h.Add(H5Lib.H5Oopen(fileId, path, 0), "open " & path)
                If H5Lib.H5Aexists(obj, name) > 0 Then H5Lib.Check(H5Lib.H5Adelete(obj, name), "delete attribute " & name)
                Dim type = h.Add(H5Lib.H5Tcopy(H5Lib.CString), "string type")
                H5Lib.Check(H5Lib.H5Tset_size(type, New IntPtr(bytes.Length)), "string size")
                H5Lib.Check(H5Lib.H5Tset_cset(type, H5Lib.H5T_CSET_UTF8), "string character set")
                Dim space = h.Add(H5Lib.H5Screate(H5Lib.H5S_SCALAR), "scalar dataspace")
                Dim attr = h.Add(H5Lib.H5Acreate2(obj, name, type, space, 0, 0), "create attribute " & name)
                H5Lib.Check(H5Lib.Pinned(bytes, Function(p) H5Lib.H5Awrite(attr, type, p)), "write attribute " & name)
            End Using
        End Sub

        ''' <summary>Removes the link at path (a dataset or a group).</summary>
        Public Sub Delete(path As String)
            H5Lib.Check(H5Lib.H5Ldelete(fileId, path, 0), "delete " & path)
        End Sub

        ''' <summary>Grows the 2-D dataset by the block's rows and writes the block below the last row.</summary>
        Public Sub AddRows(Of T)(path As String, values As T(,))
            H5Lib.Append(fileId, path, values, True)
        End Sub

        ''' <summary>Grows the 2-D dataset by the block's columns and writes the block right of the last column.</summary>
        Public Sub AddColumns(Of T)(path As String, values As T(,))
            H5Lib.Append(fileId, path, values, False)
        End Sub

        ''' <summary>Copies the object at srcPath (with its attributes) to dstPath in destination,
        ''' which may be this writer; an object already at dstPath is replaced.</summary>
        Public Sub CopyTo(destination As H5Writer, srcPath As String, dstPath As String)
            If H5Lib.Kind(destination.fileId, dstPath) >= 0 Then destination.Delete(dstPath)
            H5Lib.Check(H5Lib.H5Ocopy(fileId, srcPath, destination.fileId, dstPath, 0, 0), "copy " & srcPath & " to " & dstPath)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            H5Lib.CloseFile(fileId)
        End Sub
    End Class

    ''' <summary>HDF5 ids opened together and closed together (H5Idec_ref closes any kind of id).</summary>
    Friend NotInheritable Class H5Ids
        Implements IDisposable

        Private ReadOnly ids As New List(Of Long)

        ''' <summary>Keeps a newly opened id; a negative one is a failure and throws.</summary>
        Public Function Add(id As Long, what As String) As Long
            If id < 0 Then Throw New InvalidOperationException("HDF5: " & what & " failed")
            ids.Add(id)
            Return id
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For i = ids.Count - 1 To 0 Step -1
                H5Lib.H5Idec_ref(ids(i))
            Next
            ids.Clear()
        End Sub
    End Class

    ''' <summary>The libhdf5 calls and the shared reading and writing code.</summary>
    Friend Module H5Lib
        Private Const HdfLib As String = "libhdf5_serial.so.103"
        Friend Const H5I_GROUP As Integer = 2, H5I_DATASET As Integer = 5
        Friend Const H5S_SCALAR As Integer = 0, H5T_CSET_UTF8 As Integer = 1
        Private Const H5T_INTEGER As Integer = 0, H5T_FLOAT As Integer = 1, H5T_STRING As Integer = 3

        Private initialized As Boolean
        Private nativeInt, nativeLLong, nativeFloat, nativeDouble As Long
        Friend CString, DatasetCreateClass As Long

        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Friend Delegate Function NameVisitor(loc As Long, name As IntPtr, info As IntPtr, data As IntPtr) As Integer

        <DllImport("libdl.so.2")> Private Function dlopen(file As String, mode As Integer) As IntPtr
        End Function
        <DllImport("libdl.so.2")> Private Function dlsym(handle As IntPtr, name As String) As IntPtr
        End Function

        <DllImport(HdfLib)> Private Function H5open() As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Eset_auto2(stack As Long, func As IntPtr, data As IntPtr) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Idec_ref(id As Long) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Iget_type(id As Long) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Fopen(name As String, flags As UInteger, fapl As Long) As Long
        End Function
        <DllImport(HdfLib)> Private Function H5Fcreate(name As String, flags As UInteger, fcpl As Long, fapl As Long) As Long
        End Function
        <DllImport(HdfLib)> Private Function H5Fclose(file As Long) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Oopen(loc As Long, name As String, lapl As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Ocopy(srcLoc As Long, srcName As String, dstLoc As Long, dstName As String, ocpypl As Long, lcpl As Long) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Ldelete(loc As Long, name As String, lapl As Long) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Literate(group As Long, indexType As Integer, order As Integer, idx As IntPtr, op As NameVisitor, data As IntPtr) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Gcreate2(loc As Long, name As String, lcpl As Long, gcpl As Long, gapl As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Dopen2(loc As Long, name As String, dapl As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Dcreate2(loc As Long, name As String, type As Long, space As Long, lcpl As Long, dcpl As Long, dapl As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Dget_space(dset As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Dget_type(dset As Long) As Long
        End Function
        <DllImport(HdfLib)> Private Function H5Dread(dset As Long, memType As Long, memSpace As Long, fileSpace As Long, xfer As Long, buf As IntPtr) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Dwrite(dset As Long, memType As Long, memSpace As Long, fileSpace As Long, xfer As Long, buf As IntPtr) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Dset_extent(dset As Long, dims As ULong()) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Dvlen_reclaim(type As Long, space As Long, xfer As Long, buf As IntPtr) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Aopen(obj As Long, name As String, aapl As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Acreate2(obj As Long, name As String, type As Long, space As Long, acpl As Long, aapl As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Aexists(obj As Long, name As String) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Adelete(obj As Long, name As String) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Aget_space(attr As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Aget_type(attr As Long) As Long
        End Function
        <DllImport(HdfLib)> Private Function H5Aread(attr As Long, memType As Long, buf As IntPtr) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Awrite(attr As Long, memType As Long, buf As IntPtr) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Aiterate2(obj As Long, indexType As Integer, order As Integer, idx As IntPtr, op As NameVisitor, data As IntPtr) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Screate(type As Integer) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Screate_simple(rank As Integer, dims As ULong(), maxDims As ULong()) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Sget_simple_extent_ndims(space As Long) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Sget_simple_extent_dims(space As Long, dims As ULong(), maxDims As ULong()) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Sget_simple_extent_npoints(space As Long) As Long
        End Function
        <DllImport(HdfLib)> Private Function H5Sselect_hyperslab(space As Long, op As Integer, start As ULong(), stride As ULong(), count As ULong(), block As ULong()) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Tcopy(type As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Tset_size(type As Long, size As IntPtr) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Tget_size(type As Long) As IntPtr
        End Function
        <DllImport(HdfLib)> Private Function H5Tget_class(type As Long) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Tget_sign(type As Long) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Tget_cset(type As Long) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Tset_cset(type As Long, cset As Integer) As Integer
        End Function
        <DllImport(HdfLib)> Private Function H5Tis_variable_str(type As Long) As Integer
        End Function
        <DllImport(HdfLib)> Friend Function H5Pcreate(cls As Long) As Long
        End Function
        <DllImport(HdfLib)> Friend Function H5Pset_chunk(plist As Long, rank As Integer, dims As ULong()) As Integer
        End Function

        ''' <summary>Starts the library once, silences its printed error stack (failures come back as
        ''' negative results) and reads the predefined type and class ids it keeps in globals.</summary>
        Private Sub Init()
            SyncLock GetType(H5Lib)
                If initialized Then Return
                Check(H5open(), "H5open")
                H5Eset_auto2(0, IntPtr.Zero, IntPtr.Zero)
                Dim handle = dlopen(HdfLib, 2) ' RTLD_NOW
                If handle = IntPtr.Zero Then Throw New DllNotFoundException(HdfLib)
                Dim read = Function(symbol As String) As Long
                               Dim address = dlsym(handle, symbol)
                               If address = IntPtr.Zero Then Throw New EntryPointNotFoundException(symbol)
                               Return Marshal.ReadInt64(address)
                           End Function
                nativeInt = read("H5T_NATIVE_INT_g")
                nativeLLong = read("H5T_NATIVE_LLONG_g")
                nativeFloat = read("H5T_NATIVE_FLOAT_g")
                nativeDouble = read("H5T_NATIVE_DOUBLE_g")
                CString = read("H5T_C_S1_g")
                DatasetCreateClass = read("H5P_CLS_DATASET_CREATE_ID_g")
                initialized = True
            End SyncLock
        End Sub

        Friend Sub Check(status As Integer, what As String)
            If status < 0 Then Throw New InvalidOperationException("HDF5: " & what & " failed")
        End Sub

        Friend Function OpenFile(path As String, writable As Boolean, createIfMissing As Boolean) As Long
            Init()
            ' The library's callers pass Windows-style paths, which Mono's IO maps (MONO_IOMAP) but libhdf5 does not.
            If System.IO.Path.DirectorySeparatorChar = "/"c Then path = path.Replace("\"c, "/"c)
            Dim id As Long
            If writable AndAlso createIfMissing AndAlso Not File.Exists(path) Then
                id = H5Fcreate(path, 4UI, 0, 0) ' H5F_ACC_EXCL
            Else
                id = H5Fopen(path, If(writable, 1UI, 0UI), 0) ' H5F_ACC_RDWR / H5F_ACC_RDONLY
            End If
            If id < 0 Then Throw New IOException("HDF5: cannot " & If(writable, "open for writing ", "open ") & path)
            Return id
        End Function

        ''' <summary>Closes the file; harmless when already closed.</summary>
        Friend Sub CloseFile(ByRef fileId As Long)
            If fileId > 0 Then H5Fclose(fileId)
            fileId = -1
        End Sub

        ''' <summary>H5I_GROUP, H5I_DATASET (or another object kind) for what path leads to; -1 when nothing does.</summary>
        Friend Function Kind(loc As Long, path As String) As Integer
            Dim id = H5Oopen(loc, path, 0)
            If id < 0 Then Return -1
            Dim k = H5Iget_type(id)
            H5Idec_ref(id)
            Return k
        End Function

        ''' <summary>Names of the links in a group (isAttribute False) or of an object's attributes.</summary>
        Friend Function Names(id As Long, isAttribute As Boolean) As List(Of String)
            Dim found As New List(Of String)
            Dim visit As NameVisitor = Function(loc, name, info, data)
                                           found.Add(Utf8(name))
                                           Return 0
                                       End Function
            ' Index by name (0), increasing order (0), from the start (idx NULL).
            If isAttribute Then
                Check(H5Aiterate2(id, 0, 0, IntPtr.Zero, visit, IntPtr.Zero), "list attributes")
            Else
                Check(H5Literate(id, 0, 0, IntPtr.Zero, visit, IntPtr.Zero), "list group")
            End If
            GC.KeepAlive(visit)
            Return found
        End Function

        Friend Function ChildNames(fileId As Long, path As String, wantedKind As Integer) As List(Of String)
            Using h As New H5Ids
                Dim group = h.Add(H5Oopen(fileId, path, 0), "open group " & path)
                Return Names(group, False).FindAll(Function(n) Kind(group, n) = wantedKind)
            End Using
        End Function

        Private Function Utf8(p As IntPtr) As String
            If p = IntPtr.Zero Then Return ""
            Dim n = 0
            Do While Marshal.ReadByte(p, n) <> 0
                n += 1
            Loop
            Dim bytes(n - 1) As Byte
            Marshal.Copy(p, bytes, 0, n)
            Return Encoding.UTF8.GetString(bytes)
        End Function

        Friend Function Dimensions(space As Long) As ULong()
            Dim dims(H5Sget_simple_extent_ndims(space) - 1) As ULong
            Check(H5Sget_simple_extent_dims(space, dims, Nothing), "dimensions")
            Return dims
        End Function

        ''' <summary>The .NET element type for an HDF5 type, or Nothing when there is no match.</summary>
        Friend Function ElementType(type As Long) As Type
            Dim size = H5Tget_size(type).ToInt64()
            Select Case H5Tget_class(type)
                Case H5T_INTEGER
                    Return If(size < 4 OrElse (size = 4 AndAlso H5Tget_sign(type) = 1), GetType(Integer), GetType(Long))
                Case H5T_FLOAT
                    Return If(size <= 4, GetType(Single), GetType(Double))
                Case H5T_STRING
                    Return GetType(String)
            End Select
            Return Nothing
        End Function

        Friend Function NativeType(t As Type) As Long
            If t Is GetType(Single) Then Return nativeFloat
            If t Is GetType(Double) Then Return nativeDouble
            If t Is GetType(Integer) Then Return nativeInt
            If t Is GetType(Long) Then Return nativeLLong
            Throw New NotSupportedException("HDF5 stand-in: no numeric type for " & t.Name)
        End Function

        Friend Function Pinned(buffer As Array, action As Func(Of IntPtr, Integer)) As Integer
            Dim pin = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Try
                Return action(pin.AddrOfPinnedObject())
            Finally
                pin.Free()
            End Try
        End Function

        ''' <summary>Rows and columns of a dataspace: a scalar is 1 x 1 and a 1-D one is n x 1.</summary>
        Private Function TableShape(dims As ULong()) As Long()
            If dims.Length > 2 Then Throw New NotSupportedException("HDF5 stand-in: more than two dimensions")
            Return {If(dims.Length > 0, CLng(dims(0)), 1L), If(dims.Length > 1, CLng(dims(1)), 1L)}
        End Function

        ''' <summary>A block of a dataset as a [row, col] table; a negative count means "to the end".</summary>
        Friend Function ReadTable(Of T)(fileId As Long, path As String, row0 As Long, rows As Long, col0 As Long, cols As Long) As T(,)
            Using h As New H5Ids
                Dim dset = h.Add(H5Dopen2(fileId, path, 0), "open dataset " & path)
                Dim space = h.Add(H5Dget_space(dset), "dataspace of " & path)
                Dim dims = Dimensions(space)
                Dim shape = TableShape(dims)
                If rows < 0 Then rows = shape(0) - row0
                If cols < 0 Then cols = shape(1) - col0
                If row0 < 0 OrElse col0 < 0 OrElse rows < 0 OrElse cols < 0 OrElse row0 + rows > shape(0) OrElse col0 + cols > shape(1) Then
                    Throw New ArgumentOutOfRangeException(path, String.Format("rows {0}+{1}, columns {2}+{3} lie outside {4} x {5}", row0, rows, col0, cols, shape(0), shape(1)))
                End If
                If dims.Length > 0 Then
                    Dim start = {CULng(row0), CULng(col0)}, count = {CULng(rows), CULng(cols)}
                    ReDim Preserve start(dims.Length - 1), count(dims.Length - 1)
                    Check(H5Sselect_hyperslab(space, 0, start, Nothing, count, Nothing), "select in " & path) ' H5S_SELECT_SET
                End If
                Dim data(CInt(rows) - 1, CInt(cols) - 1) As T
                ReadInto(dset, False, space, data)
                Return data
            End Using
        End Function

        ''' <summary>A whole attribute as a 1-D array (rank 1) or a [row, col] table (rank 2).</summary>
        Friend Function ReadAttribute(fileId As Long, path As String, name As String, elem As Type, rank As Integer) As Array
            Using h As New H5Ids
                Dim obj = h.Add(H5Oopen(fileId, path, 0), "open " & path)
                Dim attr = h.Add(H5Aopen(obj, name, 0), "open attribute " & name & " of " & path)
                Dim space = h.Add(H5Aget_space(attr), "dataspace of attribute " & name)
                Dim result As Array
                If rank = 2 Then
                    Dim shape = TableShape(Dimensions(space))
                    result = Array.CreateInstance(elem, shape(0), shape(1))
                Else
                    result = Array.CreateInstance(elem, H5Sget_simple_extent_npoints(space))
                End If
                ReadInto(attr, True, space, result)
                Return result
            End Using
        End Function

        ''' <summary>
        ''' Reads the selected elements of a dataset (or all of an attribute) into dest, in C order.
        ''' Numbers are converted by libhdf5; strings may be fixed- or variable-length; a String dest
        ''' given numbers gets their text.
        ''' </summary>
        Friend Sub ReadInto(obj As Long, isAttribute As Boolean, fileSpace As Long, dest As Array)
            Dim n = dest.Length
            If n = 0 Then Return
            Dim elem = dest.GetType().GetElementType()
            Using h As New H5Ids
                Dim memSpace = h.Add(H5Screate_simple(1, {CULng(n)}, Nothing), "memory dataspace")
                Dim fileType = h.Add(If(isAttribute, H5Aget_type(obj), H5Dget_type(obj)), "stored type")
                Dim read = Function(memType As Long, p As IntPtr) As Integer
                               Return If(isAttribute, H5Aread(obj, memType, p), H5Dread(obj, memType, memSpace, fileSpace, 0, p))
                           End Function
                If elem IsNot GetType(String) Then
                    Check(Pinned(dest, Function(p) read(NativeType(elem), p)), "read")
                    Return
                End If
                Dim text(n - 1) As String
                If H5Tget_class(fileType) <> H5T_STRING Then
                    ' A type with no .NET match (an enum, say) is tried as Long; libhdf5 refuses what it cannot convert.
                    Dim numType = If(ElementType(fileType), GetType(Long))
                    Dim numbers = Array.CreateInstance(numType, n)
                    Check(Pinned(numbers, Function(p) read(NativeType(numType), p)), "read")
                    For k = 0 To n - 1
                        text(k) = Convert.ToString(numbers.GetValue(k), CultureInfo.InvariantCulture)
                    Next
                ElseIf H5Tis_variable_str(fileType) > 0 Then
                    Dim memType = h.Add(H5Tcopy(CString), "string type")
                    Check(H5Tset_size(memType, New IntPtr(-1)), "string size") ' H5T_VARIABLE
                    Check(H5Tset_cset(memType, H5Tget_cset(fileType)), "string character set")
                    Dim pointers(n - 1) As IntPtr
                    Check(Pinned(pointers, Function(p)
                                               Dim status = read(memType, p)
                                               If status < 0 Then Return status
                                               For k = 0 To n - 1
                                                   text(k) = Utf8(pointers(k))
                                               Next
                                               Return H5Dvlen_reclaim(memType, memSpace, 0, p)
                                           End Function), "read strings")
                Else
                    ' Read with the stored type itself, so no padding conversion can cut a character.
                    Dim memType = h.Add(H5Tcopy(fileType), "string type")
                    Dim size = CInt(H5Tget_size(fileType).ToInt64())
                    Dim bytes(n * size - 1) As Byte
                    Check(Pinned(bytes, Function(p) read(memType, p)), "read strings")
                    For k = 0 To n - 1
                        Dim s = Encoding.UTF8.GetString(bytes, k * size, size)
                        Dim nul = s.IndexOf(ChrW(0))
                        text(k) = If(nul >= 0, s.Substring(0, nul), s)
                    Next
                End If
                Dim cols = If(dest.Rank = 2, dest.GetLength(1), 1)
                For k = 0 To n - 1
                    Dim s = text(k).TrimEnd(" "c, ChrW(0))
                    If dest.Rank = 2 Then dest.SetValue(s, k \ cols, k Mod cols) Else dest.SetValue(s, k)
                Next
            End Using
        End Sub

        ''' <summary>Grows a 2-D dataset by the block's rows (atRows) or columns and writes the block there.</summary>
        Friend Sub Append(Of T)(fileId As Long, path As String, values As T(,), atRows As Boolean)
            Dim bRows = CLng(values.GetLength(0)), bCols = CLng(values.GetLength(1))
            If bRows = 0 OrElse bCols = 0 Then Return
            Using h As New H5Ids
                Dim dset = h.Add(H5Dopen2(fileId, path, 0), "open dataset " & path)
                Dim dims = Dimensions(h.Add(H5Dget_space(dset), "dataspace of " & path))
                If dims.Length <> 2 Then Throw New NotSupportedException("HDF5 stand-in: " & path & " is not a 2-D dataset")
                Dim rows = CLng(dims(0)), cols = CLng(dims(1))
                Dim start, newDims As ULong()
                If atRows Then
                    start = {CULng(rows), 0UL}
                    newDims = {CULng(rows + bRows), CULng(Math.Max(cols, bCols))}
                Else
                    start = {0UL, CULng(cols)}
                    newDims = {CULng(Math.Max(rows, bRows)), CULng(cols + bCols)}
                End If
                Check(H5Dset_extent(dset, newDims), "extend " & path)
                Dim fileSpace = h.Add(H5Dget_space(dset), "dataspace of " & path)
                Dim count = {CULng(bRows), CULng(bCols)}
                Check(H5Sselect_hyperslab(fileSpace, 0, start, Nothing, count, Nothing), "select in " & path)
                Dim memSpace = h.Add(H5Screate_simple(2, count, Nothing), "memory dataspace")
                Check(Pinned(values, Function(p) H5Dwrite(dset, NativeType(GetType(T)), memSpace, fileSpace, 0, p)), "write " & path)
            End Using
        End Sub
    End Module

End Namespace
