Imports System.ComponentModel
Imports System.IO
Imports Index = VbPowerPack.FileSystemTreeNodeIconManager.BaseImageIndexes

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own shown TestTree and
''' temporary Folder, and Dispose runs after each test.
''' </summary>
Public Class EnhancedTreeViewTests
  Implements IDisposable

  Private ReadOnly tree As New TestTree()

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Disposing the form also disposes the tree it contains, and TestTree's Dispose override then
    ' deletes Folder.
    tree.Form.Dispose()
  End Sub

  <Fact>
  Public Sub SelectingANodeRaisesNodeClickedAndAfterSelectEvenWhenTheHandlerThrows()
    Dim raised As New List(Of String)
    ' OnAfterSelect swallows the exception this handler throws, so AfterSelect is still raised,
    ' after NodeClicked.
    AddHandler tree.NodeClicked, Sub(sender, e)
                                   raised.Add("NodeClicked " & e.Node.Text)
                                   Throw New InvalidOperationException()
                                 End Sub
    AddHandler tree.AfterSelect, Sub(sender, e) raised.Add("AfterSelect " & e.Node.Text)
    ' The form is already shown, so the tree has a handle and setting SelectedNode raises
    ' AfterSelect straight away.
    tree.SelectedNode = tree.Nodes.Add("a")
    Assert.Equal({"NodeClicked a", "AfterSelect a"}, raised)
  End Sub

  <Fact>
  Public Sub DoubleClickingANodeRaisesNodeDoubleClickedButBesideTheNodesOnlyDoubleClick()
    Dim raised As New List(Of String)
    AddHandler tree.NodeDoubleClicked, Sub(sender, e) raised.Add("NodeDoubleClicked " & e.Node.Text)
    AddHandler tree.DoubleClick, Sub(sender, e) raised.Add("DoubleClick")
    Dim bounds As Rectangle = tree.Nodes.Add("a").Bounds
    ' DoubleClickAt moves the real cursor because OnDoubleClick finds the node from MousePosition.
    ' Two pixels inside the node's bounds hits node "a".
    tree.DoubleClickAt(New Point(bounds.Left + 2, bounds.Top + 2))
    ' Forty pixels below the only node, GetNodeAt returns Nothing, so only DoubleClick is raised.
    tree.DoubleClickAt(New Point(bounds.Left + 2, bounds.Bottom + 40))
    Assert.Equal({"NodeDoubleClicked a", "DoubleClick", "DoubleClick"}, raised)
  End Sub

  <Fact>
  Public Sub TheEventsAreDescribedByTheLibrarysStrings()
    Dim events As EventDescriptorCollection = TypeDescriptor.GetEvents(GetType(EnhancedTreeView))
    Assert.Equal("Raised when a node is selected.", events("NodeClicked").Description)
    Assert.Equal("Raised when a node is double-clicked.", events("NodeDoubleClicked").Description)
  End Sub

  <Fact>
  Public Sub ANewTreeHasTheSevenBaseImages()
    Assert.Equal(7, tree.ImageList.Images.Count)
  End Sub

  <Fact>
  Public Sub IconsAreExtractedForAFolderAndAFileButAMissingPathLeavesTheOutputs()
    tree.MakeEntries("a.txt")
    For Each itemPath As String In {tree.Folder, Path.Combine(tree.Folder, "a.txt")}
      Dim large, small, selected As Icon
      ' The assertion needs a 32-pixel large icon and 16-pixel small and selected icons for both
      ' the folder and the file.
      FileSystemTreeNodeIconManager.extractIconsFromFile(itemPath, large, small, selected)
      Assert.Equal({32, 16, 16}, {large.Width, small.Width, selected.Width})
    Next
    Dim kept As New Icon(SystemIcons.Application, 16, 16)
    Dim outputs() As Icon = {kept, kept, kept}
    FileSystemTreeNodeIconManager.extractIconsFromFile(Path.Combine(tree.Folder, "missing"), outputs(0), outputs(1), outputs(2))
    ' Assert.Same shows that a missing path leaves each ByRef output as the instance it already
    ' held.
    Assert.All(outputs, Sub(icon) Assert.Same(kept, icon))
  End Sub

  <Fact>
  Public Sub AFolderExpandsIntoItsEntriesWithBaseImagesThenItsFilesGetTheirOwnIcons()
    tree.MakeEntries("sub/", "a.txt", "b.png")
    File.Copy(GetType(EnhancedTreeViewTests).Assembly.Location, Path.Combine(tree.Folder, "icon.exe"))
    ' The assertions below expect icon.exe to get an image of its own and noicon.exe to keep the
    ' Exe base image.
    File.Copy(GetType(EnhancedTreeView).Assembly.Location, Path.Combine(tree.Folder, "noicon.exe"))
    tree.ExpandFolder()
    Dim imageIndex As Func(Of String, Integer) = Function(name) tree.Child(name).ImageIndex
    ' Five means the placeholder child was cleared and replaced by one node for "sub" and one for
    ' each of the four files.
    Assert.Equal(5, tree.Nodes(0).Nodes.Count)
    Assert.Equal({Index.Directory, Index.Directory_Open}, {imageIndex("sub"), tree.Child("sub").SelectedImageIndex})
    ' These checks run straight after expanding, so they see the base images set by the
    ' FileSystemTreeNode constructor.
    Assert.Equal({Index.Unknown, Index.Unknown, Index.Exe, Index.Exe}, {imageIndex("a.txt"), imageIndex("b.png"), imageIndex("icon.exe"), imageIndex("noicon.exe")})

    Dim ownIcons() As String = {"a.txt", "b.png", "icon.exe"}
    ' The test counts any index above Unknown as a replaced icon.
    Assert.True(tree.WaitFor(Function() ownIcons.All(Function(name) imageIndex(name) > Index.Unknown)))
    Assert.Equal(3, ownIcons.Select(imageIndex).Distinct().Count())
    Assert.Equal({Index.Directory, Index.Exe}, {imageIndex("sub"), imageIndex("noicon.exe")})
  End Sub

  <Fact>
  Public Sub ANodeForAMissingPathThrows()
    Assert.Throws(Of FileSystemTreeNodeException)(Function() New FileSystemTreeNode(Path.Combine(tree.Folder, "missing")))
  End Sub

  <Fact>
  Public Sub IconsAreExtractedAgainAfterAnAbort()
    ' An abort before any update must not stop the later expansion from getting icons.
    tree.IconManager.AbortUpdatingIcons()
    tree.MakeEntries("a.txt")
    tree.ExpandFolder()
    Assert.True(tree.WaitFor(Function() tree.Child("a.txt").ImageIndex > Index.Unknown))
  End Sub

  <Fact>
  Public Sub AnAbortStopsTheRunningWorker()
    tree.MakeEntries(Enumerable.Range(0, 60).Select(Function(i) i & ".txt").ToArray())
    tree.ExpandFolder()
    tree.IconManager.AbortUpdatingIcons()
    Dim files As IEnumerable(Of TreeNode) = tree.Nodes(0).Nodes.Cast(Of TreeNode)()
    ' The result is ignored, and the call only pumps messages for up to two seconds. The assertion
    ' then needs at least one of the 60 files still at Unknown.
    tree.WaitFor(Function() files.All(Function(node) node.ImageIndex > Index.Unknown), 2)
    Assert.Contains(files, Function(node) node.ImageIndex = Index.Unknown)
  End Sub

  <Fact>
  Public Sub TwoQuickUpdatesEachGiveIconsToTheirOwnNodes()
    tree.MakeEntries("a.txt", "b.png")
    Dim files() As TreeNode = {New FileSystemTreeNode(Path.Combine(tree.Folder, "a.txt")), New FileSystemTreeNode(Path.Combine(tree.Folder, "b.png"))}
    ' Renaming the node makes its FullPath, which joins Folder and this Text with the tree's
    ' PathSeparator, equal the file's path. files(0) is a root node whose Text is already its full
    ' path.
    files(1).Text = "b.png"
    tree.Nodes.AddRange({files(0), New FileSystemTreeNode(tree.Folder)})
    ' This removes the placeholder child that the folder constructor added.
    tree.Nodes(1).Nodes.Clear()
    tree.Nodes(1).Nodes.Add(files(1))
    tree.IconManager.StartUpdatingIcons(tree.Nodes)
    ' The second update starts before the first can finish, and the wait below needs both nodes to
    ' get icons.
    tree.IconManager.StartUpdatingIcons(tree.Nodes(1).Nodes)
    Assert.True(tree.WaitFor(Function() files.All(Function(node) node.ImageIndex > Index.Unknown)))
  End Sub

  <Fact>
  Public Sub FilesOfOneTypeShareTheCachedSmallIcon()
    tree.MakeEntries("a.txt", "b.txt")
    tree.ExpandFolder()
    Assert.True(tree.WaitFor(Function() tree.Child("a.txt").ImageIndex > Index.Unknown AndAlso tree.Child("b.txt").ImageIndex > Index.Unknown))
    ' Two files with the same extension must end with the same image index.
    Assert.Equal(tree.Child("a.txt").ImageIndex, tree.Child("b.txt").ImageIndex)
  End Sub
End Class
