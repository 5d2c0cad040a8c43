Imports System.IO

''' <summary>
''' A TreeNode that stands for one file or folder.
''' </summary>
Public Class FileSystemTreeNode
  Inherits TreeNode

  ''' <summary>
  ''' Creates a node for a file or folder, with its base images.
  ''' </summary>
  ''' <param name="in_path">The path of the file or folder; it becomes the node's Text.</param>
  ''' <remarks>A folder gets one placeholder child, so that the tree offers to expand it.</remarks>
  Public Sub New(ByVal in_path As String)
    MyBase.New(in_path)
    If Directory.Exists(in_path) Then
      Me.ImageIndex = FileSystemTreeNodeIconManager.BaseImageIndexes.Directory
      Me.SelectedImageIndex = FileSystemTreeNodeIconManager.BaseImageIndexes.Directory_Open
      Me.Nodes.Add(New TreeNode())
    ElseIf File.Exists(in_path) Then
      Me.ImageIndex = FileSystemTreeNodeIconManager.getBestGuessImageIndex(Path.GetExtension(in_path))
      Me.SelectedImageIndex = Me.ImageIndex
    Else
      Throw New FileSystemTreeNodeException("No such file or folder: " & in_path)
    End If
  End Sub

  ''' <summary>
  ''' Fills the expanding node with a node for each of its subfolders and files, then hands
  ''' them to the sending tree's icon manager.
  ''' </summary>
  Public Shared Sub TreeView_BeforeExpand(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs)
    Dim dirPath As String = e.Node.FullPath
    e.Node.Nodes.Clear()
    For Each entry As String In Directory.GetDirectories(dirPath).Concat(Directory.GetFiles(dirPath))
      Dim child As New FileSystemTreeNode(entry)
      child.Text = Path.GetFileName(entry)
      e.Node.Nodes.Add(child)
    Next
    DirectCast(sender, EnhancedTreeView).m_FSIconMgr.StartUpdatingIcons(e.Node.Nodes)
  End Sub
End Class
