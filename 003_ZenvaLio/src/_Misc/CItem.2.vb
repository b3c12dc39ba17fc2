''' <summary>
''' Classes to spice up your programs! 
''' </summary>
Namespace _Misc
   ''' <summary>
   ''' like a listbox, but without listbox (and improved as listbox item)
   ''' </summary>
   Public Class CItem
      ''' <summary>
      ''' The value the item stands for; list controls display the item through ToString, which
      ''' returns only oDescription.
      ''' </summary>
      Public oCode As Object = Nothing
      Public oDescription As String
      Public oPath As String
      Public oImage As Object = Nothing

      ''' <summary>
      ''' oPath stays Nothing with this constructor.
      ''' </summary>
      Public Sub New(ByVal Value As Object, ByVal Description As String)
         oCode = Value
         oDescription = Description
      End Sub

      Public Sub New(ByVal Value As Object, ByVal Description As String, ByVal Path As String)
         oCode = Value
         oDescription = Description
         oPath = Path
      End Sub

      ''' <summary>
      ''' Description is set to empty so ToString returns an empty string rather than Nothing for
      ''' image-only items.
      ''' </summary>
      Public Sub New(ByVal Value As Object, ByVal Image As Drawing.Image)
         oDescription = String.Empty
         oCode = Value
         oImage = Image
      End Sub

      Public Sub New(ByVal Value As Object, ByVal Image As Drawing.Bitmap)
         oDescription = String.Empty
         oCode = Value
         oImage = Image
      End Sub

      Public Overrides Function ToString() As String
         Return oDescription
      End Function

      Private Sub Cleanup()
         oCode = Nothing
         oDescription = Nothing
         oPath = Nothing
         oImage = Nothing
      End Sub
   End Class
End Namespace
