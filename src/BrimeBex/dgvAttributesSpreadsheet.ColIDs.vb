Namespace BrimeBex
Partial Public Class dgvAttributesSpreadsheet
    ''' <summary>Indexes of the handle and drawing columns.</summary>
    Public Enum ColIDs
        Handle = 0
        Path = 1
    End Enum
End Class
End Namespace
