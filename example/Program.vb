''' <summary>
''' Shows the folder named on the command line in an EnhancedTreeView, and writes the path of
''' each clicked and double-clicked node to standard output.
''' </summary>
Module Program
  Sub Main(ByVal args() As String)
    Dim tree As New EnhancedTreeView()
    tree.Dock = DockStyle.Fill
    tree.PathSeparator = IO.Path.DirectorySeparatorChar
    tree.Nodes.Add(New FileSystemTreeNode(args(0)))
    AddHandler tree.NodeClicked, Sub(sender, e) Console.WriteLine("NodeClicked: " & e.Node.FullPath)
    AddHandler tree.NodeDoubleClicked, Sub(sender, e) Console.WriteLine("NodeDoubleClicked: " & e.Node.FullPath)

    Dim form As New Form()
    form.Text = "VbPowerPack example: " & args(0)
    form.Controls.Add(tree)
    Application.Run(form)
  End Sub
End Module
