' Tests of ShapeFiles on the shapefile sets in data/, whose records README.md lists.
Public Class ShapeFilesTests

    Private Shared ReadOnly DataFolder As String = Path.Combine(AppContext.BaseDirectory, "data")

    ' Opens a set, runs the first find, then FindNext until NoMatch, as a caller walks the records.
    Private Shared Function Walk(ByVal SetName As String, ByVal FirstFind As Action(Of ShapeFiles)) As Integer()
        Dim Found As New List(Of Integer)
        Using Shapes As New ShapeFiles
            Shapes.OpenShape(Path.Combine(DataFolder, SetName & ".shp"))
            FirstFind(Shapes)
            Do While Not Shapes.NoMatch
                Found.Add(Shapes.CurrentRecord)
                Shapes.FindNext()
            Loop
        End Using
        Return Found.ToArray()
    End Function

    Private Shared Function Matches(ByVal SetName As String, ByVal Query As String) As Integer()
        Return Walk(SetName, Sub(Shapes) Shapes.FindFirst(Query))
    End Function

    ' Runs CalcMBRofShape on a copy of a set and returns the eight header bounds of its .shp,
    ' after checking that the .shx header holds the same.
    Private Shared Function Bounds(ByVal SetName As String) As Double()
        Dim Folder As String = Directory.CreateTempSubdirectory().FullName
        For Each Extension In {".shp", ".shx", ".dbf"}
            File.Copy(Path.Combine(DataFolder, SetName & Extension), Path.Combine(Folder, SetName & Extension))
        Next
        Using Shapes As New ShapeFiles
            Shapes.CalcMBRofShape(Path.Combine(Folder, SetName & ".shp"))
        End Using
        Dim Shp As Byte() = File.ReadAllBytes(Path.Combine(Folder, SetName & ".shp"))
        Dim Shx As Byte() = File.ReadAllBytes(Path.Combine(Folder, SetName & ".shx"))
        Assert.Equal(Shp.Skip(36).Take(64), Shx.Skip(36).Take(64))
        Return Enumerable.Range(0, 8).Select(Function(i) BitConverter.ToDouble(Shp, 36 + i * 8)).ToArray()
    End Function

    <Fact>
    Public Sub FindFirstAndFindNextWalkTheRecordsOfAQuery()
        ' Record 5, also Bristol, is deleted and never matches.
        Assert.Equal({1, 2}, Matches("towns", "name like 'B%'"))
        Assert.Empty(Matches("towns", "NAME = 'York'"))
        Assert.Equal({2, 3}, Matches("parcels", "PIN IN (2, 3)"))
    End Sub

    <Fact>
    Public Sub EachFieldTypeIsComparedAsItsType()
        Assert.Equal({3}, Matches("towns", "NAME = 'Carlisle'"))
        Assert.Equal({3, 4}, Matches("towns", "ID >= 3"))
        ' CAPITAL of record 3 is blank.
        Assert.Equal({1, 4}, Matches("towns", "CAPITAL = Y"))
        Assert.Equal({1, 3}, Matches("towns", "FOUNDED < 1800-01-01"))
        ' AREA holds 1105.000E-01, 0.75 and 1.0350E+03: a fraction below 1 and exponents.
        Assert.Equal({1, 2, 3}, Matches("towns", "AREA > 0.5"))
        Assert.Equal({3}, Matches("towns", "AREA > 1.0E3"))
        Assert.Empty(Matches("towns", "AREA < 1.0E-2"))
    End Sub

    <Fact>
    Public Sub NotInLeavesOutEveryListedValue()
        Assert.Equal({3, 4}, Matches("towns", "NAME NOT IN ('Bristol','Brandon')"))
        Assert.Equal({2, 3}, Matches("towns", "ID NOT IN (1,4)"))
    End Sub

    <Fact>
    Public Sub BlankValuesMatchNoComparison()
        ' Derby, record 4, has a blank POP, FOUNDED and AREA.
        Assert.Equal({1, 2}, Matches("towns", "POP > 100"))
        Assert.Equal({3}, Matches("towns", "POP = 5"))
        Assert.Equal({1, 2}, Matches("towns", "POP <> 5"))
        Assert.Equal({2}, Matches("towns", "FOUNDED > 1800-01-01"))
        Assert.Equal({1, 2}, Matches("towns", "AREA < 200"))
    End Sub

    <Fact>
    Public Sub IsNullFindsBlankDates()
        Assert.Equal({4}, Matches("towns", "FOUNDED IS NULL"))
        Assert.Equal({1, 2, 3}, Matches("towns", "FOUNDED NOT IS NULL"))
    End Sub

    <Fact>
    Public Sub BracketedGroupsFoldAsWrittenAndFlatQueriesLeftToRight()
        Assert.Equal({2, 3}, Matches("towns", "ID > 0 AND (NAME = 'Brandon' OR NAME = 'Carlisle')"))
        Assert.Equal({2}, Matches("towns", "(NAME = 'Bristol' OR NAME = 'Brandon') AND ID > 1"))
        Assert.Equal({1, 4}, Matches("towns", "ID = 4 OR (NAME = 'Bristol' AND ID = 1)"))
        Assert.Equal({1, 2}, Matches("towns", "(ID = 2 OR ID = 3) AND POP > 10 OR NAME = 'Bristol'"))
        Assert.Equal({1, 2}, Matches("towns", "ID = 1 OR (NAME = 'Brandon' OR NAME = 'Carlisle') AND POP > 10"))
        Assert.Equal({1}, Matches("towns", "NAME = 'Derby' OR ID = 1 AND POP > 0"))
        Assert.Empty(Matches("towns", "ID = 9 AND (NAME = 'Bristol' OR ID = 3)"))
    End Sub

    <Fact>
    Public Sub FindbyCoordWalksTheRecordsAtAPoint()
        Assert.Equal({2, 4}, Walk("towns", Sub(Shapes) Shapes.FindbyCoord(2, 2)))
    End Sub

    <Fact>
    Public Sub FindbyCoordTakesBoxesWithTheirEdgesAndNoNullShape()
        ' Parcel 1 spans (2,1)-(10,10), parcel 2 (0,5)-(20,8), and parcel 3 is a null shape.
        Assert.Equal({1, 2}, Walk("parcels", Sub(Shapes) Shapes.FindbyCoord(10, 8)))
        Assert.Empty(Walk("parcels", Sub(Shapes) Shapes.FindbyCoord(30, 30)))
    End Sub

    <Fact>
    Public Sub CalcMBRofShapeWritesTheBoundsIntoBothHeaders()
        Assert.Equal({0, 1, 20, 10, 0, 0, 0, 0}, Bounds("parcels"))
    End Sub

    <Fact>
    Public Sub CalcMBRofShapeTakesZAndMWherePresent()
        ' Polygon 1 has Z 3 to 7 and M 10 to 30; polygon 2 has Z -2 to 4 and no M.
        Assert.Equal({-1, 0, 6, 4, -2, 7, 10, 30}, Bounds("heights"))
    End Sub

    <Fact>
    Public Sub FloatsAndDatesAreReadTheSameUnderAnyCulture()
        Dim Culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Try
            ' German reads 1.0350 as 10350, and the Saudi culture reads no English month name.
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Assert.Equal({1, 2, 3}, Matches("towns", "AREA < 2000"))
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("ar-SA")
            Assert.Equal({4}, Matches("towns", "FOUNDED IS NULL"))
        Finally
            Globalization.CultureInfo.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub CyrillicNamesAreFoundInTheTablesCodePage()
        Assert.Equal({2}, Matches("russia", "NAME = 'Тверь'"))
    End Sub

    <Fact>
    Public Sub InternationalDataReadsDatesAsDayMonthYear()
        Assert.Equal({1}, Walk("russia", Sub(Shapes)
                                             Shapes.InternationalData = True
                                             Shapes.FindFirst("FOUNDED = 1147-04-04")
                                         End Sub))
    End Sub

End Class
