' Finds attribute records that satisfy an SQL-like text condition by reading each dBASE record
' straight from disk, decoding it in the code page selected by mvarLanguage, and testing it with
' FindFromQuery. FindFirst scans from record 1. FindNext resumes after the current record using
' the query and coordinate state that the previous find left in the fields, or hands over to
' FindbyCoord when that find was by coordinates. Helpers map the language setting to an encoding
' name and a decimal separator. CalcMBRofShape separately walks every record through the index
' file and rewrites the X, Y, Z and M bounds in the headers of both the main and index files.
Imports System.IO

Partial Public Class ShapeFiles
    Implements IDisposable

#Region "File level declarations"

    ''' <summary>
    ''' Path of the dBASE attribute file; ReadShapeDBFRecord opens it through OpenStream on every
    ''' record read.
    ''' </summary>
    Private mvarShapeDBF As String
    ''' <summary>
    ''' Stream for that file, held only for the duration of one ReadShapeDBFRecord call and closed
    ''' again before it returns.
    ''' </summary>
    Private DataFile As FileStream

    ''' <summary>
    ''' Shape type of the record CalcMBRofShape is examining; that method overwrites it for every
    ''' record it walks.
    ''' </summary>
    Private mvarRecordShapeType As eShapeType
    ''' <summary>
    ''' Record count, used as the upper bound of both find loops; records are numbered from 1.
    ''' </summary>
    Private mvarShapeCount As Integer
    ''' <summary>
    ''' 1-based position of the current record; FindNext starts scanning at the record after it.
    ''' </summary>
    Private mvarCurrentRecord As Integer
    ''' <summary>
    ''' Both flags are cleared by each find before it scans.
    ''' </summary>
    Private mvarBOF As Boolean
    Private mvarEOF As Boolean
    ''' <summary>
    ''' Chooses the code page for decoding and encoding text through GetCodePageName.
    ''' </summary>
    Private mvarLanguage As eLanguage

    ''' <summary>
    ''' Both finds set this True before scanning and clear it only when a query match is reached.
    ''' </summary>
    Private mvarNoMatch As Boolean
    ''' <summary>
    ''' Query kept by FindFirst so FindNext can repeat it from the next record.
    ''' </summary>
    Private mvarFindQuery As String
    ''' <summary>
    ''' When set, FindNext searches by the point mvarFindX, mvarFindY instead of the query;
    ''' FindFirst clears it.
    ''' </summary>
    Private mvarFindXY As Boolean
    Private mvarFindX As Double
    Private mvarFindY As Double

    ''' <summary>
    ''' Byte lengths of the dBASE header and of one record, flag byte included; ReadShapeDBFRecord
    ''' derives record offsets from them, so they must hold the open table's layout before any find.
    ''' </summary>
    Private dbfHeaderLength As Short
    Private dbfRecordLength As Short
#End Region


    ''' <summary>
    ''' Stops at the first record whose attributes satisfy QueryString and moves there with MoveTo.
    ''' If nothing matches, or the table is empty, the current record stays where it was and NoMatch
    ''' stays True.
    ''' </summary>
    Public Sub FindFirst(ByVal QueryString As String)

        Dim i As Integer
        Dim ShapeDBFRecord As String

        mvarEOF = False
        mvarBOF = False
        mvarNoMatch = True
        mvarFindQuery = QueryString
        mvarFindXY = False

        For i = 1 To mvarShapeCount
            ' Deleted records come back as an empty string and never match, because FindFromQuery
            ' rejects empty input.
            ShapeDBFRecord = ReadShapeDBFRecord(i)

            'Scan Mapping File
            If FindFromQuery(QueryString, ShapeDBFRecord) Then
                MoveTo(i)
                mvarNoMatch = False
                Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Continues the last search from the record after the current one; if the current record is
    ''' already the last, the loop body never runs and NoMatch stays True.
    ''' </summary>
    Public Sub FindNext()

        Dim i As Integer
        Dim ShapeDBFRecord As String

        mvarNoMatch = True
        mvarEOF = False
        mvarBOF = False

        For i = mvarCurrentRecord + 1 To mvarShapeCount
            If Not mvarFindXY Then
                ShapeDBFRecord = ReadShapeDBFRecord(i)

                'Scan Mapping File
                If FindFromQuery(mvarFindQuery, ShapeDBFRecord) Then
                    MoveTo(i)
                    mvarNoMatch = False
                    Exit For
                End If
            Else
                ' For a coordinate search the whole remaining scan is handed to FindbyCoord
                ' starting at record i, so on this branch the loop runs at most once.
                FindbyCoord(mvarFindX, mvarFindY, i)
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Evaluates Query against one record's text with the flag byte already removed. It uppercases
    ''' the query outside quoted literals, cuts it into simple conditions at AND, OR and
    ''' parentheses, resolves each to True or False with ResolveSQLFromText, then combines the
    ''' results using the joiner and bracket depth stored for each.
    ''' </summary>
    Private Function FindFromQuery(ByVal Query As String, ByVal InputLine As String) As Boolean

        ' aSource, SourceCon and SourceLev are parallel 1-based arrays with index 0 unused: each
        ' condition's truth value, the joiner after it (1 = AND, 2 = OR, 0 = none) and the bracket
        ' depth recorded for it.
        Dim aSource(0) As Boolean
        Dim FindInQuery As String
        Dim CurrentBracket As Short
        Dim Result As Boolean = False
        Dim ConsResult As Boolean
        Dim ConsBracket As Short
        ' Joiner that stands before the current condition; at the start of a bracketed group it
        ' decides how the group is merged into Result.
        Dim ConsJoiner As Short
        Dim STemp As String = Nothing
        Dim SInGroup As String = Nothing
        Dim Temp As String = Nothing
        Dim Sources As Short = 0
        Dim SourceCon(0) As Short
        Dim SourceLev(0) As Short
        Dim SourceIn As String = Nothing
        Dim ConsSource As Short

        FindFromQuery = False

        ' If there is no match
        If InputLine = vbNullString Then
            Exit Function
        End If

        'Readin strings
        Temp = Replace(Query, """", "'")
        If InStr(Temp, "'") = 0 Then
            STemp = UCase(Temp)
        Else
            SInGroup = Temp
            ' Each pass copies text up to and including an opening quote in upper case, then the
            ' literal up to and including its closing quote unchanged, so keywords and field names
            ' match case-insensitively while values keep their case; name = "Bob" and x becomes
            ' NAME = 'Bob' AND X.
            Do While InStr(SInGroup, "'") > 0
                STemp = STemp & UCase(Left(SInGroup, InStr(SInGroup, "'")))
                SInGroup = Right(SInGroup, Len(SInGroup) - InStr(SInGroup, "'"))
                STemp = STemp & Left(SInGroup, InStr(SInGroup, "'"))
                SInGroup = Right(SInGroup, Len(SInGroup) - InStr(SInGroup, "'"))
            Loop
            STemp = STemp & UCase(SInGroup)
        End If

        'Set At0minParentheses
        CurrentBracket = 1
        Sources = 0


        FindInQuery = STemp
        ' The loop ends once only blanks remain, so trailing spaces do not produce an empty
        ' condition.
        Do While Len(Trim(FindInQuery)) > 0

            SourceIn = vbNullString
            ' Collects one condition character by character up to the next joiner or parenthesis.
            ' Joiners are recognised only with a space on each side, so AND inside a word such as
            ' BRANDON does not split it.
            Do While Left(FindInQuery, 5) <> " AND " And Left(FindInQuery, 4) <> " OR " And _
                Left(FindInQuery, 1) <> "(" And Left(FindInQuery, 1) <> ")" And _
                Len(FindInQuery) > 0
                SourceIn = SourceIn & Left(FindInQuery, 1)
                FindInQuery = Right(FindInQuery, Len(FindInQuery) - 1)
            Loop
            ' A condition ending in IN followed by a space takes its parenthesised value list,
            ' closing parenthesis included, so those brackets do not change the depth; CODE IN
            ' (1,2) stays one condition.
            If Right(SourceIn, 4) = " IN " Then
                Do Until Left(FindInQuery, 1) = ")"
                    SourceIn = SourceIn & Left(FindInQuery, 1)
                    FindInQuery = Right(FindInQuery, Len(FindInQuery) - 1)
                Loop
                SourceIn = SourceIn & Left(FindInQuery, 1)
                FindInQuery = Right(FindInQuery, Len(FindInQuery) - 1)
            End If

            ' Only non-empty text counts as a condition; the gap between ) and a following joiner
            ' yields nothing here.
            If Len(SourceIn) > 0 Then
                Sources = Sources + 1
                ReDim Preserve aSource(Sources)
                ReDim Preserve SourceCon(Sources), SourceLev(Sources)
                aSource(Sources) = ResolveSQLFromText(SourceIn, InputLine)
                SourceLev(Sources) = CurrentBracket
            End If
            ' A joiner is stored against the condition before it.
            If Left(FindInQuery, 5) = " AND " Then
                FindInQuery = Right(FindInQuery, Len(FindInQuery) - 5)
                SourceCon(Sources) = 1
            ElseIf Left(FindInQuery, 4) = " OR " Then
                FindInQuery = Right(FindInQuery, Len(FindInQuery) - 4)
                SourceCon(Sources) = 2
            ElseIf Left(FindInQuery, 1) = "(" Then
                FindInQuery = Right(FindInQuery, Len(FindInQuery) - 1)
                CurrentBracket = CurrentBracket + 1
            ElseIf Left(FindInQuery, 1) = ")" Then
                FindInQuery = Right(FindInQuery, Len(FindInQuery) - 1)
                CurrentBracket = CurrentBracket - 1
            End If
        Loop

        ' At least one condition is needed: aSource starts with only index 0, so a query yielding
        ' none makes this index out of range and throws.
        Result = aSource(1)

        ' Conditions at the same depth as the previous one, or back at a lower depth after a
        ' group, are folded into Result strictly left to right, with no precedence of AND over
        ' OR, so A OR B AND C is evaluated as (A OR B) AND C.
        For ConsSource = 2 To Sources
            ConsJoiner = SourceCon(ConsSource - 1)
            If SourceLev(ConsSource) <= SourceLev(ConsSource - 1) Then
                ' Only changes that can alter the value are applied: a true result falls to False
                ' when a false condition follows AND, and a false result rises to True when a true
                ' condition follows OR.
                If Result Then
                    If Not aSource(ConsSource) Then
                        If SourceCon(ConsSource - 1) = 1 Then ' AND conditional
                            Result = False
                        End If
                    End If
                ElseIf aSource(ConsSource) Then
                    If SourceCon(ConsSource - 1) = 2 Then ' OR conditional
                        Result = True
                    End If
                End If
            Else
                ' Where the depth rises, the following conditions that share the new depth are
                ' folded separately into ConsResult by the same rule, with ConsSource advanced
                ' inside this loop as they are consumed.
                ConsResult = aSource(ConsSource)
                ConsBracket = SourceLev(ConsSource)
                ConsSource = ConsSource + 1
                Do While ConsSource <= Sources
                    If SourceLev(ConsSource) <> ConsBracket Then
                        Exit Do
                    End If
                    If ConsResult Then
                        If Not aSource(ConsSource) Then
                            If SourceCon(ConsSource - 1) = 1 Then
                                ConsResult = False
                            End If
                        End If
                    ElseIf aSource(ConsSource) Then
                        If SourceCon(ConsSource - 1) = 2 Then
                            ConsResult = True
                        End If
                    End If
                    ConsSource = ConsSource + 1
                Loop
                ' Step back to the group's last condition, so the For loop's own step goes on with
                ' the condition after the group.
                ConsSource = ConsSource - 1
                ' The group joins Result through ConsJoiner: with OR (2) a false Result becomes
                ' True if the group is true, and with AND (1) a true Result takes the group's
                ' value; otherwise Result stays as it was.
                If Not Result Then
                    If ConsResult Then
                        If ConsJoiner = 2 Then
                            Result = True
                        End If
                    End If
                ElseIf ConsJoiner = 1 Then
                    Result = ConsResult
                End If
            End If
        Next

        FindFromQuery = Result

    End Function

    ''' <summary>
    ''' Returns one record's text without its leading flag byte, or an empty string when the flag is
    ''' anything but a space, which in dBASE marks a deleted record. The file is opened and closed
    ''' around every call, so a full scan costs one open per record.
    ''' </summary>
    Private Function ReadShapeDBFRecord(ByVal RecordNumber As Integer) As String
        Dim aRecord() As Byte
        Dim Buffer As String
        Dim RecordStart As Integer

        OpenStream(mvarShapeDBF, DataFile, False)

        'Calculate Recordstart
        RecordStart = dbfHeaderLength + dbfRecordLength * (RecordNumber - 1)
        DataFile.Seek(RecordStart, SeekOrigin.Begin)
        ' An upper bound of length - 1 gives exactly dbfRecordLength bytes.
        ReDim aRecord(dbfRecordLength - 1)
        DataFile.Read(aRecord, 0, dbfRecordLength)

        Buffer = ByteArrayToString(aRecord)

        'Scan Mapping File
        If Left(Buffer, 1) <> " " Then
            ReadShapeDBFRecord = vbNullString
        Else
            ' Mid from position 2 drops the flag byte, leaving the fields in table order.
            ReadShapeDBFRecord = Mid(Buffer, 2)
        End If
        CloseStream(DataFile, False)
    End Function

    ''' <summary>
    ''' Decodes with the encoding named for mvarLanguage and cuts the text at the first null
    ''' character, so null padding is dropped; a buffer holding A, B, a zero byte and C gives AB.
    ''' With no null, InStr returns 0 and the text is returned whole.
    ''' </summary>
    Private Function ByteArrayToString(ByRef ByteArray As Byte()) As String

        Dim i As Integer

        ByteArrayToString = System.Text.Encoding.GetEncoding(GetCodePageName(mvarLanguage)).GetString(ByteArray)



        'Remove everything after the null character
        i = InStr(ByteArrayToString, Chr(0))

        Select Case i
            Case Is <= 0
            Case Else
                ByteArrayToString = Left(ByteArrayToString, i - 1)
        End Select

    End Function
    ''' <summary>
    ''' Maps a code page to a decimal separator: a period for the US, international, Asian, Western,
    ''' Hebrew and Arabic pages, a comma for the Greek, Eastern European, Turkish, Icelandic, Nordic
    ''' and DOS Russian pages, and a space for Windows Russian. Any other value takes the separator
    ''' from LocaleInfo(LOCALE_SDECIMAL).
    ''' </summary>
    Private Function SetDelimiter(ByVal CodePage As eLanguage) As String
        Select Case CodePage
            Case eLanguage.Codepage_437_US_MSDOS : SetDelimiter = "."
            Case eLanguage.Codepage_737_Greek_MSDOS, eLanguage.Codepage_852_EasernEuropean_MSDOS, _
                 eLanguage.Codepage_1253_Greek_Windows, eLanguage.Codepage_857_Turkish_MSDOS, _
                 eLanguage.Codepage_861_Icelandic_MSDOS, eLanguage.Codepage_865_Nordic_MSDOS, _
                 eLanguage.Codepage_866_Russian_MSDOS, eLanguage.Codepage_1250_Eastern_European_Windows, _
                 eLanguage.Codepage_1254_Turkish_Windows : SetDelimiter = ","
            Case eLanguage.Codepage_932_Japanese_Windows, eLanguage.Codepage_936_Chinese_Windows, _
                 eLanguage.Codepage_950_Chinese_Windows : SetDelimiter = "."
            Case eLanguage.Codepage_1252_Windows_ANSI, eLanguage.Codepage_1255_Hebrew_Windows, _
                 eLanguage.Codepage_850_International_MSDOS, eLanguage.Codepage_1256_Arabic_Windows : SetDelimiter = "."
            Case eLanguage.Codepage_1251_Russian_Windows : SetDelimiter = " "
            Case Else
                SetDelimiter = LocaleInfo(LOCALE_SDECIMAL)
        End Select
    End Function

    ''' <summary>
    ''' Turns the language setting into an encoding name accepted by Encoding.GetEncoding; decoding
    ''' and encoding both go through it, so reads and writes use the same code page.
    ''' </summary>
    Private Function GetCodePageName(ByVal Language As eLanguage) As String
        Select Case Language
            Case eLanguage.Codepage_437_US_MSDOS
                GetCodePageName = "IBM437"
            Case eLanguage.Codepage_737_Greek_MSDOS
                GetCodePageName = "ibm737"
            Case eLanguage.Codepage_850_International_MSDOS
                GetCodePageName = "ibm850"
            Case eLanguage.Codepage_852_EasernEuropean_MSDOS
                GetCodePageName = "ibm852"
            Case eLanguage.Codepage_857_Turkish_MSDOS
                GetCodePageName = "ibm857"
            Case eLanguage.Codepage_861_Icelandic_MSDOS
                GetCodePageName = "ibm861"
            Case eLanguage.Codepage_865_Nordic_MSDOS
                GetCodePageName = "IBM865"
            Case eLanguage.Codepage_866_Russian_MSDOS                   ' Cyrillic PC Code Page
                GetCodePageName = "cp866"
            Case eLanguage.Codepage_932_Japanese_Windows
                GetCodePageName = "shift_jis"
            Case eLanguage.Codepage_936_Chinese_Windows
                GetCodePageName = "gb2312"
            Case eLanguage.Codepage_950_Chinese_Windows
                GetCodePageName = "big5"
            Case eLanguage.Codepage_1250_Eastern_European_Windows
                GetCodePageName = "windows-1250"
            Case eLanguage.Codepage_1251_Russian_Windows
                GetCodePageName = "windows-1251"
            Case eLanguage.Codepage_1252_Windows_ANSI
                GetCodePageName = "windows-1252"
            Case eLanguage.Codepage_1253_Greek_Windows
                GetCodePageName = "windows-1253"
            Case eLanguage.Codepage_1254_Turkish_Windows
                GetCodePageName = "windows-1254"
            Case eLanguage.Codepage_1255_Hebrew_Windows
                GetCodePageName = "windows-1255"
            Case eLanguage.Codepage_1256_Arabic_Windows
                GetCodePageName = "windows-1256"
            Case Else
                'Use current language

                GetCodePageName = System.Text.Encoding.Default.HeaderName
        End Select
    End Function
    ''' <summary>
    ''' Encodes without null handling or padding: the byte count follows the text and code page and
    ''' can exceed the character count on the double-byte Asian pages.
    ''' </summary>
    Private Function StrToByteArray(ByVal str As String) As Byte()
        StrToByteArray = System.Text.Encoding.GetEncoding(GetCodePageName(mvarLanguage)).GetBytes(str)
    End Function

    ''' <summary>
    ''' Recomputes a shapefile's overall bounds by visiting every record through its index and
    ''' reading each record's own bounds, then writes Xmin, Ymin, Xmax, Ymax, Zmin, Zmax, Mmin and
    ''' Mmax into the header of both the main and index files. Both files are opened read-write with
    ''' sharing allowed.
    ''' </summary>
    Public Sub CalcMBRofShape(ByVal ShapeFileName As String)
        Dim RecordLength As Integer
        Dim NumDoub(7) As Byte
        Dim FileLength As Integer
        Dim RecordStart As Integer
        Dim NumInt32(3) As Byte
        Dim ActStream As FileStream
        Dim ActIdxStream As FileStream
        Dim RecordNumber As Integer
        Dim ShapeCount As Integer

        RecordLength = 0
        RecordStart = 0


        Dim MinX_Shape As Double
        Dim MaxX_Shape As Double
        Dim MinY_Shape As Double
        Dim MaxY_Shape As Double
        Dim MinZ_Shape As Double
        Dim MaxZ_Shape As Double

        Dim CurMinX_Shape As Double
        Dim CurMaxX_Shape As Double
        Dim CurMinY_Shape As Double
        Dim CurMaxY_Shape As Double
        Dim CurMinZ_Shape As Double
        Dim CurMaxZ_Shape As Double
        Dim CurMinM_Shape As Object
        Dim CurMaxM_Shape As Object

        Dim MinM_Shape As Object
        Dim MaxM_Shape As Object

        Dim TempDblAry() As Byte
        Dim ReadPartNumber As Integer
        Dim ReadPointNumber As Integer

        MinX_Shape = 0
        MaxX_Shape = 0
        MinY_Shape = 0
        MaxY_Shape = 0
        MinZ_Shape = 0
        MaxZ_Shape = 0

        CurMinX_Shape = 0
        CurMaxX_Shape = 0
        CurMinY_Shape = 0
        CurMaxY_Shape = 0
        CurMinZ_Shape = 0
        CurMaxZ_Shape = 0

        MinM_Shape = DBNull.Value
        MaxM_Shape = DBNull.Value

        CurMinM_Shape = DBNull.Value
        CurMaxM_Shape = DBNull.Value

        FileLength = 0
        RecordNumber = 0



        ActStream = File.Open(ShapeFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
        ' The index path is the main path with its last character replaced by x, so roads.shp
        ' pairs with roads.shx.
        ActIdxStream = File.Open(Left(ShapeFileName, Len(ShapeFileName) - 1) & "x", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)


        FileLength = CInt(ActIdxStream.Length)

        ' An index of 100 bytes or less holds only the header, so there are no records and the
        ' header bounds are left untouched.
        If FileLength <= 100 Then
            CloseStream(ActStream, False)
            CloseStream(ActIdxStream, False)
            Exit Sub
        End If

        ' Each index entry is 8 bytes, an offset and a content length, so a 180-byte index gives
        ' (180 - 100) / 8 = 10 records.
        ShapeCount = CInt((FileLength - 100) / 8)

        ReadPartNumber = 0
        ReadPointNumber = 0

        ' One 32-byte buffer is reused for the first block of doubles in every record.
        ReDim TempDblAry(31)


        For RecordNumber = 1 To ShapeCount
            RecordStart = 100 + (RecordNumber - 1) * 8

            ActIdxStream.Seek(RecordStart, SeekOrigin.Begin)
            ActIdxStream.Read(NumInt32, 0, 4)
            ' Offsets and lengths in index entries and record headers are big-endian counts of
            ' 16-bit words, so the bytes are reversed for BitConverter and the value doubled; an
            ' offset of 50 words is byte 100, the first record.
            Array.Reverse(NumInt32)
            RecordStart = BitConverter.ToInt32(NumInt32, 0) * 2
            ActStream.Seek(RecordStart + 4, SeekOrigin.Begin)
            ActStream.Read(NumInt32, 0, 4)
            Array.Reverse(NumInt32)
            RecordLength = BitConverter.ToInt32(NumInt32, 0) * 2
            ' RecordStart now points past the 8-byte record header at the content, where the
            ' stream already stands, so the next read is the little-endian shape type, needing no
            ' reversal.
            RecordStart = RecordStart + 8

            ActStream.Read(NumInt32, 0, 4)
            mvarRecordShapeType = CType(BitConverter.ToInt32(NumInt32, 0), eShapeType)
            ' Z and M are reset for each record so values from the previous record cannot carry
            ' over.
            CurMinZ_Shape = 0
            CurMaxZ_Shape = 0
            CurMinM_Shape = DBNull.Value
            CurMaxM_Shape = DBNull.Value

            Select Case mvarRecordShapeType
                Case eShapeType.shpNull
                    CurMinX_Shape = 0
                    CurMaxX_Shape = 0
                    CurMinY_Shape = 0
                    CurMaxY_Shape = 0
                Case eShapeType.shpPoint, eShapeType.shpPointZ, eShapeType.shpPointM
                    ' Point content after the type is X and Y, then Z and M for PointZ or M alone
                    ' for PointM, so one 32-byte read covers all of them; a point's box is the
                    ' point itself.
                    ActStream.Read(TempDblAry, 0, 32)
                    CurMinX_Shape = BitConverter.ToDouble(TempDblAry, 0)
                    CurMinY_Shape = BitConverter.ToDouble(TempDblAry, 8)
                    CurMaxX_Shape = CurMinX_Shape
                    CurMaxY_Shape = CurMinY_Shape

                    Select Case mvarRecordShapeType
                        Case eShapeType.shpPointM
                            CurMinM_Shape = BitConverter.ToDouble(TempDblAry, 16)
                            CurMaxM_Shape = CurMinM_Shape
                        Case eShapeType.shpPointZ
                            CurMinZ_Shape = BitConverter.ToDouble(TempDblAry, 16)
                            CurMinM_Shape = BitConverter.ToDouble(TempDblAry, 24)
                            CurMaxZ_Shape = CurMinZ_Shape
                            CurMaxM_Shape = CurMinM_Shape
                        Case Else
                    End Select


                Case Else
                    ' All other types begin with a box of Xmin, Ymin, Xmax, Ymax; types without a
                    ' case below add only this box.
                    ActStream.Read(TempDblAry, 0, 32)

                    CurMinX_Shape = BitConverter.ToDouble(TempDblAry, 0)
                    CurMinY_Shape = BitConverter.ToDouble(TempDblAry, 8)
                    CurMaxX_Shape = BitConverter.ToDouble(TempDblAry, 16)
                    CurMaxY_Shape = BitConverter.ToDouble(TempDblAry, 24)

                    Select Case mvarRecordShapeType
                        Case eShapeType.shpMultiPointM
                            ' Offsets count from the type field: point count at 36, 16-byte points
                            ' from 40, then the optional M range. If the record ends at or before
                            ' it, M stays null; for 3 points the range starts at 40 + 48 = 88, so
                            ' a length of 88 means no M.
                            ActStream.Seek(RecordStart + 36, SeekOrigin.Begin)
                            ActStream.Read(NumInt32, 0, 4)
                            ReadPointNumber = BitConverter.ToInt32(NumInt32, 0)
                            If RecordLength <= 40 + ReadPointNumber * 16 Then
                                Exit Select
                            End If

                            ActStream.Seek(RecordStart + 40 + ReadPointNumber * 16, SeekOrigin.Begin)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMinM_Shape = BitConverter.ToDouble(NumDoub, 0)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMaxM_Shape = BitConverter.ToDouble(NumDoub, 0)
                        Case eShapeType.shpPolyLineM, eShapeType.shpPolygonM
                            ' Part count at 36 and point count at 40, then a 4-byte part index per
                            ' part from 44 and 16-byte points, so the M range starts at 44 + 4 ×
                            ' parts + 16 × points.
                            ActStream.Seek(RecordStart + 36, SeekOrigin.Begin)
                            ActStream.Read(NumInt32, 0, 4)
                            ReadPartNumber = BitConverter.ToInt32(NumInt32, 0)
                            ActStream.Read(NumInt32, 0, 4)
                            ReadPointNumber = BitConverter.ToInt32(NumInt32, 0)
                            If RecordLength <= 44 + ReadPartNumber * 4 + ReadPointNumber * 16 Then
                                Exit Select
                            End If

                            ActStream.Seek(RecordStart + 44 + ReadPartNumber * 4 + ReadPointNumber * 16, SeekOrigin.Begin)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMinM_Shape = BitConverter.ToDouble(NumDoub, 0)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMaxM_Shape = BitConverter.ToDouble(NumDoub, 0)
                        Case eShapeType.shpMultiPointZ
                            ' The Z range follows the points at 40 + 16 × points, then 8 bytes of
                            ' Z per point, so the optional M range starts at 56 + 24 × points.
                            ActStream.Seek(RecordStart + 36, SeekOrigin.Begin)
                            ActStream.Read(NumInt32, 0, 4)
                            ReadPointNumber = BitConverter.ToInt32(NumInt32, 0)
                            ActStream.Seek(RecordStart + 40 + ReadPointNumber * 16, SeekOrigin.Begin)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMinZ_Shape = BitConverter.ToDouble(NumDoub, 0)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMaxZ_Shape = BitConverter.ToDouble(NumDoub, 0)

                            If RecordLength <= 56 + ReadPointNumber * 24 Then
                                Exit Select
                            End If
                            ActStream.Seek(RecordStart + 56 + ReadPointNumber * 24, SeekOrigin.Begin)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMinM_Shape = BitConverter.ToDouble(NumDoub, 0)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMaxM_Shape = BitConverter.ToDouble(NumDoub, 0)

                        Case eShapeType.shpPolyLineZ, eShapeType.shpPolygonZ
                            ' Same layout with the part index added: Z range at 44 + 4 × parts +
                            ' 16 × points, M range at 60 + 4 × parts + 24 × points.
                            ActStream.Seek(RecordStart + 36, SeekOrigin.Begin)
                            ActStream.Read(NumInt32, 0, 4)
                            ReadPartNumber = BitConverter.ToInt32(NumInt32, 0)
                            ActStream.Read(NumInt32, 0, 4)
                            ReadPointNumber = BitConverter.ToInt32(NumInt32, 0)

                            ActStream.Seek(RecordStart + 44 + ReadPartNumber * 4 + ReadPointNumber * 16, SeekOrigin.Begin)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMinZ_Shape = BitConverter.ToDouble(NumDoub, 0)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMaxZ_Shape = BitConverter.ToDouble(NumDoub, 0)

                            If RecordLength <= 60 + ReadPointNumber * 24 + ReadPartNumber * 4 Then
                                Exit Select
                            End If
                            ActStream.Seek(RecordStart + 60 + ReadPointNumber * 24 + ReadPartNumber * 4, SeekOrigin.Begin)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMinM_Shape = BitConverter.ToDouble(NumDoub, 0)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMaxM_Shape = BitConverter.ToDouble(NumDoub, 0)
                        Case eShapeType.shpMultiPatch
                            ' A multipatch stores a 4-byte part type per part besides the part
                            ' index, hence 8 × parts in both offsets.
                            ActStream.Seek(RecordStart + 36, SeekOrigin.Begin)
                            ActStream.Read(NumInt32, 0, 4)
                            ReadPartNumber = BitConverter.ToInt32(NumInt32, 0)
                            ActStream.Read(NumInt32, 0, 4)
                            ReadPointNumber = BitConverter.ToInt32(NumInt32, 0)

                            ActStream.Seek(RecordStart + 44 + ReadPartNumber * 8 + ReadPointNumber * 16, SeekOrigin.Begin)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMinZ_Shape = BitConverter.ToDouble(NumDoub, 0)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMaxZ_Shape = BitConverter.ToDouble(NumDoub, 0)

                            If RecordLength <= 60 + ReadPointNumber * 24 + ReadPartNumber * 8 Then
                                Exit Select
                            End If
                            ActStream.Seek(RecordStart + 60 + ReadPointNumber * 24 + ReadPartNumber * 8, SeekOrigin.Begin)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMinM_Shape = BitConverter.ToDouble(NumDoub, 0)
                            ActStream.Read(NumDoub, 0, 8)
                            CurMaxM_Shape = BitConverter.ToDouble(NumDoub, 0)
                        Case Else
                    End Select
            End Select

            ' The shapefile format treats any M below -10^38 as no data, so such values become
            ' DBNull and are later written as 0.
            If Not IsDBNull(CurMinM_Shape) Then
                If CurMinM_Shape < -1.0E+38 Then
                    CurMinM_Shape = DBNull.Value
                End If
            End If
            If Not IsDBNull(CurMaxM_Shape) Then
                If CurMaxM_Shape < -1.0E+38 Then
                    CurMaxM_Shape = DBNull.Value
                End If
            End If

            ' The running box counts as empty while its four X and Y values add up to zero; the
            ' record seen in that state, null shapes included, supplies all starting bounds
            ' including Z and M.
            If MinX_Shape + MaxX_Shape + MinY_Shape + MaxY_Shape = 0 Then
                MinX_Shape = CurMinX_Shape
                MaxX_Shape = CurMaxX_Shape
                MinY_Shape = CurMinY_Shape
                MaxY_Shape = CurMaxY_Shape

                MinZ_Shape = CurMinZ_Shape
                MaxZ_Shape = CurMaxZ_Shape

                MinM_Shape = CurMinM_Shape
                MaxM_Shape = CurMaxM_Shape

            ElseIf mvarRecordShapeType = eShapeType.shpNull Then
            Else
                ' Later non-null records widen the bounds through Min and Max, which for M receive
                ' Objects that may hold DBNull.
                MinX_Shape = Min(CurMinX_Shape, MinX_Shape)
                MaxX_Shape = Max(CurMaxX_Shape, MaxX_Shape)
                MinY_Shape = Min(CurMinY_Shape, MinY_Shape)
                MaxY_Shape = Max(CurMaxY_Shape, MaxY_Shape)

                MinZ_Shape = Min(CurMinZ_Shape, MinZ_Shape)
                MaxZ_Shape = Max(CurMaxZ_Shape, MaxZ_Shape)

                MinM_Shape = Min(CurMinM_Shape, MinM_Shape)
                MaxM_Shape = Max(CurMaxM_Shape, MaxM_Shape)

            End If
        Next

        ' Header bounds start at byte 36 in both files, which share one 100-byte header layout, as
        ' eight little-endian doubles in this order.
        ActStream.Seek(36, SeekOrigin.Begin)
        ActIdxStream.Seek(36, SeekOrigin.Begin)
        NumDoub = BitConverter.GetBytes(MinX_Shape)
        ActStream.Write(NumDoub, 0, 8)
        ActIdxStream.Write(NumDoub, 0, 8)

        NumDoub = BitConverter.GetBytes(MinY_Shape)
        ActStream.Write(NumDoub, 0, 8)
        ActIdxStream.Write(NumDoub, 0, 8)

        NumDoub = BitConverter.GetBytes(MaxX_Shape)
        ActStream.Write(NumDoub, 0, 8)
        ActIdxStream.Write(NumDoub, 0, 8)

        NumDoub = BitConverter.GetBytes(MaxY_Shape)
        ActStream.Write(NumDoub, 0, 8)
        ActIdxStream.Write(NumDoub, 0, 8)

        NumDoub = BitConverter.GetBytes(MinZ_Shape)
        ActStream.Write(NumDoub, 0, 8)
        ActIdxStream.Write(NumDoub, 0, 8)

        NumDoub = BitConverter.GetBytes(MaxZ_Shape)
        ActStream.Write(NumDoub, 0, 8)
        ActIdxStream.Write(NumDoub, 0, 8)


        ' An M bound that stayed null is written as 0.
        If IsDBNull(MinM_Shape) Or IsNothing(MinM_Shape) Then
            NumDoub = BitConverter.GetBytes(CDbl(0))
        Else
            NumDoub = BitConverter.GetBytes(CDbl(MinM_Shape))
        End If
        ActStream.Write(NumDoub, 0, 8)
        ActIdxStream.Write(NumDoub, 0, 8)

        If IsDBNull(MaxM_Shape) Or IsNothing(MaxM_Shape) Then
            NumDoub = BitConverter.GetBytes(CDbl(0))
        Else
            NumDoub = BitConverter.GetBytes(CDbl(MaxM_Shape))
        End If
        ActStream.Write(NumDoub, 0, 8)
        ActIdxStream.Write(NumDoub, 0, 8)

        CloseStream(ActStream, False)
        CloseStream(ActIdxStream, False)

    End Sub


End Class
