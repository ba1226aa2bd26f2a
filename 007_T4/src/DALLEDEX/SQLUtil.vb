' Turns .NET values into literal text for SQL statements: quoted text for set values and the word
' NULL for default ones.
Namespace DALLEDEX
    Public Class SQLUtil
        Public Shared Function FormatSQLDateTime(ByVal pdDate As Date) As String
            ' Ticks > 0 excludes only Date.MinValue, which becomes NULL. The invariant culture
            ' keeps English month names whatever the thread culture is.
            If pdDate.Ticks > 0 Then Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "'{0:dd MMM yyyy HH:mm:ss.fff}'", pdDate)
            Return "NULL"
        End Function

        Public Shared Function FormatSQLTime(ByVal pdDate As Date) As String
            If pdDate.Ticks > 0 Then Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "'{0:HH:mm:ss}'", pdDate)
            Return "NULL"
        End Function

        Public Shared Function FormatSQLGuid(ByVal psGUID As String) As String
            ' Single quotes are doubled, and an empty or Nothing GUID gives NULL.
            If psGUID <> "" Then Return String.Format("'{0}'", psGUID.Replace("'", "''"))
            Return "NULL"
        End Function

        ''' <summary>
        ''' Clamps into the fixed bounds below; dates already inside them are returned unchanged.
        ''' </summary>
        Public Shared Function ValidateDateRange(ByVal pdDate As Date) As Date
            If pdDate < #1/1/1753 12:00:00 AM# Then Return #1/1/1753 12:00:00 AM#
            If pdDate > #12/31/9999 11:59:59 PM# Then Return #12/31/9999 11:59:59 PM#
            Return pdDate
        End Function
    End Class
End Namespace
