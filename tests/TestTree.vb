Imports System.IO

''' <summary>
''' An EnhancedTreeView shown in a form, with the calls that a derived control can make, for
''' the tests.
''' </summary>
Friend Class TestTree
  Inherits EnhancedTreeView

  Public ReadOnly Form As New Form()
  Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

  Public Sub New()
    Me.Dock = DockStyle.Fill
    Me.Form.Controls.Add(Me)
    Me.Form.Show()
    Directory.CreateDirectory(Me.Folder)
  End Sub

  Public Sub DoubleClickAt(ByVal in_point As Point)
    Cursor.Position = Me.PointToScreen(in_point)
    Me.OnDoubleClick(EventArgs.Empty)
  End Sub

  Public ReadOnly Property IconManager As FileSystemTreeNodeIconManager
    Get
      Return Me.m_FSIconMgr
    End Get
  End Property

  ''' <summary>Makes empty files (and, for names ending in "/", folders) in Folder.</summary>
  Public Sub MakeEntries(ByVal ParamArray in_names() As String)
    For Each name As String In in_names
      If name.EndsWith("/") Then
        Directory.CreateDirectory(Path.Combine(Me.Folder, name))
      Else
        File.WriteAllText(Path.Combine(Me.Folder, name), "")
      End If
    Next
  End Sub

  ''' <summary>Shows Folder as the root node and expands it.</summary>
  Public Sub ExpandFolder()
    Me.Nodes.Add(New FileSystemTreeNode(Me.Folder))
    Me.Nodes(0).Expand()
  End Sub

  Public Function Child(ByVal in_name As String) As TreeNode
    Return Me.Nodes(0).Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text = in_name)
  End Function

  ''' <summary>Pumps the form's messages until the condition holds or the time runs out.</summary>
  Public Function WaitFor(ByVal in_condition As Func(Of Boolean), Optional ByVal in_seconds As Integer = 10) As Boolean
    Dim deadline As Date = Date.Now.AddSeconds(in_seconds)
    While Not in_condition() AndAlso Date.Now < deadline
      Application.DoEvents()
      Threading.Thread.Sleep(10)
    End While
    Return in_condition()
  End Function

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    MyBase.Dispose(disposing)
    If disposing AndAlso Directory.Exists(Me.Folder) Then
      Directory.Delete(Me.Folder, True)
    End If
  End Sub
End Class
