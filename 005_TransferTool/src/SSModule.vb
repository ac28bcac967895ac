Imports System.IO
Imports System.Runtime.CompilerServices
Imports LORVIROLibrary
Module SSModule

    ''' <summary>
    ''' Patterns are separated by "|" and each one is searched separately. "*.xls*" and "*.doc*"
    ''' also match the longer extensions such as .xlsx and .docx.
    ''' </summary>
    Public strFileExtensions As String = "*.pdf|*.xls*|*.doc*|*.csv|*.iif|*.txt"

    'this function will assign an item name to add as item in ImageList and will also
    'use the IconList to know if we already added that FileType
    Public Function AddImageToImgList(ByVal FullPath As String, ByRef iconList As ImageList, Optional ByVal SpecialImageKeyName As String = "") As String
        ' Returns the image key for FullPath. A non-empty SpecialImageKeyName always wins. An
        ' existing file with an ordinary extension is keyed by its lowercase extension, so every
        ' ".pdf" shares one image. Folders, drives, .exe, .lnk, .url and extensionless files keep
        ' their full path as key, so each gets its own icon.
        Dim strImageKeyName As String
        Dim NormalFile As Boolean = False

        'the SpecialImageKeyName to add a specific folder image key so we can cal
        '  this function easily from our code for adding the basic images in
        '  my example project
        strImageKeyName = If(SpecialImageKeyName = "", FullPath, SpecialImageKeyName)

        If SpecialImageKeyName = "" Then
            If strImageKeyName = FullPath AndAlso IO.File.Exists(FullPath) Then
                Dim sFileType = Path.GetExtension(FullPath).ToLower()
                If sFileType <> "" AndAlso sFileType <> ".exe" AndAlso sFileType <> ".lnk" AndAlso sFileType <> ".url" Then
                    strImageKeyName = Path.GetExtension(FullPath).ToLower
                    ' For shared keys the extension, not the path, is passed to GetIcon.
                    NormalFile = True

                End If
            End If
        End If

        'first check the icon collection to check if the item is already there
        If Not iconList.Images.Keys.Contains(strImageKeyName) Then
            'if not we associate it by keys
            iconList.Images.Add(strImageKeyName, NativeAPI.GetIcon(If(NormalFile, strImageKeyName, FullPath), IconSizes.Small))
        End If

        ' Callers assign this to ImageKey, so it must match the key stored in iconList.
        Return (strImageKeyName)

    End Function
    ''' <summary>
    ''' These values are cast straight to Environment.SpecialFolder, so each must equal the matching
    ''' member: Desktop 0, Personal 5, Favorites 6.
    ''' </summary>
    Public Enum SpecialNodeFolders
        Desktop = 0
        Favorites = 6
        MyDocuments = 5
        MyComputer = 17
    End Enum
    ''' <summary>
    ''' Folders that Environment.SpecialFolder has no member for, by the name of their folder in
    ''' the user's profile.
    ''' </summary>
    Public Class SpecialNameNodeFolders
        Public Const DOWNLOADS_UNIQUE_NAME As String = "Downloads"
    End Class
    ''' <summary>
    ''' The "Folder" key is the generic image AddChildNodes uses for subfolders. The special folders
    ''' are keyed by full path so AddChildNodes can find them via dir.FullName. This must run before
    ''' any tree is filled.
    ''' </summary>
    Public Sub AddSpecialAndStandardFolderImages(ByRef iconList As System.Windows.Forms.ImageList)

        'here we add the basic images and the icons to our Iconlist since in this sample project we have some
        'basic nodes folders, standard windows nodes we want to show, so we prepare the IconList here

        'Add standard folder image 

        'folder icon New method
        AddImageToImgList(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), iconList, "Folder")


        'Add Special standard folders images if different
        Dim lst As New List(Of Environment.SpecialFolder)
        lst.Add(Environment.SpecialFolder.Desktop)
        lst.Add(Environment.SpecialFolder.Personal)
        lst.Add(Environment.SpecialFolder.Favorites)
        lst.Add(Environment.SpecialFolder.Recent)
        lst.Add(Environment.SpecialFolder.MyMusic)
        lst.Add(Environment.SpecialFolder.MyVideos)
        lst.Add(Environment.SpecialFolder.Fonts)
        lst.Add(Environment.SpecialFolder.History)
        lst.Add(Environment.SpecialFolder.MyPictures)
        lst.Add(Environment.SpecialFolder.UserProfile)

        For Each fold In lst
            AddImageToImgList(Environment.GetFolderPath(fold), iconList)
        Next

    End Sub
    Public Sub AddSpecialFolderRootNode(ByVal tv As System.Windows.Forms.TreeView, ByVal SpecialFolder As SpecialNodeFolders, ByRef iconList As System.Windows.Forms.ImageList)
        'here I just added the Special Windows standard folders
        '  that are the first links on the main window of any explorer window

        Try
            ' Relies on SpecialNodeFolders values matching Environment.SpecialFolder.
            Dim dirInfo As System.Environment.SpecialFolder = CType(SpecialFolder, System.Environment.SpecialFolder)
            Dim Folder = Environment.GetFolderPath(dirInfo)
            ' The last path segment is both node text and image key. Two folders with the same
            ' segment share a key, and the first icon added is kept.
            Dim FileNamePart = IO.Path.GetFileName(Folder)

            AddImageToImgList(Folder, iconList, FileNamePart)

            Dim tnd = New TreeNode(FileNamePart)
            tnd.Tag = Folder
            tnd.ImageKey = FileNamePart
            tnd.SelectedImageKey = FileNamePart
            ' The placeholder child makes the expand box show before the folder is read. Root
            ' placeholders read "Empty", while AddChildNodes uses "*Empty*".
            tnd.Nodes.Add("Empty")
            tv.Nodes.Add(tnd)
        Catch ex As Exception
        End Try



    End Sub
    Public Sub AddSpecialFolderRootNode(ByVal tv As System.Windows.Forms.TreeView, ByVal SpecialFolderName As String, ByRef iconList As System.Windows.Forms.ImageList)
        AddRegularFolderRootNode(tv, Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\" & SpecialFolderName, iconList)
    End Sub
    Public Sub AddRegularFolderRootNode(ByVal tv As System.Windows.Forms.TreeView, ByVal FolderPath As String, ByRef iconList As System.Windows.Forms.ImageList)
        'after creating this for adding the Quick access main sub folders to the treeview
        'I then added this that is more like the file system treeview a user must be 
        'familiar with but you can add any folder or subfolder that you want to quickly
        'access for example favorite webpages used in your company or alternative
        'folders the user always needs to go access but as example for quick access here
        'not the main classical desktop treeview and easy nodes maneuvering nor treeview
        'used for seaching and selecting from in standard file dialogs

        Try
            Dim Folder = IO.Path.GetFileName(FolderPath)

            AddImageToImgList(FolderPath, iconList, Folder)

            Dim tnd = New TreeNode(Folder)
            tnd.Tag = FolderPath
            tnd.ImageKey = Folder
            tnd.SelectedImageKey = Folder
            tnd.Nodes.Add("Empty")
            tv.Nodes.Add(tnd)
        Catch ex As Exception
        End Try



    End Sub
    Public Sub AddDriveRootNodes(ByVal tv As System.Windows.Forms.TreeView, ByRef iconList As System.Windows.Forms.ImageList)
        'first handle drive root nodes
        For Each drInfo In DriveInfo.GetDrives
            ' A drive name such as "C:\" is not a file, so the full name is the key and each drive
            ' keeps its own icon.
            AddImageToImgList(drInfo.Name, iconList)

            Dim tnp = New TreeNode(drInfo.Name)
            tnp.Tag = drInfo.Name
            tnp.ImageKey = drInfo.Name ' for icon selection purposes since the treeview works with a treenode array list 
            tnp.SelectedImageKey = drInfo.Name 'same for selection...
            tnp.Nodes.Add("Empty")
            tv.Nodes.Add(tnp)

        Next

    End Sub
    ' ----------------------------------------------------------------------
    ' This subroutine adds child nodes to tn containing one node
    ' for each directory in path.
    '
    Public Sub AddChildNodes(ByVal tn As TreeNode, ByVal DirPath As String, ByRef iconList As System.Windows.Forms.ImageList)
        ' Failures from reading the folder surface inside the Try and are shown in a message box.
        Try
            Dim di As DirectoryInfo = New DirectoryInfo(DirPath)
            ' ============ handle sub folders first ============
            ' Add child directory nodes.
            Dim dir As DirectoryInfo
            For Each dir In di.GetDirectories()
                ' Only hidden folders are skipped. System folders that are not hidden still
                ' appear.
                If Not (dir.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden Then
                    Dim tnc = New TreeNode(dir.Name)
                    tnc.Tag = dir.FullName ' for reference

                    ' A subfolder gets its own icon only if its full path was registered earlier,
                    ' such as a special folder. Otherwise it uses the generic "Folder" key.
                    If iconList.Images.Keys.Contains(dir.FullName) Then
                        ' 2015-01-07 : here we will also check for folder icon to show in the treeview
                        ' 2015-04-27 : I added me here specifying the imagekeys to associate and show since
                        'if clicking on a node and having a standard folder icon and a special sub folder with special icon
                        ' I realized clicking on a child the previous special icon folder was kept shown
                        'after expanding the treenode, the icon was showing again ... it's now corrected but
                        'secondly when collapsing and expanding the folder again, since no imagekey was provided
                        'it would take the selected image key that was set to an special icon folder ...
                        'corrected as well and the child special icon was not shown anymore when making
                        'treenode collapes and expand again
                        tnc.ImageKey = dir.FullName
                        tnc.SelectedImageKey = dir.FullName
                    Else
                        tnc.ImageKey = "Folder"
                        tnc.SelectedImageKey = "Folder"
                    End If

                    ' Add an empty child to enable the expand box.
                    tnc.Nodes.Add("*Empty*")

                    ' Add the node.
                    tn.Nodes.Add(tnc)
                End If
            Next dir

            ' ============ then handle files ============
            Dim extList = strFileExtensions.Split("|")

            For Each searchPatten In extList
                Dim fil As FileInfo

                ' An exception here stops the remaining patterns for this folder, and the
                ' subfolder nodes already added stay. Files appear grouped by pattern order, not
                ' sorted by name.
                For Each fil In di.GetFiles(searchPatten)
                    If Not (fil.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden Then
                        'we now add the Icon method code here to display specific
                        'file types icons in the treeview control
                        Dim ImageKey = AddImageToImgList(fil.FullName, iconList)

                        'adding treenodes with fileext icons method
                        Dim tnc = New TreeNode(fil.Name)
                        tnc.Tag = fil.FullName
                        tnc.ImageKey = ImageKey ' since it's a treeview of treenodes in an array list for icon selection purposes also / selected icon also to the same image associated by the filekey
                        tnc.SelectedImageKey = ImageKey 'same for seleected
                        ' 2015-04-27 and it shows the new icon in the treeview now rather than the generic images I had before for the first version of the article
                        tn.Nodes.Add(tnc)

                    End If
                Next fil
            Next searchPatten
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error...", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Collects matches for each "|" pattern and sorts them with the default string comparer. A
    ''' path matching two patterns appears twice.
    ''' </summary>
    Private Function GetFiles(
            ByVal path As String,
            ByVal searchPattern As String,
            ByVal searchOption As SearchOption) _
            As String()

        Dim searchPatterns() As String = searchPattern.Split("|"c)
        Dim files As New List(Of String)()

        For Each sp As String In searchPatterns
            files.AddRange(Directory.GetFiles(path, sp, searchOption))
        Next sp

        files.Sort()

        Return files.ToArray()

    End Function

    ''' <summary>
    ''' A pattern whose search throws is skipped and the others are still gathered. If every pattern
    ''' throws, Nothing is returned.
    ''' </summary>
    Private Function GetFileInfos(
    ByVal dir As DirectoryInfo,
    ByVal searchPattern As String,
    ByVal searchOption As SearchOption) _
    As FileInfo()

        Dim searchPatterns() As String = searchPattern.Split("|"c)
        Dim files() As FileInfo = Nothing

        For Each sp As String In searchPatterns

            Try
                Dim moreFiles() As FileInfo
                moreFiles = dir.GetFiles(sp, searchOption)

                ' The first result is used as-is. Later empty results are skipped to avoid copying
                ' the array.
                If files Is Nothing Then
                    files = moreFiles
                Else
                    If moreFiles.Length > 0 Then
                        files = files.Concat(moreFiles).ToArray()
                    End If
                End If

            Catch ex As Exception

            End Try

        Next sp

        Return files

    End Function
    ''' <summary>
    ''' The queued item whose text is exactly itemText, case ignored, or Nothing: a prefix search
    ''' such as FindItemWithText's could return another item that begins with the same path.
    ''' </summary>
    Public Function FindSecureSendItem(ByVal lvSecureSend As System.Windows.Forms.ListView, ByVal itemText As String) As ListViewItem
        For Each item As ListViewItem In lvSecureSend.Items
            If String.Equals(item.Text, itemText, StringComparison.OrdinalIgnoreCase) Then Return item
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' A folder node queues every matching file beneath it. A file node queues one file, and a name
    ''' already in the list opens SSRename. Hidden or system items are ignored.
    ''' </summary>
    Public Sub AddTreeNodeToSecureSend(ByVal tn As System.Windows.Forms.TreeNode, ByRef lvSecureSend As System.Windows.Forms.ListView, ByRef iconList As System.Windows.Forms.ImageList)
        Try
            If Directory.Exists(tn.Tag.ToString) Then
                Dim selectedFolder As New DirectoryInfo(tn.Tag.ToString)
                If Not selectedFolder.Attributes.HasFlag(FileAttributes.System) AndAlso Not selectedFolder.Attributes.HasFlag(FileAttributes.Hidden) Then

                    Dim fils() = GetFileInfos(selectedFolder, strFileExtensions, SearchOption.AllDirectories)
                    For Each fil In If(fils, New FileInfo() {})
                        ' Folder items are keyed by full path, but single files are keyed by
                        ' display name. A file queued on its own is therefore not seen as a
                        ' duplicate when its folder is added.
                        If Not lvSecureSend.Items.ContainsKey(fil.FullName) Then
                            AddFolderToSecureSend(selectedFolder, fil, lvSecureSend, iconList)
                        End If
                    Next fil
                End If
            Else
                If File.Exists(tn.Tag.ToString) Then
                    Dim fil As FileInfo = New FileInfo(tn.Tag.ToString)
                    If Not fil.Attributes.HasFlag(FileAttributes.System) AndAlso Not fil.Attributes.HasFlag(FileAttributes.Hidden) Then
                        If Not lvSecureSend.Items.ContainsKey(fil.Name) Then
                            AddFileToSecureSend(fil, fil.Name, lvSecureSend, iconList)
                        Else
                            ' strAllNames is set before the dialog is shown, and strRename is read
                            ' only after ShowDialog returns. An empty strRename adds nothing.
                            Dim names As New List(Of String)
                            For Each li As ListViewItem In lvSecureSend.Items
                                names.Add(li.Text)
                            Next
                            Dim rnF = New SSRename
                            strAllNames = names.ToArray
                            rnF.Rename(fil.Name)
                            rnF.ShowDialog()
                            If strRename <> "" Then AddFileToSecureSend(fil, strRename, lvSecureSend, iconList)


                        End If
                    End If
                End If
            End If

            If lvSecureSend.Items.Count > 0 Then
                lvSecureSend.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

            End If

        Catch ex As Exception

        End Try

    End Sub
    Public Sub AddFolderToSecureSend(ByVal folder As DirectoryInfo, ByVal file As FileInfo, ByRef lvSecureSend As System.Windows.Forms.ListView, ByRef iconList As System.Windows.Forms.ImageList)
        Try
            ' The text is the folder name plus the path below it. For example, folder C:\Docs\Tax
            ' and file C:\Docs\Tax\Q1\a.pdf give "Tax\Q1\a.pdf", also where the system separator
            ' is "/", as SendFiles finds the item again by that text.
            Dim lvi As New ListViewItem((folder.Name + file.FullName.Replace(folder.FullName, "")).Replace(Path.DirectorySeparatorChar, "\"c))
            ' Subitems go in a fixed order: size, modified time, type, full path. The list view
            ' columns must follow this order.
            lvi.SubItems.Add(NativeAPI.GetFileSize(file.Length).ToString)
            lvi.SubItems.Add(file.LastWriteTime.ToString)
            lvi.SubItems.Add(NativeAPI.GetFileType(file.Extension))
            lvi.SubItems.Add(file.FullName)
            ' Name is the key that ContainsKey checks, and Tag always holds the real path.
            lvi.Name = file.FullName
            lvi.Tag = file.FullName
            lvi.ImageKey = AddImageToImgList(file.FullName, iconList)
            lvi.ToolTipText = file.FullName

            lvSecureSend.Items.Add(lvi)
        Catch ex As Exception

        End Try

    End Sub
    Public Sub AddFileToSecureSend(ByVal file As FileInfo, ByVal strName As String, ByRef lvSecureSend As System.Windows.Forms.ListView, ByRef iconList As System.Windows.Forms.ImageList)
        Try
            Dim lvi As New ListViewItem(strName) ' here we show only the file name since we want a flat file 
            ' structure and since our UI excludes any folder and the files are selected by extensions can easlily all be at the base folder level
            ' also
            lvi.SubItems.Add(NativeAPI.GetFileSize(file.Length).ToString)
            lvi.SubItems.Add(file.LastWriteTime.ToString)
            lvi.SubItems.Add(NativeAPI.GetFileType(file.Extension))
            lvi.SubItems.Add(file.FullName)
            ' Name is the display name, which may be the renamed one, so ContainsKey(fil.Name)
            ' detects clashes between single files.
            lvi.Name = strName
            lvi.Tag = file.FullName
            lvi.ImageKey = AddImageToImgList(file.FullName, iconList)
            lvi.ToolTipText = file.FullName

            lvSecureSend.Items.Add(lvi)
        Catch ex As Exception

        End Try

    End Sub
End Module
