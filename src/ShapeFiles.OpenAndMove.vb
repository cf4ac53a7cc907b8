' Opens a shapefile set by reading the header of its dBASE table, moves between its records and
' finds records by coordinates through the index file. Holds the stream, locale and Min/Max
' helpers that the finds and CalcMBRofShape call.
Imports System.IO

''' <summary>
''' Shape type codes stored in the main file's header and at the start of each record.
''' </summary>
Public Enum eShapeType
    shpNull = 0
    shpPoint = 1
    shpPolyLine = 3
    shpPolygon = 5
    shpMultiPoint = 8
    shpPointZ = 11
    shpPolyLineZ = 13
    shpPolygonZ = 15
    shpMultiPointZ = 18
    shpPointM = 21
    shpPolyLineM = 23
    shpPolygonM = 25
    shpMultiPointM = 28
    shpMultiPatch = 31
End Enum

''' <summary>
''' Code pages by their dBASE language driver id, byte 29 of the .dbf header.
''' </summary>
Public Enum eLanguage
    Codepage_437_US_MSDOS = &H1
    Codepage_850_International_MSDOS = &H2
    Codepage_1252_Windows_ANSI = &H57
    Codepage_852_EasernEuropean_MSDOS = &H64
    Codepage_866_Russian_MSDOS = &H65
    Codepage_865_Nordic_MSDOS = &H66
    Codepage_861_Icelandic_MSDOS = &H67
    Codepage_737_Greek_MSDOS = &H6A
    Codepage_857_Turkish_MSDOS = &H6B
    Codepage_950_Chinese_Windows = &H78
    Codepage_936_Chinese_Windows = &H7A
    Codepage_932_Japanese_Windows = &H7B
    Codepage_1255_Hebrew_Windows = &H7D
    Codepage_1256_Arabic_Windows = &H7E
    Codepage_1250_Eastern_European_Windows = &HC8
    Codepage_1251_Russian_Windows = &HC9
    Codepage_1254_Turkish_Windows = &HCA
    Codepage_1253_Greek_Windows = &HCB
End Enum

Partial Public Class ShapeFiles

    Private Const LOCALE_SDECIMAL As Integer = &HE

    ''' <summary>
    ''' Path of the main .shp file; FindbyCoord reads it and the .shx beside it.
    ''' </summary>
    Private mvarShapeFile As String
    ''' <summary>
    ''' The table's fields in header order, 1-based and keyed by field name.
    ''' </summary>
    Private mvarShapeFields As Collection
    ''' <summary>
    ''' Decimal separator of the table's code page, from SetDelimiter.
    ''' </summary>
    Private mvarDbfDelimiter As String
    ''' <summary>
    ''' When set, dBASE dates are read as DDMMYYYY instead of YYYYMMDD.
    ''' </summary>
    Private mvarInternationalData As Boolean

    ''' <summary>
    ''' Opens the set of the given .shp file: reads the header of the .dbf beside it and moves
    ''' before the first record.
    ''' </summary>
    Public Sub OpenShape(ByVal ShapeFileName As String)
        Dim Header(31) As Byte
        Dim Field As ShapeFileField

        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        mvarShapeFile = ShapeFileName
        mvarShapeDBF = Left(ShapeFileName, Len(ShapeFileName) - 3) & "dbf"

        OpenStream(mvarShapeDBF, DataFile, False)
        DataFile.Read(Header, 0, 32)
        mvarShapeCount = BitConverter.ToInt32(Header, 4)
        dbfHeaderLength = BitConverter.ToInt16(Header, 8)
        dbfRecordLength = BitConverter.ToInt16(Header, 10)
        mvarLanguage = CType(Header(29), eLanguage)
        mvarDbfDelimiter = SetDelimiter(mvarLanguage)

        ' Field descriptors of 32 bytes follow until the 0x0D terminator: the name in the first
        ' 11 bytes up to the first zero, the type letter at 11 and the width at 16.
        mvarShapeFields = New Collection
        Do While DataFile.Read(Header, 0, 32) > 0 AndAlso Header(0) <> &HD
            Field = New ShapeFileField
            Field.FieldName = Left(ByteArrayToString(Header), 11)
            Field.FieldType = CType(Header(11), ShapeFileField.enumFieldTypes)
            Field.FieldSize = Header(16)
            mvarShapeFields.Add(Field, Field.FieldName)
        Loop
        CloseStream(DataFile, False)

        MoveTo(0)
    End Sub

    ''' <summary>
    ''' Makes the given record current; 0 stands before the first record.
    ''' </summary>
    Public Sub MoveTo(ByVal RecordNumber As Integer)
        mvarCurrentRecord = RecordNumber
    End Sub

    ''' <summary>
    ''' True when the last find reached no record.
    ''' </summary>
    Public ReadOnly Property NoMatch() As Boolean
        Get
            NoMatch = mvarNoMatch
        End Get
    End Property

    ''' <summary>
    ''' 1-based number of the current record.
    ''' </summary>
    Public ReadOnly Property CurrentRecord() As Integer
        Get
            CurrentRecord = mvarCurrentRecord
        End Get
    End Property

    ''' <summary>
    ''' When set, dBASE dates are read as DDMMYYYY.
    ''' </summary>
    Public Property InternationalData() As Boolean
        Get
            InternationalData = mvarInternationalData
        End Get
        Set(ByVal Value As Boolean)
            mvarInternationalData = Value
        End Set
    End Property

    ''' <summary>
    ''' Moves to the first record from StartRecord on whose own bounds hold the point: a point
    ''' record the point itself, other types their box with its edges; null shapes never match.
    ''' FindNext goes on from the record after it. If none does, NoMatch stays True.
    ''' </summary>
    Public Sub FindbyCoord(ByVal X As Double, ByVal Y As Double, Optional ByVal StartRecord As Integer = 1)
        Dim ShapeStream As FileStream = Nothing
        Dim IndexStream As FileStream = Nothing
        Dim NumInt32(3) As Byte
        Dim Box(31) As Byte
        Dim RecordNumber As Integer
        Dim Found As Boolean

        mvarEOF = False
        mvarBOF = False
        mvarNoMatch = True
        mvarFindXY = True
        mvarFindX = X
        mvarFindY = Y

        OpenStream(mvarShapeFile, ShapeStream, False)
        OpenStream(Left(mvarShapeFile, Len(mvarShapeFile) - 1) & "x", IndexStream, False)

        For RecordNumber = StartRecord To mvarShapeCount
            ' The index entry holds the record's offset in big-endian 16-bit words; the shape
            ' type and then the point or box follow the 8-byte record header.
            IndexStream.Seek(100 + (RecordNumber - 1) * 8, SeekOrigin.Begin)
            IndexStream.Read(NumInt32, 0, 4)
            Array.Reverse(NumInt32)
            ShapeStream.Seek(BitConverter.ToInt32(NumInt32, 0) * 2 + 8, SeekOrigin.Begin)
            ShapeStream.Read(NumInt32, 0, 4)
            ShapeStream.Read(Box, 0, 32)

            Select Case CType(BitConverter.ToInt32(NumInt32, 0), eShapeType)
                Case eShapeType.shpNull
                    Found = False
                Case eShapeType.shpPoint, eShapeType.shpPointZ, eShapeType.shpPointM
                    Found = X = BitConverter.ToDouble(Box, 0) And Y = BitConverter.ToDouble(Box, 8)
                Case Else
                    Found = X >= BitConverter.ToDouble(Box, 0) And Y >= BitConverter.ToDouble(Box, 8) And _
                        X <= BitConverter.ToDouble(Box, 16) And Y <= BitConverter.ToDouble(Box, 24)
            End Select

            If Found Then
                MoveTo(RecordNumber)
                mvarNoMatch = False
                Exit For
            End If
        Next

        CloseStream(ShapeStream, False)
        CloseStream(IndexStream, False)
    End Sub

    ''' <summary>
    ''' Opens a file for reading with sharing. Every caller passes False for WriteAccess, and
    ''' nothing here writes through these streams, so the flag changes nothing.
    ''' </summary>
    Private Sub OpenStream(ByVal FileName As String, ByRef Stream As FileStream, ByVal WriteAccess As Boolean)
        Stream = File.Open(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
    End Sub

    ''' <summary>
    ''' Closes and releases a stream; WriteAccess changes nothing, as in OpenStream.
    ''' </summary>
    Private Sub CloseStream(ByRef Stream As FileStream, ByVal WriteAccess As Boolean)
        Stream.Close()
        Stream = Nothing
    End Sub

    ''' <summary>
    ''' The current culture's locale setting; LOCALE_SDECIMAL, its decimal separator, is the only one
    ''' asked for.
    ''' </summary>
    Private Function LocaleInfo(ByVal LCType As Integer) As String
        LocaleInfo = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    End Function

    ''' <summary>
    ''' The smaller value; where one is DBNull, the other.
    ''' </summary>
    Private Function Min(ByVal Value1 As Object, ByVal Value2 As Object) As Object
        If IsDBNull(Value1) Then
            Min = Value2
        ElseIf IsDBNull(Value2) OrElse Value1 < Value2 Then
            Min = Value1
        Else
            Min = Value2
        End If
    End Function

    ''' <summary>
    ''' The larger value; where one is DBNull, the other.
    ''' </summary>
    Private Function Max(ByVal Value1 As Object, ByVal Value2 As Object) As Object
        If IsDBNull(Value1) Then
            Max = Value2
        ElseIf IsDBNull(Value2) OrElse Value1 > Value2 Then
            Max = Value1
        Else
            Max = Value2
        End If
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not DataFile Is Nothing Then CloseStream(DataFile, False)
    End Sub

End Class
