''' <summary>
''' Represents an <see cref="EventArgs"/> that holds a <see cref="FileSystemTreeNode"/>
''' </summary>
Public Class FileSystemTreeNodeEventArgs
  Inherits EventArgs

  ''' <summary>
  ''' Creates a new FileSystemTreeNodeEventArgs
  ''' </summary>
  ''' <param name="in_node">The node that the event is being performed on</param>
  Public Sub New(ByVal in_node As FileSystemTreeNode)
    ' The node is kept exactly as passed; Nothing is not rejected, so handlers reading Node may
    ' get Nothing.
    m_node = in_node
  End Sub

  ''' <summary>Holds the node that the event is being performed on</summary>
  Private m_node As FileSystemTreeNode

  ''' <summary>Gets the Node that the Event is being performed on</summary>
  Public Overridable ReadOnly Property Node() As FileSystemTreeNode
    Get
      Return m_node
    End Get
  End Property


End Class
