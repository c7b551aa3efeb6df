' Compares dotted version strings numerically through System.Version; IsBelowMinimum runs the same
' test as IsOlder.
Namespace Services
    Public NotInheritable Class VersionService
        Private Sub New()
        End Sub

        Public Shared Function IsOlder(currentValue As String, requiredValue As String) As Boolean
            Dim current As Version = Nothing
            Dim required As Version = Nothing

            ' An unparsable current version counts as older and an unparsable target never does;
            ' "2.0.9" is older than "2.0.11" because the parts compare as numbers.
            If Not Version.TryParse(currentValue, current) Then Return True
            If Not Version.TryParse(requiredValue, required) Then Return False

            Return current.CompareTo(required) < 0
        End Function

        Public Shared Function IsBelowMinimum(currentValue As String, minimumValue As String) As Boolean
            Return IsOlder(currentValue, minimumValue)
        End Function
    End Class
End Namespace
