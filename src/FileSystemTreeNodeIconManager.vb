Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Provides methods to dynamically populate an EnhancedTreeView with icons of leaf nodes.
''' </summary>
Public Class FileSystemTreeNodeIconManager
  ''' <summary>
  ''' The control that will be populated with icons.
  ''' </summary>
  Protected m_TreeControl As EnhancedTreeView

  ''' <summary>
  ''' The TreeNodeCollection most recently handed to StartUpdatingIcons.
  ''' </summary>
  Private m_Nodes As System.Windows.Forms.TreeNodeCollection

  ''' <summary>
  ''' The maximum number of threads running in parallel that will be examining nodes
  ''' for icon availability.
  ''' </summary>
  Private Const MAX_ICON_THREADS = 5

  ''' <summary>
  ''' The array of threads running in parallel that will be examining nodes for
  ''' icon availability and extracting the icon images.
  ''' </summary>
  Private m_iconThread(MAX_ICON_THREADS) As Thread

  ''' <summary>
  ''' The corresponding indicator (1 per Thread above) that a particular thread should stop 
  ''' populating the TreeView with icons immediately.
  ''' </summary>
  Private m_abortThread(MAX_ICON_THREADS) As Boolean

  ''' <summary>
  ''' The override that will cause all threads to be aborted.
  ''' </summary>
  Private m_abortAllThreads As Boolean

  ''' <summary>
  ''' The next thread to allocate after reaching the maximum live thread count.
  ''' </summary>
  Private m_nextThreadIndex As Integer

  ''' <summary>
  ''' A cache of icons that have already been extracted from executables.
  ''' </summary>
  ''' <remarks>
  ''' If two items of the same "executable type" (extension), such as
  ''' Microsoft Word files, are encountered (the .doc or .docx extension), the first
  ''' one's small icon will be extracted and placed in the cache with its index
  ''' after being added to the treeView image list.  When the second instance of the
  ''' same type of executable is encountered, the icon will be fetched from the
  ''' cache and used directly.  This avoids all unnecessary icon extraction.
  ''' </remarks>
  Protected m_iconCache As Hashtable

  ''' <summary>
  ''' A structure used to hold a node and its icons.
  ''' </summary>
  Protected Structure ItemAndIcons
    ''' <summary>The Node containing the icons.</summary>
    Public Item As FileSystemTreeNode
    ''' <summary>The Large Icon.</summary>
    Public LargeIcon As Icon
    ''' <summary>The Small Icon.</summary>
    Public SmallIcon As Icon
    ''' <summary>The Selected Icon.</summary>
    Public SelectedIcon As Icon
    ''' <summary>The Pre-Cached Index that will be populated for a matching extension.</summary>
    ''' <remarks>
    ''' If set to value other than -1, this value will be the index of the newly-added icon
    ''' image records in the ImageList that extracted from the Small Icon.
    ''' </remarks>
    Public PreCachedIndex As Integer
  End Structure

  ''' <summary>
  ''' A list of base image indices for use in this control.
  ''' </summary>
  Enum BaseImageIndexes
    ''' <summary>
    ''' These values are positions in the tree's image list. They must match the order in which
    ''' populateIconListWithDefaultIcons adds images, because extractIconsForItem compares node
    ''' ImageIndex values against them.
    ''' </summary>
    None = 0
    Directory = 1
    Directory_Open = 2
    Dll = 3
    Exe = 4
    Document = 5
    Unknown = 6
  End Enum

  ''' <summary>
  ''' Creates a new FileSystemTreeNodeIconManager
  ''' </summary>
  ''' <param name="in_treecontrol">The EnhancedTreeView that will be managed by this IconManager.</param>
  Public Sub New(ByVal in_treecontrol As EnhancedTreeView)
    Me.m_TreeControl = in_treecontrol
    For i As Integer = 0 To MAX_ICON_THREADS - 1
      Me.m_iconThread(i) = Nothing
      Me.m_abortThread(i) = False
    Next
    Me.m_abortAllThreads = False

    Me.m_nextThreadIndex = 0
    Me.resetIconList()
  End Sub

  ''' <summary>
  ''' Resets the IconManager by clearing the image list and properties.
  ''' </summary>
  ''' <remarks>A new list is created, the basic icons are added, and the icon cache is cleared.</remarks>
  Public Sub Reset()
    Me.resetIconList()
  End Sub

  ''' <summary>
  ''' Initiates a cross-thread icon update process for a collection of nodes.
  ''' </summary>
  ''' <param name="in_Nodes">The tree nodes whose icons are to be extracted.</param>
  Public Sub StartUpdatingIcons(ByVal in_Nodes As System.Windows.Forms.TreeNodeCollection)
    Dim t As Thread

    ' Wraps the round-robin slot index back to zero after the last of the MAX_ICON_THREADS slots.
    If Me.m_nextThreadIndex = MAX_ICON_THREADS Then
      Me.m_nextThreadIndex = 0
    End If

    ' Each worker is handed the collection of its own call, so a later call cannot swap it.
    Me.m_Nodes = in_Nodes
    t = Me.m_iconThread(Me.m_nextThreadIndex)

    ' A new worker starts only when the current slot is empty or its thread has finished.
    ' Otherwise this call starts nothing.
    If t Is Nothing OrElse Not t.IsAlive Then
      t = New Thread(New ThreadStart(Sub() Me.populateIconsThread(in_Nodes)))
      Me.m_iconThread(Me.m_nextThreadIndex) = t
      Me.m_nextThreadIndex += 1
      t.Start()
    End If
  End Sub

  ''' <summary>
  ''' Aborts all threads trying to populate the tree view with icons, prematurely terminating
  ''' their scanning.
  ''' </summary>
  Public Sub AbortUpdatingIcons()
    Dim i As Integer

    ' Workers check this shared flag before each node. It is cleared once they are stopped, so
    ' workers started afterwards run.
    Me.m_abortAllThreads = True
    For i = 0 To MAX_ICON_THREADS - 1
      If Me.m_iconThread(i) IsNot Nothing Then
        If Me.m_iconThread(i).IsAlive Then
          Me.m_abortThread(i) = True
          ' Each live thread gets up to 2000 ms to finish on its own before it is aborted.
          Me.m_iconThread(i).Join(2000)
          If Me.m_iconThread(i) IsNot Nothing AndAlso Me.m_iconThread(i).IsAlive Then
            Me.m_iconThread(i).Abort()
          End If
        End If
      End If
    Next
    Me.m_abortAllThreads = False
  End Sub

  ''' <summary>
  ''' Resets the IconManager by clearing the image list and properties.
  ''' </summary>
  ''' <remarks>A new list is created, the basic icons are added, and the icon cache is cleared.</remarks>
  Private Sub resetIconList()
    Dim imgList As New ImageList()
    imgList.ColorDepth = ColorDepth.Depth32Bit
    ' 16x16 matches the small icons, which are the ones added by index.
    imgList.ImageSize = New Size(16, 16)
    imgList.TransparentColor = Me.m_TreeControl.BackColor
    ' Assigning a new ImageList makes later indices refer to the rebuilt list. The cache is
    ' replaced below so cached indices never point into the old one.
    Me.m_TreeControl.ImageList = imgList

    Me.populateIconListWithDefaultIcons()

    ' A HashTable will self resize as needed.
    Me.m_iconCache = New Hashtable(100)
  End Sub

  ''' <summary>
  ''' Adds a basic set of icons to the treeview image list.
  ''' </summary>
  Private Sub populateIconListWithDefaultIcons()
    ' The add order below fixes each BaseImageIndexes value: 0 blank, 1 closed folder, 2 open
    ' folder, 3 DLL, 4 EXE, 5 document, 6 unknown. Adding, removing or reordering an image here
    ' shifts every later index.
    Me.m_TreeControl.ImageList.Images.Clear()
    Dim largeIcon As Icon
    Dim smallIcon As Icon
    Dim selectedIcon As Icon
    Dim path As String

    ' Assign the Root Image Index.
    If Me.m_TreeControl IsNot Nothing Then
      Dim myResources As New Resources.ResourceManager(GetType(EnhancedTreeView))
      Dim bmp As Bitmap = CType(myResources.GetObject("Blank.Image"), Bitmap)
      Me.m_TreeControl.ImageList.Images.Add(bmp)
    End If

    ' Folder:  Closed
    path = Environment.ExpandEnvironmentVariables("%PROGRAMFILES%")
    extractIconsFromFile(path, largeIcon, smallIcon, selectedIcon)
    ' A folder path supplies both variants: the small icon becomes Directory and the open icon
    ' becomes Directory_Open.
    Me.m_TreeControl.ImageList.Images.Add(smallIcon.ToBitmap)    ' BaseImageIndexes.Directory
    Me.m_TreeControl.ImageList.Images.Add(selectedIcon.ToBitmap) ' BaseImageIndexes.Directory_Open

    ' DLL File.
    path = Environment.ExpandEnvironmentVariables("%WINDIR%\system32\shell32.dll")
    extractIconsFromFile(path, largeIcon, smallIcon, selectedIcon)
    Me.m_TreeControl.ImageList.Images.Add(smallIcon.ToBitmap)    ' BaseImageIndexes.Dll

    ' EXE File.
    path = Environment.ExpandEnvironmentVariables("%WINDIR%\system32\xcopy.exe")
    extractIconsFromFile(path, largeIcon, smallIcon, selectedIcon)
    Me.m_TreeControl.ImageList.Images.Add(smallIcon.ToBitmap)    ' BaseImageIndexes.Exe

    ' Documents.
    If Me.m_TreeControl IsNot Nothing Then
      Dim myResources As New Resources.ResourceManager(GetType(EnhancedTreeView))
      Dim bmp As Bitmap = CType(myResources.GetObject("Document.Image"), Bitmap)
      Me.m_TreeControl.ImageList.Images.Add(bmp)
    End If

    ' All other files.
    path = Environment.ExpandEnvironmentVariables("%WINDIR%\system32\vga.drv")
    extractIconsFromFile(path, largeIcon, smallIcon, selectedIcon)
    Me.m_TreeControl.ImageList.Images.Add(smallIcon.ToBitmap)    ' BaseImageIndexes.Unknown
  End Sub

  ''' <summary>
  ''' Extracts large, small, and selected Icon variants from an executable file.
  ''' </summary>
  ''' <param name="in_path">The path of the executable from which to extract Icons.</param>
  ''' <param name="out_largeIcon">The 32x32 icon that is extracted</param>
  ''' <param name="out_smallIcon">The 16x16 icon that is extracted</param>
  ''' <param name="out_selectedIcon">The Selected icon that is extracted</param>
  ''' <remarks>
  ''' If the ImageList is assigned a ColorDepth of 24, then the GDI handlers will fail when
  ''' this routine calls to DestroyIcon.  Instead, it is recommended to set the ImageList's
  ''' ColorDepth to 32bits.  This will enable this routine to return icons derived from an
  ''' executable file.
  ''' </remarks>
  Public Shared Sub extractIconsFromFile( _
        ByVal in_path As String, _
        ByRef out_largeIcon As Icon, _
        ByRef out_smallIcon As Icon, _
        ByRef out_selectedIcon As Icon)

    Const SIZE_SHFILEINFO As Integer = 692
    Const SHGFI_ICON As Integer = &H100
    Const SHGFI_LARGEICON As Integer = &H0
    Const SHGFI_SMALLICON As Integer = &H1
    Const SHGFI_OPENICON As Integer = &H2
    Dim buffer As IntPtr = IntPtr.Zero
    Dim retVal As Integer
    Dim largeIconHandle As IntPtr = IntPtr.Zero
    Dim smallIconHandle As IntPtr = IntPtr.Zero
    Dim selectedIconHandle As IntPtr = IntPtr.Zero

    Try
      ' One buffer is reused for all three queries. Each call overwrites the handle that the
      ' previous call left in it.
      buffer = Marshal.AllocCoTaskMem(SIZE_SHFILEINFO)

      ' Get Large Icon
      retVal = Win32Helper.SHGetFileInfoW(in_path, 0, buffer, SIZE_SHFILEINFO, SHGFI_ICON Or SHGFI_LARGEICON)
      ' On failure the outputs are left untouched, so callers must set them to Nothing beforehand
      ' to detect a failure.
      If retVal = 0 Then
        Exit Sub
      End If
      ' The icon handle is the first field of the structure written to the buffer, so it is read
      ' at offset 0.
      largeIconHandle = Marshal.ReadIntPtr(buffer, 0)

      ' Get Small Icon. On a failure below, Finally destroys the handles already taken.
      retVal = Win32Helper.SHGetFileInfoW(in_path, 0, buffer, SIZE_SHFILEINFO, SHGFI_ICON Or SHGFI_SMALLICON)
      If retVal = 0 Then
        Exit Sub
      End If
      smallIconHandle = Marshal.ReadIntPtr(buffer, 0)

      ' Get Selected Icon
      retVal = Win32Helper.SHGetFileInfoW(in_path, 0, buffer, SIZE_SHFILEINFO, SHGFI_ICON Or SHGFI_SMALLICON Or SHGFI_OPENICON)
      If retVal = 0 Then
        Exit Sub
      End If
      selectedIconHandle = Marshal.ReadIntPtr(buffer, 0)

      ' Icons from FromHandle do not own their handles. The clones are what get returned, because
      ' the handles are destroyed in Finally.
      out_largeIcon = DirectCast(Icon.FromHandle(largeIconHandle).Clone, Icon)
      out_smallIcon = DirectCast(Icon.FromHandle(smallIconHandle).Clone, Icon)
      out_selectedIcon = DirectCast(Icon.FromHandle(selectedIconHandle).Clone, Icon)

    Finally
      If Not buffer.Equals(IntPtr.Zero) Then
        Marshal.FreeCoTaskMem(buffer)
      End If

      If Not largeIconHandle.Equals(IntPtr.Zero) Then
        Win32Helper.DestroyIcon(largeIconHandle)
      End If

      If Not smallIconHandle.Equals(IntPtr.Zero) Then
        Win32Helper.DestroyIcon(smallIconHandle)
      End If

      If Not selectedIconHandle.Equals(IntPtr.Zero) Then
        Win32Helper.DestroyIcon(selectedIconHandle)
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Determines the best guess index for a particular type of file icon.
  ''' </summary>
  ''' <param name="in_ext">The extension of the file used to determine the best index.</param>
  ''' <returns>The best guess index for the particular extension type.</returns>
  ''' <remarks>Since only limited file type icons are used in the DirectoryTreeView, .exe files
  ''' are the only types that need to be checked precisely, as all other files will get default icons.</remarks>
  Protected Friend Shared Function getBestGuessImageIndex(ByVal in_ext As String) As BaseImageIndexes
    ' The comparison ignores case. Document is never returned here.
    Dim ext As String = in_ext.ToLower

    If ext = ".dll" Then
      Return BaseImageIndexes.Dll
    ElseIf ext = ".exe" Then
      Return BaseImageIndexes.Exe
    Else
      Return BaseImageIndexes.Unknown
    End If

  End Function

  ''' <summary>The populate icons delegate.</summary>
  ''' <remarks>Each time a group of icons is found that should be added to a node, 
  ''' this delegate is called and the node's icons are populated.  This delegate 
  ''' is a delegate to the crossThreadAddIcons method.</remarks>
  Private Delegate Sub CrossThreadIconPopulator(ByVal in_iaia() As ItemAndIcons, ByVal count As Integer)

  ''' <summary>
  ''' Begins populating a TreeView with Icons.
  ''' </summary>
  ''' <remarks>This scans nodes in the TreeView that should have icons (.exe or unknown files)
  ''' and calls a private method to actually extract the icons.</remarks>
  ''' <param name="in_Nodes">The tree nodes whose icons are to be extracted.</param>
  Protected Friend Sub populateIconsThread(ByVal in_Nodes As System.Windows.Forms.TreeNodeCollection)
    Dim i As Integer
    ' Results are handed to the UI thread in batches of 15 to limit Invoke round trips. The array
    ' holds indices 0 to 14.
    Dim iaia(14) As ItemAndIcons
    Dim iai As ItemAndIcons
    Dim node As FileSystemTreeNode
    For Each node In in_Nodes
      If Me.m_abortAllThreads Then Exit For
      iai.Item = node
      iai.PreCachedIndex = -1
      iai.LargeIcon = Nothing
      iai.SmallIcon = Nothing
      iai.SelectedIcon = Nothing
      extractIconsForItem(iai)
      ' Only nodes with an extracted small icon or a cached index are queued. All others keep
      ' their base image.
      If iai.SmallIcon IsNot Nothing OrElse iai.PreCachedIndex <> -1 Then
        iaia(i) = iai ' Save the array element off.
        i += 1        ' Increment the array index.
        If i = 15 Then
          ' Populate the ImageList with the images of the Item's children.
          Me.m_TreeControl.Invoke(New CrossThreadIconPopulator(AddressOf crossThreadAddIcons), New Object() {iaia, i - 1})
          i = 0

          ' Re-dimension the array.
          ReDim iaia(14)
        End If
      End If
    Next
    ' If any icons have still not been added, add them.
    If i <> 0 Then
      ' Flushes the partial final batch. Here i - 1 is again the last filled index.
      Me.m_TreeControl.Invoke(New CrossThreadIconPopulator(AddressOf crossThreadAddIcons), New Object() {iaia, i - 1})
    End If
  End Sub

  ''' <summary>
  ''' Extracts icons for a single node.
  ''' </summary>
  ''' <param name="in_iai">the Node and the icons that are to be extracted for it.</param>
  Private Sub extractIconsForItem(ByRef in_iai As ItemAndIcons)
    ' Only nodes still showing the base Exe, Document or Unknown image are processed. Directories,
    ' DLLs and nodes already given an extracted icon are skipped.
    If in_iai.Item.ImageIndex = BaseImageIndexes.Exe Then
      ' Get the executable imageIndex for the image.
      extractIconsForExeItem(in_iai)
    ElseIf in_iai.Item.ImageIndex = BaseImageIndexes.Document _
    OrElse in_iai.Item.ImageIndex = BaseImageIndexes.Unknown Then
      ' Get another kind of icon.
      extractIconsForUnknownItem(in_iai)
    End If
  End Sub

  ''' <summary>
  ''' Extracts small and large icons from an .exe executable.
  ''' </summary>
  ''' <param name="in_iai">The item for which the icons are to be extracted.</param>
  Private Sub extractIconsForExeItem(ByRef in_iai As ItemAndIcons)
    Dim largeIconHandle As IntPtr = IntPtr.Zero
    Dim smallIconHandle As IntPtr = IntPtr.Zero
    Dim iconCount As Integer

    Try
      ' Requests only the first icon in the file: start index 0, count 1.
      iconCount = Win32Helper.ExtractIconEx(in_iai.Item.FullPath, 0, largeIconHandle, smallIconHandle, 1)
      If iconCount <= 0 OrElse largeIconHandle.Equals(IntPtr.Zero) Then
        Exit Sub
      End If

      in_iai.LargeIcon = DirectCast(Icon.FromHandle(largeIconHandle).Clone, Icon)
      If Not smallIconHandle.Equals(IntPtr.Zero) Then
        in_iai.SmallIcon = DirectCast(Icon.FromHandle(smallIconHandle).Clone, Icon)
      Else
        ' When the file has no small icon, a copy of the large one serves as the small image.
        in_iai.SmallIcon = DirectCast(Icon.FromHandle(largeIconHandle).Clone, Icon)
      End If

    Catch ex As Exception

      ' Do nothing if we get an exception.  Just don't add the icon.

    Finally
      If Not largeIconHandle.Equals(IntPtr.Zero) Then
        Win32Helper.DestroyIcon(largeIconHandle)
      End If
      If Not smallIconHandle.Equals(IntPtr.Zero) Then
        Win32Helper.DestroyIcon(smallIconHandle)
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Extracts icons from a file of unknown type.
  ''' </summary>
  ''' <param name="in_iai">The item for which the icons are to be extracted.</param>
  Private Sub extractIconsForUnknownItem(ByRef in_iai As ItemAndIcons)
    Dim ext As String = Path.GetExtension(in_iai.Item.FullPath)
    Dim oIndex As Object = m_iconCache.Item(ext)

    ' A cache hit skips extraction entirely. The index is applied later on the UI thread.
    If oIndex IsNot Nothing Then
      in_iai.PreCachedIndex = CType(oIndex, Integer)
      Return
    End If

    Try
      extractIconsFromFile(in_iai.Item.FullPath, in_iai.LargeIcon, in_iai.SmallIcon, in_iai.SelectedIcon)
      If in_iai.LargeIcon IsNot Nothing Then
        ' When extraction yields only a large icon, copies of it fill the missing variants.
        If in_iai.SmallIcon Is Nothing Then
          in_iai.SmallIcon = DirectCast(in_iai.LargeIcon.Clone, Icon)
        End If
        If in_iai.SelectedIcon Is Nothing Then
          in_iai.SelectedIcon = DirectCast(in_iai.LargeIcon.Clone, Icon)
        End If
      End If
    Catch ex As Exception
      ' We'll just ignore the icon.

    End Try

  End Sub

  ''' <summary>
  ''' Used to change values in a TreeView on a control in a foreign Thread.
  ''' </summary>
  ''' <param name="in_iaia">The Array of ItemAndIcons that is to be populated into a tree.</param>
  ''' <param name="in_count">The index of the last valid and used record in the array.</param>
  ''' <remarks>
  ''' Repeated icon additions may cause a minor flicker especially if the icon added is 
  ''' larger than the previous one.
  ''' </remarks>
  Private Sub crossThreadAddIcons(ByVal in_iaia() As ItemAndIcons, ByVal in_count As Integer)
    Dim i As Integer
    Dim ext As String
    Dim imageIndex As Integer

    ' in_count is the last valid index, so the loop includes it.
    For i = 0 To in_count
      If in_iaia(i).PreCachedIndex <> -1 Then
        in_iaia(i).Item.ImageIndex = in_iaia(i).PreCachedIndex
        in_iaia(i).Item.SelectedImageIndex = in_iaia(i).PreCachedIndex
      Else
        ext = Path.GetExtension(in_iaia(i).Item.Text).ToLower
        ' Check to see if we added the required icon while waiting to lock the thread.
        If m_iconCache.Contains(ext) Then
          in_iaia(i).Item.ImageIndex = CType(m_iconCache.Item(ext), Integer)
          in_iaia(i).Item.SelectedImageIndex = in_iaia(i).Item.ImageIndex
        Else
          ' Add appends to the list, so the current count is the index the new image receives.
          imageIndex = m_TreeControl.ImageList.Images.Count
          m_TreeControl.ImageList.Images.Add(MiscFunctions.IconToBitmap(Me.m_TreeControl.BackColor, in_iaia(i).SmallIcon))
          in_iaia(i).Item.ImageIndex = imageIndex
          ' The small icon is appended first and the selected icon right after it. For example,
          ' with Count = 9 the small icon gets 9 and the selected icon gets 10.
          If in_iaia(i).SelectedIcon IsNot Nothing Then
            imageIndex += 1
            m_TreeControl.ImageList.Images.Add(MiscFunctions.IconToBitmap(Me.m_TreeControl.BackColor, in_iaia(i).SelectedIcon))
          End If
          ' Without a selected icon, SelectedImageIndex equals the small icon's index.
          in_iaia(i).Item.SelectedImageIndex = imageIndex
          ' Executables are never cached by extension, because each one carries its own icon.
          If Not ext.Equals(".exe") Then
            m_iconCache.Add(ext, in_iaia(i).Item.ImageIndex)
          End If
        End If
      End If
      ' The image list holds bitmaps drawn from the icons, so the icons are released here.
      If in_iaia(i).LargeIcon IsNot Nothing Then in_iaia(i).LargeIcon.Dispose()
      If in_iaia(i).SmallIcon IsNot Nothing Then in_iaia(i).SmallIcon.Dispose()
      If in_iaia(i).SelectedIcon IsNot Nothing Then in_iaia(i).SelectedIcon.Dispose()
    Next
  End Sub

End Class
