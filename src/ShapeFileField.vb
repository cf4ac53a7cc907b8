''' <summary>
''' One field of the dBASE attribute table as its header describes it; OpenShape fills one for
''' each field descriptor and ResolveSQLFromText reads them to cut a record into its values.
''' </summary>
Public Class ShapeFileField

    ''' <summary>
    ''' The dBASE type letters C, N, L, D and F; each value is the letter's character code, so a
    ''' field of any other type keeps its own code and takes none of these.
    ''' </summary>
    Public Enum enumFieldTypes
        Character = 67
        Number = 78
        Logical = 76
        DateTime = 68
        Float = 70
    End Enum

    Public Property FieldName As String
    Public Property FieldSize As Short
    Public Property FieldType As enumFieldTypes

End Class
