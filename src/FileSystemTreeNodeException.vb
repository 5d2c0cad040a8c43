''' <summary>
''' Derives from FolderViewerException, so handlers that catch the base type also catch this one.
''' </summary>
Public Class FileSystemTreeNodeException
  Inherits FolderViewerException

  ''' <summary>
  ''' Creates a new FileSystemTreeNodeException
  ''' </summary>
  ''' <param name="in_msg">The message for the Exception</param>
  ''' <param name="in_inner">Any inner Exception that occured</param>
  Public Sub New(ByVal in_msg As String, Optional ByVal in_inner As Exception = Nothing)
    MyBase.New(in_msg, in_inner)
  End Sub
End Class
