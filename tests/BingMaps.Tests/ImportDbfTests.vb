Imports Bing = BingMaps.BingMaps

''' <summary>BingMap.ImportDBF, through ODBC and the dBase driver that run.sh registers.</summary>
Public Class ImportDbfTests
    Implements IDisposable

    ''' <summary>
    ''' It ends in a slash because ImportDBF takes the folder and file name separately, and the
    ''' missing-file message is expected to show the two simply joined.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "dbf-" & Guid.NewGuid().ToString("N")) & "/"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty folder, which
    ''' Dispose removes along with its files.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' A dBase III file: a 32-byte header, a 32-byte descriptor a field and 0x0D, then fixed-width
    ''' records that start with a deletion flag.
    ''' </summary>
    Private Sub WriteCities(name As String)
        Dim records As String() = {" Umtata     78000", "*Gone          1", " Queenstown105000"}
        Using writer As New BinaryWriter(File.Create(folder & name))
            writer.Write(New Byte() {3, 126, 12, 15})
            writer.Write(records.Length)
            ' The header length is 97: the 32-byte header, two 32-byte field descriptors and the
            ' 0x0D terminator.
            writer.Write(CShort(32 + 2 * 32 + 1))
            ' The record length is 17: the deletion flag, plus NAME's 10 characters and POP's 6.
            writer.Write(CShort(1 + 10 + 6))
            ' Twenty zero bytes bring the header to 32, since 4 + 4 + 2 + 2 + 20 = 32.
            writer.Write(New Byte(19) {})
            For Each field In {("NAME", "C"c, 10), ("POP", "N"c, 6)}
                writer.Write(Text.Encoding.ASCII.GetBytes(field.Item1.PadRight(11, ChrW(0))))
                writer.Write(CByte(AscW(field.Item2)))
                writer.Write(New Byte(3) {})
                writer.Write(CByte(field.Item3))
                ' Eleven name bytes, one type byte, four reserved bytes, one width byte and these
                ' fifteen make each descriptor 32 bytes.
                writer.Write(New Byte(14) {})
            Next
            writer.Write(CByte(&HD))
            For Each record As String In records
                ' Each record is exactly 17 characters, for example a space flag, then Umtata
                ' padded to NAME's 10, then " 78000" in POP's 6. The * flag on Gone marks it
                ' deleted, so only two rows are expected back.
                writer.Write(Text.Encoding.ASCII.GetBytes(record.PadRight(17)))
            Next
            writer.Write(CByte(&H1A))
        End Using
    End Sub

    <Fact>
    Public Sub ImportDbfReturnsTheRowsThatAreNotDeleted()
        WriteCities("cities.dbf")

        Dim table As DataTable = New Bing.BingMap().ImportDBF(folder, "cities.dbf")

        Assert.Equal({"NAME", "POP"}, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal({"Umtata|78000", "Queenstown|105000"}, table.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString() & "|" & r(1).ToString()))
    End Sub

    <Fact>
    Public Sub ImportDbfRefusesAMissingFileAndAnApostrophe()
        Dim map As New Bing.BingMap

        Assert.Contains("cannot open the table file " & folder & "missing.dbf", Assert.ThrowsAny(Of Exception)(Function() map.ImportDBF(folder, "missing.dbf")).Message)
        Assert.Equal("The file name contains invalid characters.", Assert.ThrowsAny(Of Exception)(Function() map.ImportDBF(folder, "o'brien.dbf")).Message)
    End Sub
End Class
