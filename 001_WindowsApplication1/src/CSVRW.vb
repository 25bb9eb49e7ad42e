' Records the public fields of an object, or of each element of an array, as rows of a Shift_JIS
' CSV file, and reads the newest row back into such objects. Writing goes through one of two
' private routines that decide, per file path, whether a call restarts the file and whether it
' adds a row. Both routines then pass the text work to WriteCSVHeader and WriteCSVDataLine, which
' walk the fields by reflection in the same order with the same filters, so the columns line up.
' The two shared lists form one table of per-path counters that lasts for the whole process.
' Errors are shown in a message box and not thrown to the caller.
Imports System.IO
Imports System.Text
Imports System.Reflection

Public Class CSVRW

    ''' <summary>
    ''' Used both for writing and for TextFieldParser when reading, so files written here are read
    ''' back with the same encoding.
    ''' </summary>
    Private Shared SHIFT_JIS As Encoding = Encoding.GetEncoding("Shift_JIS")
    ''' <summary>
    ''' The standard "E" format gives one digit before the point, six after and a three-digit
    ''' exponent, so 12.345 becomes 1.234500E+001. Only seven significant digits are kept: 123456789
    ''' is written as 1.234568E+008 and reads back as 123456800.
    ''' </summary>
    Private Shared FORMAT As String = "E"
    ''' <summary>
    ''' Runs parallel to listOfCounters, so the path at position k owns the counter at position k.
    ''' Entries are added on first use and never removed, and paths are matched as exact strings, so
    ''' two spellings of one file get separate counters.
    ''' </summary>
    Private Shared listOfFiles As New List(Of String)
    ''' <summary>
    ''' The fixed-interval writer keeps its place in the interval cycle here, and the time writer
    ''' keeps the number of the last saveCycle period it wrote. Both writers share one entry per
    ''' path, so using both on one path mixes the two meanings.
    ''' </summary>
    Private Shared listOfCounters As New List(Of Integer)

    ''' <summary>
    ''' Private, so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' 新規CSVファイル作成によるデータ格納
    ''' </summary>
    Public Shared Sub CreateNewCsv(ByVal filepath As String, ByVal chartTime As Double, ByVal data As Object, ByVal interval As Integer, Optional ByVal names() As String = Nothing)
        ' Always restarts the file, even when chartTime is not 0, and writes a header plus a first
        ' data row.
        WriteCsvByFixedIntervals(filepath, chartTime, data, interval, True, names)
    End Sub

    ''' <summary>
    ''' CSVファイル書き込みによるデータ格納
    ''' </summary>
    Public Shared Sub WriteCsv(ByVal filepath As String, ByVal chartTime As Double, ByVal data As Object, ByVal interval As Integer, Optional ByVal names() As String = Nothing)
        ' Appends unless chartTime is 0. A row is kept only on one call in every interval.
        WriteCsvByFixedIntervals(filepath, chartTime, data, interval, False, names)
    End Sub

    ''' <summary>
    ''' CSVファイル書き込みによるデータ格納
    ''' </summary>
    Private Shared Sub WriteCsvByFixedIntervals(ByVal filepath As String, ByVal chartTime As Double, ByVal data As Object, ByVal interval As Integer, ByVal createNew As Boolean, Optional ByVal names() As String = Nothing)

        ' This check comes before any counter entry is made, so a call with no data leaves the
        ' per-path state untouched.
        If (data Is Nothing) Then
            MessageBox.Show("データがありません。")
            Exit Sub
        End If

        Dim index As Integer = listOfFiles.IndexOf(filepath)
        Dim counter As Integer
        ' A path seen for the first time gets counter 0, so its first call writes a row.
        If (index < 0) Then
            listOfFiles.Add(filepath)
            index = listOfFiles.Count - 1
            listOfCounters.Add(0)
            counter = 0
        Else
            counter = listOfCounters(index)
        End If

        Dim writer As StreamWriter = Nothing
        Try
            ' A chartTime of exactly 0 counts as the start of a new run and restarts the file,
            ' even when called through WriteCsv.
            If (chartTime = 0 OrElse createNew) Then

                ' The earlier file is kept as filepath.bk and replaces any older backup, so only
                ' one earlier run survives.
                If (System.IO.File.Exists(filepath)) Then
                    Dim backFileName As String = filepath & ".bk"
                    If (System.IO.File.Exists(backFileName)) Then
                        System.IO.File.Delete(backFileName)
                    End If
                    System.IO.File.Move(filepath, backFileName)
                End If

                writer = New StreamWriter(filepath, False, SHIFT_JIS)
                WriteCSVHeader(writer, data, names)
                ' Resetting here makes sure the new file gets a data row right under its header.
                counter = 0

            Else
                writer = New StreamWriter(filepath, True, SHIFT_JIS)
            End If

            ' Counter 0 marks the call that records. The other calls in the cycle open and close
            ' the file but add nothing.
            If (counter = 0) Then
                WriteCSVDataLine(writer, chartTime, data, names)
            End If

            ' The counter runs 0, 1, …, interval-1 and then wraps. With interval 3 the calls
            ' write, skip, skip, write and so on. An interval of 1 or less keeps it at 0, so every
            ' call writes.
            If (counter >= interval - 1) Then
                counter = 0
            Else
                counter = counter + 1
            End If
            ' This line is reached only when nothing threw, so a failed write leaves the stored
            ' counter as it was.
            listOfCounters(index) = counter

        Catch ex As Exception
            ' Failures such as a locked file, a failed backup move or an unconvertible field are
            ' shown to the user and swallowed, and the caller is not told.
            MessageBox.Show("ファイルの書き込みに失敗しました。" + Environment.NewLine + ex.Message)
        Finally
            If (writer IsNot Nothing) Then
                writer.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' 新規CSVファイル作成によるデータ格納
    ''' </summary>
    Public Shared Sub CreateNewCsvByTime(ByVal filepath As String, ByVal chartTime As Double, ByVal data As Object, ByVal saveCycle As Double, Optional ByVal names() As String = Nothing)
        ' Restarts the file with a header. After that, rows follow at most once per saveCycle of
        ' chartTime.
        WriteCsvByTime(filepath, chartTime, data, saveCycle, True, names)
    End Sub

    ''' <summary>
    ''' CSVファイル書き込みによるデータ格納
    ''' </summary>
    Public Shared Sub WriteCsvByTime(ByVal filepath As String, ByVal chartTime As Double, ByVal data As Object, ByVal saveCycle As Double, Optional ByVal names() As String = Nothing)
        ' Appends at most one row per saveCycle period of chartTime. A chartTime of 0 restarts the
        ' file.
        WriteCsvByTime(filepath, chartTime, data, saveCycle, False, names)
    End Sub

    ''' <summary>
    ''' CSVファイル書き込みによるデータ格納
    ''' </summary>
    Private Shared Sub WriteCsvByTime(ByVal filepath As String, ByVal chartTime As Double, ByVal data As Object, ByVal saveCycle As Double, ByVal createNew As Boolean, Optional ByVal names() As String = Nothing)

        If (data Is Nothing) Then
            MessageBox.Show("データがありません。")
            Exit Sub
        End If

        Dim index As Integer = listOfFiles.IndexOf(filepath)
        Dim counter As Integer
        If (index < 0) Then
            listOfFiles.Add(filepath)
            index = listOfFiles.Count - 1
            listOfCounters.Add(0)
            counter = 0
        Else
            counter = listOfCounters(index)
        End If

        Dim writer As StreamWriter = Nothing
        Dim nowCounter As Integer
        Try
            ' Uses the same restart and backup rule as the fixed-interval writer.
            If (chartTime = 0 OrElse createNew) Then

                If (System.IO.File.Exists(filepath)) Then
                    Dim backFileName As String = filepath & ".bk"
                    If (System.IO.File.Exists(backFileName)) Then
                        System.IO.File.Delete(backFileName)
                    End If
                    System.IO.File.Move(filepath, backFileName)
                End If

                writer = New StreamWriter(filepath, False, SHIFT_JIS)
                WriteCSVHeader(writer, data, names)

                If (saveCycle > 0) Then
                    ' The counter becomes the current period number, so the restarting call holds
                    ' only the header. With saveCycle 0.5 and chartTime 0.2 the counter is 0, and
                    ' the first row is written once chartTime reaches 0.5, which is period 1. For
                    ' a ratio beyond Integer range, CInt throws and the Catch reports it.
                    counter = CInt(Math.Floor(chartTime / saveCycle))
                Else
                    ' This -1, together with the nowCounter of -1 below, makes a saveCycle of zero
                    ' or less write a row on every call.
                    counter = -1
                End If
                listOfCounters(index) = counter

            Else
                writer = New StreamWriter(filepath, True, SHIFT_JIS)
            End If

            nowCounter = -1
            If (saveCycle > 0) Then
                nowCounter = CInt(Math.Floor(chartTime / saveCycle))
            End If

            ' A row is written when chartTime has entered a later period than the last one
            ' written. Skipping several periods at once still gives only one row. If chartTime
            ' goes backwards, nothing is written until it passes the stored period again.
            If (counter < nowCounter OrElse nowCounter = -1) Then
                WriteCSVDataLine(writer, chartTime, data, names)
                ' Stores the period just written, so further calls in the same period add nothing.
                listOfCounters(index) = nowCounter
            End If

        Catch ex As Exception
            MessageBox.Show("ファイルの書き込みに失敗しました。" + Environment.NewLine + ex.Message)
        Finally
            If (writer IsNot Nothing) Then
                writer.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The header row has a "time" column and then one quoted name per recorded field, each
    ''' followed by a comma, so the row ends with a comma. For an array the names repeat for each
    ''' index: two elements with fields A and B give "time","A(0)","B(0)","A(1)","B(1)",.
    ''' </summary>
    Private Shared Sub WriteCSVHeader(ByVal writer As StreamWriter, ByVal data As Object, ByVal names() As String)

        writer.Write("""time"",")

        Dim typeOfElement As Type = data.GetType()
        Dim fields() As FieldInfo
        If (typeOfElement.IsArray) Then
            ' The declared element type decides the columns, so fields that exist only on derived
            ' element types are not written.
            fields = typeOfElement.GetElementType().GetFields()
        Else
            fields = typeOfElement.GetFields()
        End If

        If (typeOfElement.IsArray) Then

            With CType(data, Array)

                For n = 0 To .GetUpperBound(0)

                    For i = 0 To fields.GetUpperBound(0)

                        ' Only value-type and String fields become columns, and Const (IsLiteral)
                        ' and ReadOnly (IsInitOnly) fields are left out. WriteCSVDataLine writes
                        ' values for exactly these fields, so header and data stay aligned.
                        If (fields(i).FieldType.IsValueType OrElse fields(i).FieldType Is GetType(String)) Then
                            If (Not fields(i).IsLiteral) Then
                                If (Not fields(i).IsInitOnly) Then

                                    Dim fieldName As String = fields(i).Name

                                    ' When names is given, only fields whose exact names appear in
                                    ' it are written. Names that match no field are ignored.
                                    If (names Is Nothing) Then
                                        writer.Write("""" & fieldName + "(" + CStr(n) + ")"",")
                                    ElseIf (names.Contains(fieldName)) Then
                                        writer.Write("""" & fieldName + "(" + CStr(n) + ")"",")
                                    End If

                                End If
                            End If
                        End If

                    Next

                Next

            End With

        Else

            For i = 0 To fields.GetUpperBound(0)

                If (fields(i).FieldType.IsValueType OrElse fields(i).FieldType Is GetType(String)) Then
                    If (Not fields(i).IsLiteral) Then
                        If (Not fields(i).IsInitOnly) Then

                            Dim fieldName As String = fields(i).Name

                            If (names Is Nothing) Then
                                writer.Write("""" & fieldName & """,")
                            ElseIf (names.Contains(fieldName)) Then
                                writer.Write("""" & fieldName & """,")
                            End If

                        End If
                    End If
                End If

            Next

        End If

        writer.WriteLine()

    End Sub

    ''' <summary>
    ''' Writes one row: chartTime in the "E" format, then each recorded field's value in the
    ''' header's order. Every cell is quoted and followed by a comma.
    ''' </summary>
    Private Shared Sub WriteCSVDataLine(ByVal writer As StreamWriter, ByVal charttime As Double, ByVal data As Object, ByVal names() As String)

        Dim typeOfElement As Type = data.GetType()
        Dim fields() As FieldInfo
        If (typeOfElement.IsArray) Then
            fields = typeOfElement.GetElementType().GetFields()
        Else
            fields = typeOfElement.GetFields()
        End If

        writer.Write("""" & charttime.ToString(FORMAT) & """,")

        If (data.GetType().IsArray) Then

            With CType(data, Array)

                For n = 0 To .GetUpperBound(0)

                    For i = 0 To fields.GetUpperBound(0)

                        If (Not fields(i).IsLiteral) Then
                            If (Not fields(i).IsInitOnly) Then

                                Dim fieldName As String = fields(i).Name

                                If (names Is Nothing) Then

                                    ' String and Boolean values are written as text, and
                                    ' Boolean.Parse in SetValue accepts the True and False written
                                    ' here. Every other value type goes through CDbl and the "E"
                                    ' format, so a value type that CDbl cannot convert throws, and
                                    ' the cells already written stay in the file.
                                    If (fields(i).FieldType Is GetType(String) OrElse fields(i).FieldType Is GetType(Boolean)) Then
                                        writer.Write("""" & fields(i).GetValue(data(n)) & """,")
                                    ElseIf (fields(i).FieldType.IsValueType) Then
                                        writer.Write("""" & CDbl(fields(i).GetValue(data(n))).ToString(FORMAT) & """,")
                                    End If

                                ElseIf (names.Contains(fieldName)) Then

                                    If (fields(i).FieldType Is GetType(String) OrElse fields(i).FieldType Is GetType(Boolean)) Then
                                        writer.Write("""" & fields(i).GetValue(data(n)) & """,")
                                    ElseIf (fields(i).FieldType.IsValueType) Then
                                        writer.Write("""" & CDbl(fields(i).GetValue(data(n))).ToString(FORMAT) & """,")
                                    End If

                                End If

                            End If
                        End If

                    Next

                Next

            End With

        Else

            ' Uses the same filters and formatting as the array branch, reading the fields from
            ' data itself.
            For i = 0 To fields.GetUpperBound(0)

                If (Not fields(i).IsLiteral) Then
                    If (Not fields(i).IsInitOnly) Then

                        Dim fieldName As String = fields(i).Name

                        If (names Is Nothing) Then

                            If (fields(i).FieldType Is GetType(String) OrElse fields(i).FieldType Is GetType(Boolean)) Then
                                writer.Write("""" & fields(i).GetValue(data) & """,")
                            ElseIf (fields(i).FieldType.IsValueType) Then
                                writer.Write("""" & CDbl(fields(i).GetValue(data)).ToString(FORMAT) & """,")
                            End If

                        ElseIf (names.Contains(fieldName)) Then

                            If (fields(i).FieldType Is GetType(String) OrElse fields(i).FieldType Is GetType(Boolean)) Then
                                writer.Write("""" & fields(i).GetValue(data) & """,")
                            ElseIf (fields(i).FieldType.IsValueType) Then
                                writer.Write("""" & CDbl(fields(i).GetValue(data)).ToString(FORMAT) & """,")
                            End If

                        End If

                    End If
                End If

            Next

        End If

        writer.WriteLine()

    End Sub

    ''' <summary>
    ''' CSVファイル読み込みによるデータ抽出
    ''' </summary>
    Public Shared Sub ReadCSV(ByVal filepath As String, ByVal data As Object, Optional ByVal names() As String = Nothing)

        ' Restores one object from the last row of a file laid out by the writers above. A missing
        ' file is ignored without a message, and data is left unchanged.
        If (Not System.IO.File.Exists(filepath)) Then
            Exit Sub
        End If

        If (data Is Nothing) Then
            MessageBox.Show("配列が空、または要素がインスタンス化されていません。")
            Exit Sub
        End If

        Dim reader As FileIO.TextFieldParser = Nothing

        Try

            ' TextFieldParser removes the quotes that the writers put around each cell.
            reader = New FileIO.TextFieldParser(filepath, SHIFT_JIS)
            reader.TextFieldType = FileIO.FieldType.Delimited
            reader.SetDelimiters(",")

            Dim dataType As Type = data.GetType()
            Dim fields() As FieldInfo = dataType.GetFields()
            ' For an empty file this returns Nothing, and the exception that follows is reported
            ' by the Catch.
            Dim headers() As String = reader.ReadFields()
            ' orders(i) holds the index in fields of the field named by header column i, or -1.
            ' Column 0 is the time column and is never mapped. Headers "time","B","A" with fields
            ' A, B give orders -1, 1, 0.
            Dim orders(headers.GetUpperBound(0)) As Integer
            With headers
                For i = 0 To .GetUpperBound(0)
                    orders(i) = -1
                Next
                For i = 1 To .GetUpperBound(0)
                    For n = 0 To fields.GetUpperBound(0)
                        If (headers(i) = fields(n).Name) Then
                            orders(i) = n
                            Exit For
                        End If
                    Next
                Next
            End With

            Dim latestRecord() As String = Nothing
            Dim line() As String
            ' Every row is read, but only the last one with more than one field is kept, so
            ' trailing blank lines are skipped and the newest values are restored.
            While (Not reader.EndOfData)
                line = reader.ReadFields
                If (line.Length > 1) Then
                    latestRecord = line
                End If
            End While

            If (latestRecord Is Nothing) Then
                Exit Sub
            End If

            With latestRecord
                For i = 1 To .GetUpperBound(0)
                    If (orders(i) >= 0) Then
                        ' An empty cell leaves the field's current value.
                        If (latestRecord(i) <> String.Empty) Then
                            Dim field As FieldInfo = fields(orders(i))
                            If (names Is Nothing) Then
                                ' If SetValue throws, the loop stops, and fields set before that
                                ' keep their new values.
                                SetValue(field, latestRecord(i), data)
                            ElseIf (names.Contains(field.Name)) Then
                                SetValue(field, latestRecord(i), data)
                            End If
                        End If
                    End If
                Next
            End With

        Catch ex As Exception
            MessageBox.Show("ファイルの読み込みに失敗しました。" & Environment.NewLine & ex.Message)
        Finally
            If (reader IsNot Nothing) Then
                reader.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Array form of ReadCSV: a column named "name(k)" is written back into element k. The elements
    ''' must already exist, and the columns come from the array's runtime element type.
    ''' </summary>
    Public Shared Sub ReadCSV(ByVal filepath As String, ByVal dataArray() As Object, Optional ByVal names() As String = Nothing)

        If (Not System.IO.File.Exists(filepath)) Then
            Exit Sub
        End If

        ' Only the first element is checked for Nothing.
        If (dataArray.Length = 0 OrElse dataArray(0) Is Nothing) Then
            MessageBox.Show("配列が空、または要素がインスタンス化されていません。")
            Exit Sub
        End If

        Dim reader As FileIO.TextFieldParser = Nothing

        Try

            reader = New FileIO.TextFieldParser(filepath, SHIFT_JIS)
            reader.TextFieldType = FileIO.FieldType.Delimited
            reader.SetDelimiters(",")

            Dim elementType As Type = dataArray.GetType().GetElementType()
            Dim fields() As FieldInfo = elementType.GetFields()
            Dim headers() As String = reader.ReadFields()

            '配列数を取得
            Dim dataWidth As Integer = Array.IndexOf(headers, headers(1).Substring(0, headers(1).Length - "(1)".Length) & "(1)") - 1
            ' dataWidth is the number of columns per element: the position of the first header's
            ' "(1)" twin, minus 1. Headers "time","A(0)","B(0)","A(1)","B(1)" give IndexOf("A(1)")
            ' = 3, so dataWidth is 2. With one element there is no "(1)" column, IndexOf gives -1,
            ' and every column after time belongs to element 0.
            If (dataWidth < 0) Then
                dataWidth = headers.Length - 1
            End If

            '項目と読み込み済みCSVのフィールドの対応付け
            Dim orders(headers.GetUpperBound(0)) As Integer
            With headers
                For i = 0 To dataWidth
                    orders(i) = -1
                Next
                ' Only the first block is matched by name. Later columns take the mapping of the
                ' same position in that block, so every element must have the same columns in the
                ' same order.
                For i = 1 To dataWidth
                    '1行目 + "(0)" → "データ名(0)"を探す
                    For n = 0 To fields.GetUpperBound(0)
                        If (headers(i) = fields(n).Name & "(0)") Then
                            orders(i) = n
                            Exit For
                        End If
                    Next
                Next
                ' Column 3 copies orders(1), column 4 copies orders(2), and so on.
                For i = dataWidth + 1 To headers.GetUpperBound(0)
                    orders(i) = orders(i - dataWidth)
                Next
            End With

            Dim latestRecord() As String = Nothing
            Dim line() As String
            While (Not reader.EndOfData)
                line = reader.ReadFields
                If (line.Length > 1) Then
                    latestRecord = line
                End If
            End While

            If (latestRecord Is Nothing) Then
                Exit Sub
            End If

            With latestRecord
                For i = 1 To .GetUpperBound(0)
                    If (orders(i) >= 0) Then
                        If (latestRecord(i) <> String.Empty) Then
                            Dim field As FieldInfo = fields(orders(i))
                            If (names Is Nothing) Then
                                ' Column i belongs to element (i - 1) \ dataWidth. With dataWidth
                                ' 2, columns 1 and 2 go to element 0 and columns 3 and 4 to
                                ' element 1. A row with more elements than dataArray throws here
                                ' after the earlier elements are filled.
                                SetValue(field, latestRecord(i), dataArray((i - 1) \ dataWidth))
                            ElseIf (names.Contains(field.Name)) Then
                                SetValue(field, latestRecord(i), dataArray((i - 1) \ dataWidth))
                            End If
                        End If
                    End If
                Next
            End With

        Catch ex As Exception
            MessageBox.Show("ファイルの読み込みに失敗しました。" & Environment.NewLine & ex.Message)
        Finally
            If (reader IsNot Nothing) Then
                reader.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Converts one cell to the field's type and stores it. Integer, Decimal and Long are parsed as
    ''' Double first, so the "E" strings written above are accepted. "2.500000E+000" becomes 2.5,
    ''' and CInt rounds a half to even, giving 2.
    ''' </summary>
    Private Shared Sub SetValue(ByVal field As FieldInfo, ByVal valueString As String, ByVal obj As Object)

        ' Only Double, Integer, Decimal, Long, Boolean and String are handled. Any other field
        ' type, Single included, ends the calling ReadCSV through its Catch.
        If (field.FieldType Is GetType(Double)) Then

            Dim value As Double = Double.Parse(valueString)
            field.SetValue(obj, value)

        ElseIf (field.FieldType Is GetType(Integer)) Then

            Dim value As Double = Double.Parse(valueString)
            field.SetValue(obj, CInt(value))

        ElseIf (field.FieldType Is GetType(Decimal)) Then

            Dim value As Double = Double.Parse(valueString)
            field.SetValue(obj, CDec(value))

        ElseIf (field.FieldType Is GetType(Long)) Then

            Dim value As Double = Double.Parse(valueString)
            field.SetValue(obj, CLng(value))

        ElseIf (field.FieldType Is GetType(Boolean)) Then

            Dim value As Boolean = Boolean.Parse(valueString)
            field.SetValue(obj, value)

        ElseIf (field.FieldType Is GetType(String)) Then

            field.SetValue(obj, valueString)

        Else
            '構造体でないオブジェクト、構造体が取得された場合は例外を発生する
            Throw New IOException("変換対象外の型が含まれています。")
        End If

    End Sub

End Class
