''' <summary>
''' The base of the exceptions that the folder-viewing classes throw.
''' </summary>
Public Class FolderViewerException
  Inherits Exception

  ''' <summary>
  ''' Creates a new FolderViewerException
  ''' </summary>
  ''' <param name="in_msg">The message for the Exception</param>
  ''' <param name="in_inner">Any inner Exception that occured</param>
  Public Sub New(ByVal in_msg As String, Optional ByVal in_inner As Exception = Nothing)
    MyBase.New(in_msg, in_inner)
  End Sub
End Class
