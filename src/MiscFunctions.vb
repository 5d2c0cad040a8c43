''' <summary>Small helpers shared by the controls.</summary>
Friend NotInheritable Class MiscFunctions
  ''' <summary>
  ''' Draws an icon over its background colour.
  ''' </summary>
  ''' <param name="in_backColor">The colour behind the icon.</param>
  ''' <param name="in_icon">The icon to draw.</param>
  ''' <returns>A Bitmap of the icon's size.</returns>
  Public Shared Function IconToBitmap(ByVal in_backColor As Color, ByVal in_icon As Icon) As Bitmap
    Dim bmp As New Bitmap(in_icon.Width, in_icon.Height)
    Using g As Graphics = Graphics.FromImage(bmp)
      g.Clear(in_backColor)
      g.DrawIcon(in_icon, 0, 0)
    End Using
    Return bmp
  End Function
End Class
