' Pairs a value with display text and an optional path or image, for use as list or combo entries.
' ToString returns the description, so controls that show items by ToString display that text.
Namespace _Misc
Public Class CItem
    Public oCode As Object
    Public oDescription As String
    Public oPath As String
    Public oImage As Object

    Public Sub New(ByVal Value As Object, ByVal Description As String)
        oCode = Nothing
        oImage = Nothing
        oCode = Value
        oDescription = Description
    End Sub

    Public Sub New(ByVal Value As Object, ByVal Description As String, ByVal Path As String)
        oCode = Nothing
        oImage = Nothing
        oCode = Value
        oDescription = Description
        oPath = Path
    End Sub

    ''' <summary>
    ''' The image constructors leave oDescription empty and oPath Nothing, so such an item shows as
    ''' blank text.
    ''' </summary>
    Public Sub New(ByVal Value As Object, ByVal Image As Image)
        oCode = Nothing
        oImage = Nothing
        oDescription = ""
        oCode = Value
        oImage = Image
    End Sub

    Public Sub New(ByVal Value As Object, ByVal Image As Bitmap)
        oCode = Nothing
        oImage = Nothing
        oDescription = ""
        oCode = Value
        oImage = Image
    End Sub

    Public Overrides Function ToString() As String
        Return oDescription
    End Function

    Protected Sub Finalize()
        oCode = Nothing
        oDescription = Nothing
        oPath = Nothing
        oImage = Nothing
    End Sub
End Class
End Namespace
