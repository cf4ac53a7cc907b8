' Prints the numbers of the records of a shapefile set that match a query or hold a point:
'   example <file.shp> "<query>"
'   example <file.shp> <X> <Y>
Module Program

    ''' <summary>
    ''' Returns 2 for bad arguments, 1 when opening or searching the set throws, and 0 otherwise,
    ''' including when no record matches.
    ''' </summary>
    Function Main(ByVal Args As String()) As Integer
        Dim X As Double
        Dim Y As Double

        If Args.Length < 2 Or Args.Length > 3 Then
            Console.WriteLine("Usage: example <file.shp> ""<query>""  or  example <file.shp> <X> <Y>")
            Return 2
        End If
        If Not File.Exists(Args(0)) Then
            Console.WriteLine("No such shapefile: " & Args(0))
            Return 2
        End If
        ' Both numbers are read in the invariant culture, so "2.5" means 2.5 under any current
        ' culture, and "2,5" fails.
        If Args.Length = 3 AndAlso Not (Double.TryParse(Args(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, X) And
                                        Double.TryParse(Args(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Y)) Then
            Console.WriteLine("X and Y must be numbers: " & Args(1) & " " & Args(2))
            Return 2
        End If

        Using Shapes As New ShapeFiles
            Try
                Shapes.OpenShape(Args(0))
                If Args.Length = 2 Then
                    Shapes.FindFirst(Args(1))
                Else
                    Shapes.FindbyCoord(X, Y)
                End If
                ' The first find sets NoMatch and the current record; each FindNext moves on past
                ' that record until a find reaches no record.
                Do While Not Shapes.NoMatch
                    Console.WriteLine(Shapes.CurrentRecord)
                    Shapes.FindNext()
                Loop
            Catch Ex As Exception
                Console.WriteLine("Cannot run that on " & Args(0) & ": " & Ex.Message)
                ' Returning here still leaves the Using block, so Shapes is disposed.
                Return 1
            End Try
        End Using
        Return 0
    End Function

End Module
