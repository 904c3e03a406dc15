' Stand-in for the maker's pRoMiSeUtil library, which can't be had here: the date, time and
' document number helpers that the report calls, and no others.
Namespace Global.pRoMiSeUtil

    Public Class pRoMiSeUtil

        ''' <summary>
        ''' The date as a quoted SQL date literal, for example '2026-12-16'.
        ''' </summary>
        Public Shared Function FormatDateForMySQL(ByVal theDate As Date) As String
            Return "'" & Format(theDate, "yyyy-MM-dd") & "'"
        End Function

        ''' <summary>
        ''' Seconds since midnight of the time of day. For example, 01:02:03 gives 3723.
        ''' </summary>
        Public Shared Function ConvertTimeToSecond(ByVal theTime As Date) As Integer
            Return theTime.Hour * 3600 + theTime.Minute * 60 + theTime.Second
        End Function

        ''' <summary>
        ''' The document number: header, two-digit year and month, then the ID in five digits.
        ''' For example, "RC", 2026, 12, "42" gives "RC2612/00042". Every document type takes
        ''' this one form here.
        ''' </summary>
        Public Shared Function GetDocumentHeader(ByVal documentHeader As String, ByVal documentYear As Integer, _
            ByVal documentMonth As Integer, ByVal documentID As String, ByVal documentType As Integer) As String
            Return documentHeader & Format(documentYear Mod 100, "00") & Format(documentMonth, "00") & "/" & documentID.PadLeft(5, "0"c)
        End Function

    End Class

End Namespace
