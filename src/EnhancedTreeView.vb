Imports System.ComponentModel
Imports System.Windows.Forms
Imports VbPowerPack.Utilities

''' <summary>A class that extends TreeView's functionality</summary>
''' <remarks>
''' - Expose NodeClicked and NodeDoubleClicked events. 
''' - Icon management using FileSystemTreeNodeIconManager. 
''' </remarks>
<DefaultEvent("NodeClicked")> _
Public Class EnhancedTreeView
	Inherits TreeView

#Region " Events "

	''' <summary>
	''' Raised when a node is selected.
	''' </summary>
	<Category("Behavior"), LocalisableDescription("EnhancedTreeView.NodeClicked")> _
	Event NodeClicked(ByVal sender As Object, ByVal e As TreeViewEventArgs)

	''' <summary>
	''' Raised when a node is double-clicked.
	''' </summary>
	''' <remarks>
	''' This event is raised only if the mouse button is double clicked *on* a tree node.
	''' Double-clicking *outside* the bounds of the tree nodes does not trigger this event.
	''' </remarks>
	<Category("Behavior"), LocalisableDescription("EnhancedTreeView.NodeDoubleClicked")> _
	Event NodeDoubleClicked(ByVal sender As Object, ByVal e As EnhancedTreeViewEventArgs)
#End Region

#Region " Fields "
	Friend WithEvents Blank As PictureBox
	Friend WithEvents Document As PictureBox

	' This object will handle all the details of maintaining the 
	' system icons for the FileSystemTreeNode objects in our control.
	Protected Friend m_FSIconMgr As FileSystemTreeNodeIconManager
#End Region

#Region " Constructors "
	Public Sub New()
		m_FSIconMgr = New FileSystemTreeNodeIconManager(Me)
	End Sub

#End Region

#Region " Methods: Overrides "

	Protected Overrides Sub WndProc(ByRef in_message As Message)
		' Icon updating is aborted while the handle is being destroyed, before the base
		' handler runs. The manager is checked for Nothing first.
		If in_message.Msg = Win32.WM_DESTROY AndAlso m_FSIconMgr IsNot Nothing Then
			m_FSIconMgr.AbortUpdatingIcons()
		End If
		MyBase.WndProc(in_message)
	End Sub

	Protected Overrides Sub OnBeforeExpand(ByVal cea As TreeViewCancelEventArgs)
		Try
			' DirectCast throws for nodes that are not FileSystemTreeNode. The catch swallows
			' that, so only file-system nodes reach TreeView_BeforeExpand, and its errors are
			' swallowed too.
			Dim fsn As FileSystemTreeNode = DirectCast(cea.Node, FileSystemTreeNode)
			If fsn Is Nothing = False Then
				FileSystemTreeNode.TreeView_BeforeExpand(Me, cea)
			End If
		Catch ex As Exception
			'Ignore
		End Try
		' Runs in every case, so BeforeExpand handlers always get the same args object.
		MyBase.OnBeforeExpand(cea)
	End Sub

	Protected Overrides Sub OnAfterSelect(ByVal e As TreeViewEventArgs)
		Try
			' Exceptions from NodeClicked handlers are swallowed so AfterSelect still fires.
			Me.OnNodeClicked(e)
		Catch ex As Exception
		End Try

		MyBase.OnAfterSelect(e)
	End Sub

	Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
		' MousePosition is in screen coordinates, but GetNodeAt needs client coordinates.
		Dim node As TreeNode = Me.GetNodeAt(Me.PointToClient(MousePosition))
		' GetNodeAt returns Nothing outside any node, so NodeDoubleClicked is skipped there.
		' DoubleClick is still raised below.
		If node IsNot Nothing Then
			Try
				Me.OnNodeDoubleClicked(New EnhancedTreeViewEventArgs(node))
			Catch ex As Exception
				' Ignore
			End Try
		End If
		MyBase.OnDoubleClick(e)
	End Sub

#End Region

#Region "Methods: Event handlers"
	Protected Overridable Sub OnNodeClicked(ByVal e As TreeViewEventArgs)
		RaiseEvent NodeClicked(Me, e)
	End Sub

	Protected Overridable Sub OnNodeDoubleClicked(ByVal etvea As EnhancedTreeViewEventArgs)
		RaiseEvent NodeDoubleClicked(Me, etvea)
	End Sub
#End Region

End Class

Public Class EnhancedTreeViewException
	Inherits Exception
	Public Sub New(ByVal in_msg As String, Optional ByVal in_inner As Exception = Nothing)
		MyBase.New(in_msg, in_inner)
	End Sub
End Class

' Simple EventArgs class to expose the TreeView node
Public Class EnhancedTreeViewEventArgs
	Inherits TreeViewEventArgs
	Private m_node As TreeNode

	Public Sub New(ByVal in_node As TreeNode)
		MyBase.New(in_node)
		m_node = in_node
	End Sub
End Class
