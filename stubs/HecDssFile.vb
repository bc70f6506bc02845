' Stand-in for HEC-DSS file access (HecLib.HecDssFile), written from the library's calls only.
' It keeps its records in its own simple file format, not in HEC-DSS: a 16-byte header (the
' ASCII text "EFMDSS01" and a generation number), then binary blocks appended one per write or
' deletion. Replaying the blocks in order gives the records, keyed by upper-case pathname (a
' regular time series without its D part).
Option Strict Off

Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace HecLib

    ''' <summary>
    ''' One open file at a time, opened with ZOPEN and closed with ZCLOSE or Dispose. Every write
    ''' goes to disk at once, and every operation first takes in what other objects have written
    ''' to the same file since, so several objects on one file see each other's records.
    ''' </summary>
    Public Class HecDssFile
        Implements IDisposable

        Private Const Magic As String = "EFMDSS01"
        Private Const HeaderLength As Integer = 16
        Private Const OpenFileMark As Integer = 6
        Private Const CatalogueHeaderLines As Integer = 10
        Private Const MissingValue As Single = -901.0F

        Private Const BlockTimeSeries As Byte = 1
        Private Const BlockPairedData As Byte = 2
        Private Const BlockDelete As Byte = 3

        Private Const StatusOk As Integer = 0
        Private Const StatusNotOpen As Integer = -1
        Private Const StatusBadArgument As Integer = -2
        Private Const StatusNotFound As Integer = -3
        Private Const StatusFileError As Integer = -4

        ''' <summary>A run of consecutive time slots holding values.</summary>
        Private Class SlotRun
            Public Start As Long
            Public Values As Single()
        End Class

        Private MustInherit Class StoredRecord
        End Class

        ''' <summary>
        ''' A regular time series. Slot n is the period that ends n intervals after 1 January of
        ''' year 1. The runs are sorted by start and never overlap or touch.
        ''' </summary>
        Private Class TimeSeriesRecord
            Inherits StoredRecord
            Public Units As String = ""
            Public DataType As String = ""
            Public ReadOnly Runs As New List(Of SlotRun)
        End Class

        ''' <summary>Paired data: all ordinates, then the values of each curve in turn.</summary>
        Private Class PairedDataRecord
            Inherits StoredRecord
            Public OrdinateCount As Integer
            Public CurveCount As Integer
            Public Horizontal As Integer
            Public Units1 As String
            Public Type1 As String
            Public Units2 As String
            Public Type2 As String
            Public Flag As Integer
            Public Values As Single()
            Public Labels As String()
        End Class

        Private mFileName As String = Nothing
        Private mGeneration As Long
        Private mKnownLength As Long
        Private mBlockCount As Integer
        Private ReadOnly mRecords As New Dictionary(Of String, StoredRecord)(StringComparer.Ordinal)
        Private ReadOnly mSettings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>When True, failures are not reported on the error output; the status still tells.</summary>
        Public Property SuppressErrors As Boolean

        ''' <summary>The file table: element 0 is 6 while a file is open, else 0.</summary>
        Public Function Ifltab() As Integer()
            Return New Integer() {If(mFileName Is Nothing, 0, OpenFileMark)}
        End Function

        ''' <summary>
        ''' Opens the file, creating it when it does not exist; any file already open here is
        ''' closed first. Returns 0, or a negative status when the file cannot be opened or is not
        ''' one of this stand-in's files.
        ''' </summary>
        Public Function ZOPEN(ByVal fileName As String) As Integer
            ZCLOSE()
            If String.IsNullOrEmpty(fileName) Then
                Report("ZOPEN: no file name given.")
                Return StatusBadArgument
            End If
            Try
                Using stream As FileStream = OpenStream(fileName, FileMode.OpenOrCreate)
                    If stream.Length = 0 Then WriteHeader(stream, NewGeneration())
                    ReadNewBlocks(stream)
                End Using
            Catch ex As Exception When IsFileError(ex)
                ZCLOSE()
                Report("ZOPEN: cannot open " & fileName & ": " & ex.Message)
                Return StatusFileError
            End Try
            mFileName = fileName
            If mBlockCount > 2 * LiveBlockCount() + 16 Then Compact()
            Return StatusOk
        End Function

        Public Sub ZCLOSE()
            mFileName = Nothing
            mRecords.Clear()
            mGeneration = 0
            mKnownLength = 0
            mBlockCount = 0
        End Sub

        ''' <summary>Closes the file; it may be called more than once, and ZOPEN may follow.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ZCLOSE()
        End Sub

        ''' <summary>Keeps a setting such as ("PROGRAM", "EFM"); nothing here depends on it.</summary>
        Public Sub ZSET(ByVal item As String, ByVal value As String)
            mSettings(If(item, "")) = If(value, "")
        End Sub

        ''' <summary>
        ''' "READ" gives the lock state of the file in text: "OFF", as this stand-in never locks a
        ''' file. The number is 0.
        ''' </summary>
        Public Sub ZINQIR(ByVal item As String, ByRef text As String, ByRef number As Integer)
            number = 0
            If String.Equals(If(item, "").Trim(), "READ", StringComparison.OrdinalIgnoreCase) Then
                text = "OFF"
            Else
                text = ""
                Report("ZINQIR: unknown item " & item & ".")
            End If
        End Sub

        ''' <summary>"/A/B/C/D/E/F/" in upper case from an object with fields a to f.</summary>
        Public Function FormPathname(ByVal parts As Object) As String
            Return NormalPathname("/" & PartText(parts.a) & "/" & PartText(parts.b) & "/" & PartText(parts.c) & "/" &
                                  PartText(parts.d) & "/" & PartText(parts.e) & "/" & PartText(parts.f) & "/")
        End Function

        ''' <summary>
        ''' Writes a regular time series: values(0) is the period named by startDate, the next ones
        ''' follow at the interval of the E part. Stored values in other periods are kept; the units
        ''' and data type become those given. A stamp names the period it falls in or ends: for
        ''' 1DAY, both D 00:01 and D+1 00:00 name day D. status is 0 when written. plan is not
        ''' used (the callers pass 0).
        ''' </summary>
        Public Sub ZSRTS(ByVal pathname As String, ByVal startDate As Date, ByVal values As Single(),
                         ByVal units As String, ByVal dataType As String, ByVal plan As Integer, ByRef status As Integer)
            Dim key As String = RecordKey(pathname)
            Dim intervalTicks As Long = IntervalOf(key)
            If intervalTicks = 0 Then
                Report("ZSRTS: " & key & " has no regular interval in its E part (such as 1DAY, 1HOUR or 15MIN).")
                status = StatusBadArgument
                Return
            End If
            If values Is Nothing OrElse values.Length = 0 Then
                Report("ZSRTS: no values to write to " & key & ".")
                status = StatusBadArgument
                Return
            End If

            Using buffer As New MemoryStream(), writer As New BinaryWriter(buffer, Encoding.UTF8)
                writer.Write(BlockTimeSeries)
                writer.Write(key)
                writer.Write(SlotOf(startDate, intervalTicks))
                writer.Write(If(units, ""))
                writer.Write(If(dataType, ""))
                writer.Write(values.Length)
                For Each value As Single In values
                    writer.Write(value)
                Next
                writer.Flush()
                status = AppendBlock("ZSRTS", buffer.ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' Reads values.Length periods from the one named by startDate into values. Periods with
        ''' no value give -901. units and dataType come back as stored. Returns the number of
        ''' values read: the length of values when the record exists, else 0 (status non-zero).
        ''' plan is not used (the callers pass 0).
        ''' </summary>
        Public Function ZRRTS(ByVal pathname As String, ByVal startDate As Date, ByRef values As Single(),
                              ByRef units As String, ByRef dataType As String, ByVal plan As Integer, ByRef status As Integer) As Integer
            Dim count As Integer = If(values Is Nothing, 0, values.Length)
            Dim window As Single() = ReadWindow("ZRRTS", pathname, startDate, count, units, dataType, status)
            For i As Integer = 0 To count - 1
                values(i) = window(i)
            Next
            Return If(status = StatusOk, count, 0)
        End Function

        ''' <summary>As ZRRTS, into an array of Double.</summary>
        Public Function ZRRTSD(ByVal pathname As String, ByVal startDate As Date, ByRef values As Double(),
                               ByRef units As String, ByRef dataType As String, ByVal plan As Integer, ByRef status As Integer) As Integer
            Dim count As Integer = If(values Is Nothing, 0, values.Length)
            Dim window As Single() = ReadWindow("ZRRTSD", pathname, startDate, count, units, dataType, status)
            For i As Integer = 0 To count - 1
                values(i) = window(i)
            Next
            Return If(status = StatusOk, count, 0)
        End Function

        ''' <summary>
        ''' Writes paired data, replacing any record of that pathname: values holds the
        ''' ordinateCount ordinates, then ordinateCount values for each curve. The labels, units,
        ''' types and the other numbers are kept as given for ZRPDD. status is 0 when written.
        ''' </summary>
        Public Sub ZSPD(ByVal pathname As String, ByVal ordinateCount As Integer, ByVal curveCount As Integer, ByVal horizontal As Integer,
                        ByVal units1 As String, ByVal type1 As String, ByVal units2 As String, ByVal type2 As String,
                        ByVal values As Single(), ByVal labels As String(), ByVal plan As Integer, ByRef status As Integer)
            Dim key As String = NormalPathname(pathname)
            If Not IsPathname(key) Then
                Report("ZSPD: " & key & " is not a pathname /A/B/C/D/E/F/.")
                status = StatusBadArgument
                Return
            End If
            If ordinateCount < 1 OrElse curveCount < 1 Then
                Report("ZSPD: " & key & " needs at least one ordinate and one curve.")
                status = StatusBadArgument
                Return
            End If
            Dim valueCount As Long = CLng(ordinateCount) * (curveCount + 1)
            If values Is Nothing OrElse values.Length < valueCount Then
                Report("ZSPD: " & key & " needs " & valueCount.ToString(CultureInfo.InvariantCulture) & " values.")
                status = StatusBadArgument
                Return
            End If
            If labels Is Nothing Then labels = New String() {}

            Using buffer As New MemoryStream(), writer As New BinaryWriter(buffer, Encoding.UTF8)
                writer.Write(BlockPairedData)
                writer.Write(key)
                writer.Write(ordinateCount)
                writer.Write(curveCount)
                writer.Write(horizontal)
                writer.Write(If(units1, ""))
                writer.Write(If(type1, ""))
                writer.Write(If(units2, ""))
                writer.Write(If(type2, ""))
                writer.Write(plan)
                For i As Long = 0 To valueCount - 1
                    writer.Write(values(CInt(i)))
                Next
                writer.Write(labels.Length)
                For Each label As String In labels
                    writer.Write(If(label, ""))
                Next
                writer.Flush()
                status = AppendBlock("ZSPD", buffer.ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' Reads paired data written by ZSPD. On success status is 0 and ordinateCount is the
        ''' number of ordinates stored; values and labels are filled from the start, and are made
        ''' anew only when too short. When there is no such record, status is non-zero and
        ''' ordinateCount is 0.
        ''' </summary>
        Public Sub ZRPDD(ByVal pathname As String, ByRef ordinateCount As Integer, ByRef curveCount As Integer, ByRef horizontal As Integer,
                         ByRef units1 As String, ByRef type1 As String, ByRef units2 As String, ByRef type2 As String,
                         ByRef values As Double(), ByRef labels As String(), ByRef plan As Integer, ByRef status As Integer)
            Dim key As String = NormalPathname(pathname)
            ordinateCount = 0
            status = Refresh("ZRPDD")
            If status <> StatusOk Then Return

            Dim record As StoredRecord = Nothing
            If Not mRecords.TryGetValue(key, record) OrElse Not TypeOf record Is PairedDataRecord Then
                Report("ZRPDD: no paired data " & key & ".")
                status = StatusNotFound
                Return
            End If

            Dim paired As PairedDataRecord = DirectCast(record, PairedDataRecord)
            ordinateCount = paired.OrdinateCount
            curveCount = paired.CurveCount
            horizontal = paired.Horizontal
            units1 = paired.Units1
            type1 = paired.Type1
            units2 = paired.Units2
            type2 = paired.Type2
            plan = paired.Flag
            If values Is Nothing OrElse values.Length < paired.Values.Length Then values = New Double(paired.Values.Length - 1) {}
            For i As Integer = 0 To paired.Values.Length - 1
                values(i) = paired.Values(i)
            Next
            If labels Is Nothing OrElse labels.Length < paired.Labels.Length Then labels = New String(paired.Labels.Length - 1) {}
            For i As Integer = 0 To paired.Labels.Length - 1
                labels(i) = paired.Labels(i)
            Next
        End Sub

        ''' <summary>True when the open file holds a record of that pathname.</summary>
        Public Function ZDTYPE(ByVal pathname As String) As Boolean
            If Refresh("ZDTYPE") <> StatusOk Then Return False
            Return mRecords.ContainsKey(RecordKey(pathname))
        End Function

        ''' <summary>Deletes the record of that pathname.</summary>
        Public Sub ZDELET(ByVal pathname As String)
            Dim key As String = RecordKey(pathname)
            If Refresh("ZDELET") <> StatusOk Then Return
            If Not mRecords.ContainsKey(key) Then
                Report("ZDELET: no record " & key & ".")
                Return
            End If

            Using buffer As New MemoryStream(), writer As New BinaryWriter(buffer, Encoding.UTF8)
                writer.Write(BlockDelete)
                writer.Write(key)
                writer.Flush()
                AppendBlock("ZDELET", buffer.ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' Writes a catalogue of the open file as text: ten header lines, then one line a record
        ''' in pathname order, the record number right-aligned in columns 1-7, a blank, and the
        ''' pathname. With no file open the catalogue lists no records.
        ''' </summary>
        Public Sub MakeCat(ByVal catalogueFileName As String)
            Dim pathnames As New List(Of String)
            If Refresh("MakeCat") = StatusOk Then pathnames.AddRange(mRecords.Keys)
            pathnames.Sort(StringComparer.Ordinal)

            Dim header As String() = {
                "Catalogue of a DSS stand-in file",
                "File: " & If(mFileName, "(none open)"),
                "Written: " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                "Records: " & pathnames.Count.ToString(CultureInfo.InvariantCulture),
                "",
                "Each line below: the record number in columns 1-7, a blank, then the pathname.",
                "",
                "",
                "Number Pathname",
                "------ --------"}

            Using writer As New StreamWriter(catalogueFileName, False, New UTF8Encoding(False))
                For i As Integer = 0 To CatalogueHeaderLines - 1
                    writer.WriteLine(header(i))
                Next
                For i As Integer = 0 To pathnames.Count - 1
                    writer.WriteLine((i + 1).ToString(CultureInfo.InvariantCulture).PadLeft(7) & " " & pathnames(i))
                Next
            End Using
        End Sub

        ' ---- Reading the file ----

        Private Shared Function OpenStream(ByVal fileName As String, ByVal mode As FileMode) As FileStream
            Return New FileStream(fileName, mode, FileAccess.ReadWrite, FileShare.ReadWrite Or FileShare.Delete)
        End Function

        ''' <summary>
        ''' Takes in the blocks written since the last look, or all of them again when the file has
        ''' been rewritten since (another generation) or has shrunk. A block cut short at the end
        ''' is left for the next look.
        ''' </summary>
        Private Sub ReadNewBlocks(ByVal stream As FileStream)
            If stream.Length < HeaderLength Then Throw New InvalidDataException("the file is too short to be a stand-in DSS file")
            Dim reader As New BinaryReader(stream, Encoding.UTF8)
            stream.Position = 0
            If Encoding.ASCII.GetString(reader.ReadBytes(Magic.Length)) <> Magic Then
                Throw New InvalidDataException("the file is not a stand-in DSS file")
            End If
            Dim generation As Long = reader.ReadInt64()
            If generation <> mGeneration OrElse mKnownLength < HeaderLength OrElse stream.Length < mKnownLength Then
                mRecords.Clear()
                mBlockCount = 0
                mGeneration = generation
                mKnownLength = HeaderLength
            End If

            stream.Position = mKnownLength
            Do While stream.Position < stream.Length
                Try
                    ReadBlock(reader)
                Catch ex As EndOfStreamException
                    Exit Do
                End Try
                mKnownLength = stream.Position
                mBlockCount += 1
            Loop
        End Sub

        ''' <summary>Reads one whole block, then applies it to the records.</summary>
        Private Sub ReadBlock(ByVal reader As BinaryReader)
            Dim kind As Byte = reader.ReadByte()
            Dim key As String = reader.ReadString()
            Select Case kind
                Case BlockTimeSeries
                    Dim firstSlot As Long = reader.ReadInt64()
                    Dim units As String = reader.ReadString()
                    Dim dataType As String = reader.ReadString()
                    Dim values(ReadCount(reader) - 1) As Single
                    For i As Integer = 0 To values.Length - 1
                        values(i) = reader.ReadSingle()
                    Next
                    Dim record As StoredRecord = Nothing
                    If Not mRecords.TryGetValue(key, record) OrElse Not TypeOf record Is TimeSeriesRecord Then
                        record = New TimeSeriesRecord()
                        mRecords(key) = record
                    End If
                    Dim series As TimeSeriesRecord = DirectCast(record, TimeSeriesRecord)
                    series.Units = units
                    series.DataType = dataType
                    MergeRun(series, firstSlot, values)

                Case BlockPairedData
                    Dim paired As New PairedDataRecord()
                    paired.OrdinateCount = ReadCount(reader)
                    paired.CurveCount = ReadCount(reader)
                    paired.Horizontal = reader.ReadInt32()
                    paired.Units1 = reader.ReadString()
                    paired.Type1 = reader.ReadString()
                    paired.Units2 = reader.ReadString()
                    paired.Type2 = reader.ReadString()
                    paired.Flag = reader.ReadInt32()
                    ReDim paired.Values(CInt(CLng(paired.OrdinateCount) * (paired.CurveCount + 1)) - 1)
                    For i As Integer = 0 To paired.Values.Length - 1
                        paired.Values(i) = reader.ReadSingle()
                    Next
                    ReDim paired.Labels(ReadCount(reader) - 1)
                    For i As Integer = 0 To paired.Labels.Length - 1
                        paired.Labels(i) = reader.ReadString()
                    Next
                    mRecords(key) = paired

                Case BlockDelete
                    mRecords.Remove(key)

                Case Else
                    Throw New InvalidDataException("unknown block kind " & kind.ToString(CultureInfo.InvariantCulture))
            End Select
        End Sub

        ''' <summary>A count read from a block; a negative one means the block is damaged.</summary>
        Private Shared Function ReadCount(ByVal reader As BinaryReader) As Integer
            Dim count As Integer = reader.ReadInt32()
            If count < 0 Then Throw New InvalidDataException("a damaged block (negative count)")
            Return count
        End Function

        ''' <summary>
        ''' Puts values into the series from slot firstSlot on, over what was there; the runs that
        ''' overlap or touch the new values become one run with them.
        ''' </summary>
        Private Shared Sub MergeRun(ByVal series As TimeSeriesRecord, ByVal firstSlot As Long, ByVal values As Single())
            Dim newStart As Long = firstSlot
            Dim newEnd As Long = firstSlot + values.Length
            Dim joined As New List(Of SlotRun)
            For Each run As SlotRun In series.Runs
                Dim runEnd As Long = run.Start + run.Values.Length
                If run.Start <= firstSlot + values.Length AndAlso runEnd >= firstSlot Then
                    joined.Add(run)
                    newStart = Math.Min(newStart, run.Start)
                    newEnd = Math.Max(newEnd, runEnd)
                End If
            Next

            Dim merged As New SlotRun()
            merged.Start = newStart
            ReDim merged.Values(CInt(newEnd - newStart) - 1)
            For Each run As SlotRun In joined
                Array.Copy(run.Values, 0, merged.Values, CInt(run.Start - newStart), run.Values.Length)
                series.Runs.Remove(run)
            Next
            Array.Copy(values, 0, merged.Values, CInt(firstSlot - newStart), values.Length)

            Dim index As Integer = 0
            Do While index < series.Runs.Count AndAlso series.Runs(index).Start < newStart
                index += 1
            Loop
            series.Runs.Insert(index, merged)
        End Sub

        ''' <summary>
        ''' The count periods from the one named by startDate, -901 where nothing is stored. On
        ''' failure every value is -901 and units and dataType are empty.
        ''' </summary>
        Private Function ReadWindow(ByVal operation As String, ByVal pathname As String, ByVal startDate As Date, ByVal count As Integer,
                                    ByRef units As String, ByRef dataType As String, ByRef status As Integer) As Single()
            Dim window(count - 1) As Single
            For i As Integer = 0 To count - 1
                window(i) = MissingValue
            Next
            units = ""
            dataType = ""

            Dim key As String = RecordKey(pathname)
            Dim intervalTicks As Long = IntervalOf(key)
            If intervalTicks = 0 Then
                Report(operation & ": " & key & " has no regular interval in its E part (such as 1DAY, 1HOUR or 15MIN).")
                status = StatusBadArgument
                Return window
            End If
            status = Refresh(operation)
            If status <> StatusOk Then Return window

            Dim record As StoredRecord = Nothing
            If Not mRecords.TryGetValue(key, record) OrElse Not TypeOf record Is TimeSeriesRecord Then
                Report(operation & ": no time series " & key & ".")
                status = StatusNotFound
                Return window
            End If

            Dim series As TimeSeriesRecord = DirectCast(record, TimeSeriesRecord)
            units = series.Units
            dataType = series.DataType
            Dim firstSlot As Long = SlotOf(startDate, intervalTicks)
            For Each run As SlotRun In series.Runs
                Dim fromSlot As Long = Math.Max(run.Start, firstSlot)
                Dim toSlot As Long = Math.Min(run.Start + run.Values.Length, firstSlot + count)
                For slot As Long = fromSlot To toSlot - 1
                    window(CInt(slot - firstSlot)) = run.Values(CInt(slot - run.Start))
                Next
            Next
            Return window
        End Function

        ''' <summary>Takes in other writers' blocks before an operation; 0 when the file could be read.</summary>
        Private Function Refresh(ByVal operation As String) As Integer
            If mFileName Is Nothing Then
                Report(operation & ": no file is open.")
                Return StatusNotOpen
            End If
            Try
                Using stream As FileStream = OpenStream(mFileName, FileMode.Open)
                    ReadNewBlocks(stream)
                End Using
                Return StatusOk
            Catch ex As Exception When IsFileError(ex)
                Report(operation & ": cannot read " & mFileName & ": " & ex.Message)
                Return StatusFileError
            End Try
        End Function

        ' ---- Writing the file ----

        ''' <summary>
        ''' Appends a block after the last whole block of the file and reads it back in, so that the
        ''' records change only the way a later replay of the file changes them.
        ''' </summary>
        Private Function AppendBlock(ByVal operation As String, ByVal block As Byte()) As Integer
            If mFileName Is Nothing Then
                Report(operation & ": no file is open.")
                Return StatusNotOpen
            End If
            Try
                Using stream As FileStream = OpenStream(mFileName, FileMode.Open)
                    ReadNewBlocks(stream)
                    If stream.Length > mKnownLength Then stream.SetLength(mKnownLength)
                    stream.Position = mKnownLength
                    stream.Write(block, 0, block.Length)
                    stream.Flush()
                    ReadNewBlocks(stream)
                End Using
                Return StatusOk
            Catch ex As Exception When IsFileError(ex)
                Report(operation & ": cannot write " & mFileName & ": " & ex.Message)
                Return StatusFileError
            End Try
        End Function

        Private Shared Sub WriteHeader(ByVal stream As Stream, ByVal generation As Long)
            Dim writer As New BinaryWriter(stream, Encoding.UTF8)
            writer.Write(Encoding.ASCII.GetBytes(Magic))
            writer.Write(generation)
            writer.Flush()
        End Sub

        Private Function NewGeneration() As Long
            Dim generation As Long = Date.UtcNow.Ticks
            If generation = mGeneration Then generation += 1
            Return generation
        End Function

        ''' <summary>The number of blocks the records would take if written afresh.</summary>
        Private Function LiveBlockCount() As Integer
            Dim count As Integer = 0
            For Each record As StoredRecord In mRecords.Values
                If TypeOf record Is TimeSeriesRecord Then
                    count += DirectCast(record, TimeSeriesRecord).Runs.Count
                Else
                    count += 1
                End If
            Next
            Return count
        End Function

        ''' <summary>
        ''' Rewrites the file with the records alone, under a new generation, when most of its
        ''' blocks have been overwritten or deleted. Should that fail, the file stays as it was.
        ''' </summary>
        Private Sub Compact()
            Dim tempName As String = mFileName & ".compact"
            Try
                Using stream As New FileStream(tempName, FileMode.Create, FileAccess.Write, FileShare.None),
                      writer As New BinaryWriter(stream, Encoding.UTF8)
                    WriteHeader(stream, NewGeneration())
                    For Each pair As KeyValuePair(Of String, StoredRecord) In mRecords
                        If TypeOf pair.Value Is TimeSeriesRecord Then
                            Dim series As TimeSeriesRecord = DirectCast(pair.Value, TimeSeriesRecord)
                            For Each run As SlotRun In series.Runs
                                writer.Write(BlockTimeSeries)
                                writer.Write(pair.Key)
                                writer.Write(run.Start)
                                writer.Write(series.Units)
                                writer.Write(series.DataType)
                                writer.Write(run.Values.Length)
                                For Each value As Single In run.Values
                                    writer.Write(value)
                                Next
                            Next
                        Else
                            Dim paired As PairedDataRecord = DirectCast(pair.Value, PairedDataRecord)
                            writer.Write(BlockPairedData)
                            writer.Write(pair.Key)
                            writer.Write(paired.OrdinateCount)
                            writer.Write(paired.CurveCount)
                            writer.Write(paired.Horizontal)
                            writer.Write(paired.Units1)
                            writer.Write(paired.Type1)
                            writer.Write(paired.Units2)
                            writer.Write(paired.Type2)
                            writer.Write(paired.Flag)
                            For Each value As Single In paired.Values
                                writer.Write(value)
                            Next
                            writer.Write(paired.Labels.Length)
                            For Each label As String In paired.Labels
                                writer.Write(label)
                            Next
                        End If
                    Next
                    writer.Flush()
                End Using
                File.Copy(tempName, mFileName, True)
                File.Delete(tempName)
            Catch ex As Exception When IsFileError(ex)
                Report("ZOPEN: could not compact " & mFileName & ": " & ex.Message)
                Try
                    File.Delete(tempName)
                Catch inner As Exception When IsFileError(inner)
                End Try
            End Try
            Refresh("ZOPEN")
        End Sub

        ' ---- Pathnames and times ----

        Private Shared Function PartText(ByVal part As Object) As String
            If part Is Nothing Then Return ""
            Return CStr(part)
        End Function

        Private Shared Function NormalPathname(ByVal pathname As String) As String
            If pathname Is Nothing Then Return ""
            Return pathname.Trim().ToUpperInvariant()
        End Function

        ''' <summary>
        ''' The name a record is kept under. A regular time series is kept without its D part, which
        ''' HEC-DSS sets from the dates itself, so it is found whatever D part a caller gives.
        ''' </summary>
        Private Shared Function RecordKey(ByVal pathname As String) As String
            Dim key As String = NormalPathname(pathname)
            If IntervalOf(key) = 0 Then Return key
            Dim parts As String() = key.Split("/"c)
            parts(4) = ""
            Return String.Join("/", parts)
        End Function

        ''' <summary>True for "/A/B/C/D/E/F/": six parts between seven slashes.</summary>
        Private Shared Function IsPathname(ByVal key As String) As Boolean
            Return key.StartsWith("/", StringComparison.Ordinal) AndAlso key.EndsWith("/", StringComparison.Ordinal) AndAlso
                   key.Split("/"c).Length = 8
        End Function

        ''' <summary>
        ''' The interval in ticks that the E part names: a whole number followed by MIN, HOUR or
        ''' DAY, as in 15MIN, 6HOUR or 1DAY; 0 when the pathname has no such E part.
        ''' </summary>
        Private Shared Function IntervalOf(ByVal key As String) As Long
            If Not IsPathname(key) Then Return 0
            Dim ePart As String = key.Split("/"c)(5)
            Dim digits As Integer = 0
            Do While digits < ePart.Length AndAlso Char.IsDigit(ePart(digits))
                digits += 1
            Loop
            Dim number As Integer
            If digits = 0 OrElse Not Integer.TryParse(ePart.Substring(0, digits), NumberStyles.None, CultureInfo.InvariantCulture, number) OrElse number < 1 Then
                Return 0
            End If
            Select Case ePart.Substring(digits)
                Case "MIN"
                    Return number * TimeSpan.TicksPerMinute
                Case "HOUR"
                    Return number * TimeSpan.TicksPerHour
                Case "DAY"
                    Return number * TimeSpan.TicksPerDay
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' The slot of the period that a stamp falls in or ends: periods are counted from the
        ''' start of year 1, and a stamp on a period boundary names the period ending there.
        ''' </summary>
        Private Shared Function SlotOf(ByVal stamp As Date, ByVal intervalTicks As Long) As Long
            Return (stamp.Ticks + intervalTicks - 1) \ intervalTicks
        End Function

        ' ---- Errors ----

        Private Shared Function IsFileError(ByVal ex As Exception) As Boolean
            Return TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                   TypeOf ex Is InvalidDataException OrElse TypeOf ex Is ArgumentException OrElse
                   TypeOf ex Is NotSupportedException
        End Function

        Private Sub Report(ByVal message As String)
            If Not SuppressErrors Then Console.Error.WriteLine("HecDssFile: " & message)
        End Sub

    End Class

End Namespace
