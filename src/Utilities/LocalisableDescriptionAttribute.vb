Imports System.ComponentModel

Namespace Utilities
  ''' <summary>
  ''' A DescriptionAttribute whose Description is the library's own string resource stored
  ''' under the key it is given.
  ''' </summary>
  Public Class LocalisableDescriptionAttribute
    Inherits DescriptionAttribute

    Private Shared ReadOnly s_resources As New Resources.ResourceManager("VbPowerPack.Strings", GetType(LocalisableDescriptionAttribute).Assembly)

    ''' <param name="in_key">The key of the description in the library's string resource.</param>
    Public Sub New(ByVal in_key As String)
      MyBase.New(in_key)
    End Sub

    ''' <summary>Gets the string resource stored under the key.</summary>
    Public Overrides ReadOnly Property Description() As String
      Get
        Return s_resources.GetString(MyBase.Description)
      End Get
    End Property
  End Class
End Namespace
