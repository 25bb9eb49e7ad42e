''' <summary>
''' The CSV writers and readers that save and load the cell chains, on files in a temporary
''' folder.
''' </summary>
Public Class CSVRWTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh instance, so each gets its own random folder and no file is shared
    ''' between tests.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    ''' <summary>
    ''' The writers also put a backup at this path plus ".bk", which lies in the same folder and is
    ''' removed with it.
    ''' </summary>
    Private ReadOnly path As String = IO.Path.Combine(folder, "cells.CSV")
    ''' <summary>
    ''' The columns follow this order after "time", as the header assertion below shows.
    ''' </summary>
    Private ReadOnly names As String() = {"Vm", "Ki"}

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also takes the ".bk" backups the writers leave beside the file.
        IO.Directory.Delete(folder, True)
    End Sub

    ''' <summary>The time column of every data row.</summary>
    Private Shared Function Times(file As String) As Double()
        ' Skips the header row, then strips the quotes from the first field of each row and
        ' converts it.
        Return IO.File.ReadAllLines(file).Skip(1).Select(Function(line) CDbl(line.Split(","c)(0).Trim(""""c))).ToArray()
    End Function

    <Fact>
    Public Sub FixedIntervalWriterWritesEveryIntervalthCallAndStartsOverAtTimeZero()
        Dim cell As New ACellmodel
        ' The creating call writes the first row and counts as call one, so with interval 3 the
        ' later calls write only on calls four and seven: times 1, 4 and 7.
        CreateNewCsv(path, 1, cell, 3, names)
        For time = 2 To 7
            WriteCsv(path, time, cell, 3, names)
        Next
        Assert.Equal({1.0, 4.0, 7.0}, Times(path))
        Assert.Equal("""time"",""Vm"",""Ki"",", IO.File.ReadAllLines(path)(0))

        ' A write at time zero starts the file over, and the old rows move to the backup.
        WriteCsv(path, 0, cell, 3, names)
        Assert.Equal({0.0}, Times(path))
        Assert.Equal({1.0, 4.0, 7.0}, Times(path & ".bk"))

        ' Creating again moves the current file to the backup and replaces the older backup, so
        ' only the time-zero row survives there.
        CreateNewCsv(path, 5, cell, 3, names)
        Assert.Equal({5.0}, Times(path))
        Assert.Equal({0.0}, Times(path & ".bk"))
    End Sub

    <Fact>
    Public Sub ByTimeWriterWritesOneRowPerSaveCyclePeriod()
        Dim cell As New ACellmodel
        ' The creating call writes no data row; 0.6 and 1.1 each pass a new multiple of 0.5 (0.5
        ' and 1.0), while 0.9 is still before 1.0.
        CreateNewCsvByTime(path, 0.2, cell, 0.5, names)
        For Each time In {0.6, 0.9, 1.1}
            WriteCsvByTime(path, time, cell, 0.5, names)
        Next
        Assert.Equal({0.6, 1.1}, Times(path))

        ' A new file on the same path counts its periods from its own start.
        CreateNewCsvByTime(path, 0, cell, 0.5, names)
        WriteCsvByTime(path, 0.6, cell, 0.5, names)
        Assert.Equal({0.6}, Times(path))
    End Sub

    <Fact>
    Public Sub ReadingOneObjectTakesTheLastRowByHeaderAndSkipsEmptyCells()
        ' The header order differs from the requested names, Cm is present but not requested, and
        ' the last row leaves Nai empty.
        IO.File.WriteAllLines(path, {
            """time"",""Ki"",""Cm"",""Vm"",""Nai"",",
            """1"",""140"",""10"",""-80"",""7"",",
            """2"",""141"",""20"",""-81"","""","})
        ' Nai and Cm are preset so the test can show which values the read leaves alone.
        Dim cell As New ACellmodel With {.Nai = 9, .Cm = 30}

        ' A zero count means the read opened no message box.
        Assert.Equal(0, Answered(Sub() ReadCSV(path, cell, {"Vm", "Ki", "Nai"})))
        Assert.Equal(-81.0, cell.Vm)
        Assert.Equal(141.0, cell.Ki)
        ' The empty field in the last row keeps the preset 9.
        Assert.Equal(9.0, cell.Nai)
        ' Cm is in the file but not among the requested names, so it stays 30.
        Assert.Equal(30.0, cell.Cm)

        ' Reading a file that does not exist leaves the cell's values as they were.
        ReadCSV(IO.Path.Combine(folder, "missing.CSV"), cell)
        Assert.Equal(-81.0, cell.Vm)
    End Sub

    <Fact>
    Public Sub ReadingAnArrayTakesEachElementFromItsOwnColumns()
        Dim cells = {New ACellmodel, New ACellmodel, New ACellmodel}
        ' With interval 1, every later call writes a row.
        CreateNewCsv(path, 1, cells, 1, names)
        For n = 0 To 2
            cells(n).Vm = -70 - n
            cells(n).Ki = 130 + n
        Next
        WriteCsv(path, 2, cells, 1, names)

        ' Fresh cells show that the values come from the file and not from shared objects.
        Dim loaded = {New ACellmodel, New ACellmodel, New ACellmodel}
        Assert.Equal(0, Answered(Sub() ReadCSV(path, loaded, names)))
        For n = 0 To 2
            Assert.Equal(-70.0 - n, loaded(n).Vm)
            Assert.Equal(130.0 + n, loaded(n).Ki)
        Next
    End Sub

End Class
