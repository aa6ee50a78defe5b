' Stand-in for the AppXtender annotation converter, which burns an archive object's annotations
' into its converted page image. That format is proprietary and nothing served reads it, so this
' only marks the page: it writes FileName & ".ann" holding the object id, and throws
' FileNotFoundException when the page is missing, as the converter does.
Public Class AXAnnotations

    Public Sub AddAnnotations(ByVal ObjectID As Integer, ByVal FileName As String, ByVal Rotate As Boolean)
        If Not IO.File.Exists(FileName) Then Throw New IO.FileNotFoundException("Page not found", FileName)
        IO.File.WriteAllText(FileName & ".ann", CStr(ObjectID))
    End Sub

End Class
