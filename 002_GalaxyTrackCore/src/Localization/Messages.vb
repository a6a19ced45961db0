' Localization.Messages is the program's own reader of hidden strings. Their data is not in the
' repository, so nothing is decoded here: GetString returns a placeholder made only from the
' string's number (for example "#8212").

Namespace Localization
Public NotInheritable Class Messages

    Public Shared Function GetString(ByVal Id As Integer) As String
        Return "#" & Id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
End Namespace
