' Shows a PDM document and its sub-documents as a tree. Each node displays the file name, a
' trailing asterisk when the document is dirty, a file-type icon, a status image and a context
' menu whose commands go to that document's callbacks. RefreshTree keeps the existing root node
' and matches its children to the sub-documents by position through recursive TraversePdmDocument
' calls. It then builds every node's menu and expands the tree. A node is redrawn when its
' document raises DocumentChanged. Opening a menu only updates its items' enabled flags. Errors go
' to CentralErrorHandler, and execution resumes at the following statement.
Imports Jalranix
Imports log4net
Imports Jalranix.PDM.TypeLibrary
Imports Jalranix.Logging
Imports System.Windows


''' <summary>
''' Tree node bound to one PDM document. It holds the connection used for icon lookup, an optional
''' callbacks object that supplies dirty state and menu enabled flags, and its depth in the tree.
''' </summary>
Friend Class TreeNode_Document
    Inherits System.Windows.Forms.TreeNode
    ''' <summary>
    ''' Declared WithEvents so MyDocument_DocumentChanged runs whenever this document raises
    ''' DocumentChanged.
    ''' </summary>
    Private WithEvents MyDocument As IDocument
    Private MyPdmConnection As IConnection
    ''' <summary>
    ''' May be Nothing; in that case the node is never shown dirty, every menu item stays disabled
    ''' and a document without a file type gets the unknown-type icon.
    ''' </summary>
    Private MyCallbacks As SwDocumentCallbacks
    Private MyDocumentContextMenuStrip As ContextMenuStrip

#Region "Methods"
    ''' <summary>
    ''' Loads the menu item bitmaps from embedded resources in AddContextMenuStripItems; it is
    ''' created in the constructor, so it exists before BuildContextMenus runs.
    ''' </summary>
    Private Bmp As BitmapHandler
    ''' <summary>
    ''' 0 for the root node; only a node at level 0 gets the separator and Refresh Browser item in
    ''' its menu.
    ''' </summary>
    Private MyNodeLevel As Integer
    ''' <summary>
    ''' One logger per class, named after the declaring type found by reflection; each routine
    ''' brackets its work with Start and End.
    ''' </summary>
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>The document this node shows.</summary>
    Friend ReadOnly Property Document() As IDocument
        Get
            Return MyDocument
        End Get
    End Property

    ''' <summary>
    ''' Stores the node's inputs, registers the node with its callbacks and draws the initial text
    ''' and icons; the context menu is added later by BuildContextMenus.
    ''' </summary>
    Public Sub New(ByVal PDMDocument As IDocument, ByVal PDMConnection As IConnection, ByVal Callbacks As SwDocumentCallbacks, ByVal Level As Integer)
        Dim bIsDirty As Boolean

        On Error GoTo ErrHandler
        MyLogger.Start()

        MyDocument = PDMDocument
        MyPdmConnection = PDMConnection
        MyCallbacks = Callbacks
        MyNodeLevel = Level
        If Not IsNothing(MyCallbacks) Then
            MyCallbacks.AddTreeNode(Me)
            ' Without callbacks bIsDirty keeps its default False, so the name shows without the
            ' asterisk.
            bIsDirty = MyCallbacks.IsDocumentDirty
        End If
        Bmp = New BitmapHandler
        UpdateTreeNode(bIsDirty)
        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        ' Resume Next continues with the statement after the failing one, so the rest of the
        ' routine, including MyLogger.End, still runs.
        Resume Next
    End Sub

    ''' <summary>
    ''' Redraws tooltip, text, status image and icon from the document's current state; with
    ''' SetDirtyFlag a name such as A.prt is shown as "A.prt *".
    ''' </summary>
    Friend Sub UpdateTreeNode(Optional ByVal SetDirtyFlag As Boolean = False)
        On Error GoTo ErrHandler
        MyLogger.Start()

        ToolTipText = MyDocument.FileStatus.Description
        If SetDirtyFlag = True Then
            Text = MyDocument.FileName + " *"
        Else
            Text = MyDocument.FileName
        End If
        ' The status image indexes the connection's image list, which RefreshTree assigns as both
        ' the image list and the state image list of the tree.
        StateImageIndex = MyDocument.FileStatus.ImageIndex
        Dim nIconIndex As Integer
        ' A document without a file type takes its icon from a dot plus the extension derived from
        ' the callbacks' document type, or from ".UNKNOWN" when there are no callbacks.
        If MyDocument.FileType = "" Then
            If IsNothing(MyCallbacks) Then
                nIconIndex = MyPdmConnection.GetImageIndexByFileType(".UNKNOWN")
            Else
                nIconIndex = MyPdmConnection.GetImageIndexByFileType("." & GetExtensionByDocType(MyCallbacks.DocumentType, False))
            End If
        Else
            nIconIndex = MyPdmConnection.GetImageIndexByFileType(MyDocument.FileType)
        End If

        ' Using the same index for the selected image keeps the icon unchanged when the node is
        ' selected.
        ImageIndex = nIconIndex
        SelectedImageIndex = nIconIndex

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Gives this node a new context menu, then recurses into each direct child, so a call on the
    ''' root covers the whole tree; the children are expected to be TreeNode_Document nodes, as
    ''' TraversePdmDocument adds only those.
    ''' </summary>
    Friend Sub BuildContextMenus()
        On Error GoTo ErrHandler
        MyLogger.Start()
        AddContextMenuStrip()
        ' GetNodeCount(False) counts direct children only.
        If GetNodeCount(False) > 0 Then
            Dim Node As TreeNode_Document
            For Each Node In Nodes
                Node.BuildContextMenus()
            Next
        End If

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    Private Sub AddContextMenuStrip()
        On Error GoTo ErrHandler
        MyLogger.Start()

        ' A new strip is created on each call, replacing the one from any earlier refresh.
        MyDocumentContextMenuStrip = New ContextMenuStrip
        ' The Opening handler updates enabled flags each time the menu is shown, because the items
        ' themselves are built only here.
        AddHandler MyDocumentContextMenuStrip.Opening, AddressOf CMS_Opening
        ContextMenuStrip = MyDocumentContextMenuStrip
        AddContextMenuStripItems()

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds the items in a fixed order: Get Latest, separator, Add Files, Check In, Check Out,
    ''' Undo Check Out, separator, Show History. The root then adds a separator and Refresh Browser,
    ''' and a node with children adds a separator, Expand and Collapse.
    ''' </summary>
    Private Sub AddContextMenuStripItems()
        Dim img As System.Drawing.Bitmap = Nothing
        Dim strItemName As String = ""
        Dim strDisplayText As String = ""
        Dim bIsEnabled As Boolean
        Dim callbackMethod As EventHandler
        Dim method As EventHandler
        Dim menuItem As ToolStripMenuItem = Nothing
        Dim separator As ToolStripSeparator = Nothing
        Dim intIndex As Integer

        On Error GoTo ErrHandler
        MyLogger.Start()

        MyDocumentContextMenuStrip.Items.Clear()

        callbackMethod = New EventHandler(AddressOf CMS_Item_Callback)

        ' Indices run 0 to 9 without children and 0 to 12 with them; a leaf below the root skips 8
        ' and 9, so it gets items 0 to 7 and ends with Show History.
        Dim nMenuLastIndex As Integer
        If GetNodeCount(False) = 0 Then
            nMenuLastIndex = 10
        Else
            nMenuLastIndex = 13
        End If

        For intIndex = 0 To nMenuLastIndex - 1
            strItemName = ""
            strDisplayText = ""
            bIsEnabled = False
            img = Nothing
            ' Every item shares the single click handler, which tells items apart by name.
            method = callbackMethod
            menuItem = Nothing
            separator = Nothing

            Select Case intIndex
                Case 0
                    strItemName = SWADDIN_GUI_CMD_NAME_GETLATESTVERSION
                    strDisplayText = SWADDIN_GUI_CMD_NAME_GETLATESTVERSION
                Case 1
                    ' Separator
                Case 2
                    strItemName = SWADDIN_GUI_CMD_NAME_ADDFILES
                    strDisplayText = SWADDIN_GUI_CMD_NAME_ADDFILES
                    img = Bmp.CreateBitmapFromResource("Jalranix.PDM.CAD.SolidWorksAddIn.AddFile.bmp")
                Case 3
                    strItemName = SWADDIN_GUI_CMD_NAME_CHECKIN
                    strDisplayText = SWADDIN_GUI_CMD_NAME_CHECKIN
                    img = Bmp.CreateBitmapFromResource("Jalranix.PDM.CAD.SolidWorksAddIn.CheckIn.bmp")
                Case 4
                    strItemName = SWADDIN_GUI_CMD_NAME_CHECKOUT
                    strDisplayText = SWADDIN_GUI_CMD_NAME_CHECKOUT
                    img = Bmp.CreateBitmapFromResource("Jalranix.PDM.CAD.SolidWorksAddIn.CheckOut.bmp")
                Case 5
                    strItemName = SWADDIN_GUI_CMD_NAME_UNDOCHECKOUT
                    strDisplayText = SWADDIN_GUI_CMD_NAME_UNDOCHECKOUT
                    img = Bmp.CreateBitmapFromResource("Jalranix.PDM.CAD.SolidWorksAddIn.UndoCheckOut.bmp")
                Case 6
                    ' Separator
                Case 7
                    strItemName = SWADDIN_GUI_CMD_NAME_SHOWHISTORY
                    strDisplayText = SWADDIN_GUI_CMD_NAME_SHOWHISTORY
                Case 8
                    ' Separator   ... only for the root node
                    If MyNodeLevel > 0 Then
                        ' Continue For skips all creation below for this index, so a child node
                        ' gets no separator here.
                        Continue For
                    End If
                Case 9
                    If MyNodeLevel > 0 Then
                        Continue For
                    End If
                    strItemName = SWADDIN_GUI_CMD_NAME_REFRESHBROWSER
                    strDisplayText = SWADDIN_GUI_CMD_NAME_REFRESHBROWSER
                Case 10
                    ' Separator
                Case 11
                    strItemName = SWADDIN_GUI_CMD_NAME_EXPANDALLCHILDREN
                    strDisplayText = SWADDIN_GUI_CMD_NAME_EXPANDALLCHILDREN
                Case 12
                    strItemName = SWADDIN_GUI_CMD_NAME_COLLAPSEALLCHILDREN
                    strDisplayText = SWADDIN_GUI_CMD_NAME_COLLAPSEALLCHILDREN
            End Select

            ' bIsEnabled was reset to False at the top of the loop, so without callbacks every
            ' item, including Expand and Collapse, is disabled.
            If Not IsNothing(MyCallbacks) Then
                Select Case intIndex
                    Case 0
                        bIsEnabled = MyCallbacks.MenuItemGetLatestVersion_Enabled
                    Case 1
                        ' Sep
                    Case 2
                        bIsEnabled = MyCallbacks.MenuItemAddFiles_Enabled
                    Case 3
                        bIsEnabled = MyCallbacks.MenuItemCheckIn_Enabled
                    Case 4
                        bIsEnabled = MyCallbacks.MenuItemCheckOut_Enabled
                    Case 5
                        bIsEnabled = MyCallbacks.MenuItemUndoCheckOut_Enabled
                    Case 6
                        ' Sep
                    Case 7
                        bIsEnabled = MyCallbacks.MenuItemShowHistory_Enabled
                    Case 8
                        ' Sep
                    Case 9
                        bIsEnabled = MyCallbacks.MenuItemRefreshBrowser_Enabled
                    Case 10
                        ' Sep
                    Case 11
                        ' Expand is offered only while the node is collapsed, and Collapse only
                        ' while it is expanded.
                        bIsEnabled = Not Me.IsExpanded
                    Case 12
                        bIsEnabled = Me.IsExpanded
                End Select
            End If

            ' An index with no item name becomes a ToolStripSeparator.
            If strItemName = "" Then
                separator = New ToolStripSeparator
            Else
                ' The last argument sets the item's Name, the key that
                ' RefreshContextMenuStrip_EnabledStatus looks up and CMS_Item_Callback switches
                ' on.
                menuItem = New ToolStripMenuItem(strDisplayText, img, method, strItemName)
                If Not IsNothing(img) Then
                    menuItem.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                    menuItem.ImageAlign = ContentAlignment.MiddleLeft
                    menuItem.TextAlign = ContentAlignment.MiddleRight
                    menuItem.ImageScaling = ToolStripItemImageScaling.SizeToFit
                    ' Silver pixels in the resource bitmaps are drawn transparent.
                    menuItem.ImageTransparentColor = Color.Silver
                End If
            End If

            If Not IsNothing(menuItem) Then
                menuItem.Enabled = bIsEnabled
                MyDocumentContextMenuStrip.Items.Add(menuItem)
            ElseIf Not IsNothing(separator) Then
                MyDocumentContextMenuStrip.Items.Add(separator)
            End If

        Next intIndex

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' Updates the enabled flags of the existing items without rebuilding them; the indices here
    ''' skip separators, so they differ from those in AddContextMenuStripItems, where Show History
    ''' is 7 instead of 5.
    ''' </summary>
    Private Sub RefreshContextMenuStrip_EnabledStatus()
        Dim menuItem As ToolStripMenuItem

        Dim strItemName As String = ""
        Dim intIndex As Integer
        Dim nMenuLastIndex As Integer
        Dim bIsEnabled As Boolean

        On Error GoTo ErrHandler
        MyLogger.Start()

        ' Indices 0 to 6 cover the items any node can have, and 7 and 8 add Expand and Collapse
        ' for a node with children.
        If GetNodeCount(False) = 0 Then
            nMenuLastIndex = 7
        Else
            nMenuLastIndex = 9
        End If

        For intIndex = 0 To nMenuLastIndex - 1
            strItemName = ""
            bIsEnabled = False
            Select Case intIndex
                Case 0
                    strItemName = SWADDIN_GUI_CMD_NAME_GETLATESTVERSION
                Case 1
                    strItemName = SWADDIN_GUI_CMD_NAME_ADDFILES
                Case 2
                    strItemName = SWADDIN_GUI_CMD_NAME_CHECKIN
                Case 3
                    strItemName = SWADDIN_GUI_CMD_NAME_CHECKOUT
                Case 4
                    strItemName = SWADDIN_GUI_CMD_NAME_UNDOCHECKOUT
                Case 5
                    strItemName = SWADDIN_GUI_CMD_NAME_SHOWHISTORY
                Case 6
                    ' A child node's menu has no Refresh Browser item, so that index is skipped
                    ' rather than looked up.
                    If MyNodeLevel > 0 Then
                        Continue For
                    End If
                    strItemName = SWADDIN_GUI_CMD_NAME_REFRESHBROWSER
                Case 7
                    strItemName = SWADDIN_GUI_CMD_NAME_EXPANDALLCHILDREN
                Case 8
                    strItemName = SWADDIN_GUI_CMD_NAME_COLLAPSEALLCHILDREN
            End Select

            If Not IsNothing(MyCallbacks) Then
                Select Case intIndex
                    Case 0
                        bIsEnabled = MyCallbacks.MenuItemGetLatestVersion_Enabled
                    Case 1
                        bIsEnabled = MyCallbacks.MenuItemAddFiles_Enabled
                    Case 2
                        bIsEnabled = MyCallbacks.MenuItemCheckIn_Enabled
                    Case 3
                        bIsEnabled = MyCallbacks.MenuItemCheckOut_Enabled
                    Case 4
                        bIsEnabled = MyCallbacks.MenuItemUndoCheckOut_Enabled
                    Case 5
                        bIsEnabled = MyCallbacks.MenuItemShowHistory_Enabled
                    Case 6
                        bIsEnabled = MyCallbacks.MenuItemRefreshBrowser_Enabled
                    Case 7
                        bIsEnabled = Not Me.IsExpanded
                    Case 8
                        bIsEnabled = Me.IsExpanded
                End Select
            End If

            ' The collection lookup by key returns Nothing for an item that was never added, such
            ' as expand and collapse on a node built without children.
            ' Those items are skipped here.
            menuItem = CType(MyDocumentContextMenuStrip.Items.Item(strItemName), ToolStripMenuItem)
            If Not IsNothing(menuItem) Then
                menuItem.Enabled = bIsEnabled
            End If
        Next intIndex

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs each time the menu is about to show: the callbacks first recompute their enabled state,
    ''' then the items copy it.
    ''' </summary>
    Private Sub CMS_Opening(ByVal sender As Object, _
                  ByVal e As System.ComponentModel.CancelEventArgs)

        On Error GoTo ErrHandler
        MyLogger.Start()

        If Not IsNothing(MyCallbacks) Then
            MyCallbacks.RefreshGUI_EnabledStatus(False, False, False)
        End If

        RefreshContextMenuStrip_EnabledStatus()  ' We don't need to dynamically build this menu.. just update its items status flags..

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

    ''' <summary>
    ''' Dispatches a click by the item's Name; Expand and Collapse act on this node itself, and the
    ''' other commands go to the callbacks of this node's document.
    ''' </summary>
    Private Sub CMS_Item_Callback(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim dropDownItem As ToolStripMenuItem
        Dim strItemName As String

        On Error GoTo ErrHandler
        MyLogger.Start()

        ' The sender is the clicked ToolStripMenuItem, as each item was created with this handler.
        dropDownItem = CType(sender, ToolStripMenuItem)
        strItemName = dropDownItem.Name

        Select Case strItemName
            Case SWADDIN_GUI_CMD_NAME_LOGIN
                MyCallbacks.DoOnMenuItemConnect()  ' Login
            Case SWADDIN_GUI_CMD_NAME_LOGOUT
                MyCallbacks.DoOnMenuItemDisConnect()  ' Logout
            Case SWADDIN_GUI_CMD_NAME_CHECKIN
                MyCallbacks.DoOnMenuItemCheckIn()
            Case SWADDIN_GUI_CMD_NAME_CHECKOUT
                MyCallbacks.DoOnMenuItemCheckOut()
            Case SWADDIN_GUI_CMD_NAME_UNDOCHECKOUT
                MyCallbacks.DoOnMenuItemUndoCheckOut()
            Case SWADDIN_GUI_CMD_NAME_ADDFILES
                MyCallbacks.DoOnMenuItemAddFiles()
            Case SWADDIN_GUI_CMD_NAME_OPENFILE
                MyCallbacks.DoOnMenuItemOpenFile()
            Case SWADDIN_GUI_CMD_NAME_PLACEFILE
                MyCallbacks.DoOnMenuItemPlaceFile()
            Case SWADDIN_GUI_CMD_NAME_GETLATESTVERSION
                MyCallbacks.DoOnMenuItemGetLatestVersion()
            Case SWADDIN_GUI_CMD_NAME_SHOWHISTORY
                MyCallbacks.DoOnMenuItemShowHistory()
            Case SWADDIN_GUI_CMD_NAME_REFRESHBROWSER
                MyCallbacks.DoOnMenuItemRefreshBrowser()
            Case SWADDIN_GUI_CMD_NAME_INFO
                MyCallbacks.DoOnMenuItemShowInfoDialog()
            Case SWADDIN_GUI_CMD_NAME_COLLAPSEALLCHILDREN
                Collapse()
            Case SWADDIN_GUI_CMD_NAME_EXPANDALLCHILDREN
                Expand()
        End Select

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub


    ''' <summary>
    ''' Fires when the bound document reports a change; it re-reads the dirty flag and redraws the
    ''' node.
    ''' </summary>
    Private Sub MyDocument_DocumentChanged() Handles MyDocument.DocumentChanged
        Dim bIsDirty As Boolean

        On Error GoTo ErrHandler
        MyLogger.Start()

        If Not IsNothing(MyCallbacks) Then
            bIsDirty = MyCallbacks.IsDocumentDirty
        End If
        UpdateTreeNode(bIsDirty)

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next
    End Sub

#End Region
End Class

''' <summary>
''' Fixed COM class identifier for the user control that hosts PDMDocStructTreeView and fills it
''' from a document through RefreshTree.
''' </summary>
<System.Runtime.InteropServices.Guid("54522CB4-BFD5-47C3-9F54-3DE3A4574CCC")> _
Public Class uctTreeView

    ''' <summary>
    ''' Callbacks of the root document, passed to the root node when it is created.
    ''' </summary>
    Private MyCallbacks As SwDocumentCallbacks
    ''' <summary>
    ''' Supplies the callbacks for each sub-document node created in TraversePdmDocument, so
    ''' RefreshTree sets it before traversing.
    ''' </summary>
    Private MyAddIn As PsSwAddIn
    Private Shared MyLogger As ICADLog = CADLogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)


    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Rebuilds the tree for PDMDocument, or empties it when PDMDocument is Nothing; a repeated
    ''' call updates the existing nodes in place rather than recreating them all.
    ''' </summary>
    Friend Sub RefreshTree(ByVal PDMDocument As IDocument, ByVal PDMConnection As IConnection, ByVal DocCallbacks As SwDocumentCallbacks, ByVal AddIn As PsSwAddIn)

        Dim tnRoot As TreeNode_Document
        Dim intIndex As Integer
        On Error GoTo ErrHandler
        MyLogger.Start()

        MyAddIn = AddIn
        MyCallbacks = DocCallbacks

        ' Icons and status images both index the connection's image list.
        PDMDocStructTreeView.ImageList = PDMConnection.ImageList
        PDMDocStructTreeView.StateImageList = PDMConnection.ImageList

        With PDMDocStructTreeView.Nodes
            If IsNothing(PDMDocument) Then
                .Clear()
            Else
                ' The document is refreshed before its sub-documents are read.
                PDMDocument.Refresh(True)

                ' With no nodes, a new root at level 0 is created; otherwise the first node is
                ' kept as the root and other top-level nodes are removed. A kept root holds the
                ' document and callbacks it was created with, and only its children are matched
                ' against PDMDocument.
                Select Case .Count
                    Case 0
                        tnRoot = New TreeNode_Document(PDMDocument, PDMConnection, MyCallbacks, 0)
                        PDMDocStructTreeView.Nodes.Add(tnRoot)
                    Case Else
                        ' Removing from the end keeps the remaining indices valid, and index 0 is
                        ' never removed.
                        For intIndex = .Count - 1 To 1 Step -1
                            .Remove(.Item(intIndex))
                        Next intIndex
                        tnRoot = CType(.Item(0), TreeNode_Document)
                End Select

                TraversePdmDocument(PDMDocument, tnRoot, PDMConnection)
                ' Menus are built after traversal, because a node's menu includes Expand and
                ' Collapse only if it already has children.
                tnRoot.BuildContextMenus()
                tnRoot.ExpandAll()
            End If
        End With

        PDMDocStructTreeView.Visible = True ' There was an issue with sizing when the document is initially unconnected

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next

    End Sub

    ''' <summary>
    ''' Empties the tree without changing the stored add-in or callbacks.
    ''' </summary>
    Public Sub ClearNodes()
        PDMDocStructTreeView.Nodes.Clear()
    End Sub

    ''' <summary>
    ''' Level is 1 for the root's children and grows by one per depth; only newly created nodes take
    ''' it, so a reused node keeps the level it was created with.
    ''' </summary>
    Private Sub TraversePdmDocument(ByVal ParentDocument As IDocument, ByVal ParentNode As TreeNode, ByVal PDMConnection As IConnection, Optional ByVal Level As Integer = 1)
        ' Traverses the ParentDocuments SubDocuments Collection of IDocument Objects and adds a TreeNodes to the Tree for each
        ' SubDocument, then recursively descends the tree by calling this routine again with the ParentDocument being the current
        ' SubDocument..     ParentDocument  -- Current SubDocument
        '                   ParentNode      -- Current Tree Node
        '                   PDMConnection   -- Used for Connection DB Object
        '                   Level           -- Int to track the location in the Tree for the SubDocument

        Dim intIndex As Integer

        On Error GoTo ErrHandler
        MyLogger.Start()

        ' When ParentDocument is Nothing, the node's children are left unchanged.
        If Not IsNothing(ParentDocument) Then
            Dim MySubDocuments As DocumentCollectionBase = ParentDocument.SubDocuments
            Dim SubDocument As IDocument
            Dim ChildTreeNode As TreeNode_Document
            With ParentNode.Nodes
                Dim Callbacks As SwDocumentCallbacks

                ' Nodes are matched to sub-documents by position. For example, 3 nodes and 5
                ' sub-documents reuse nodes 0 to 2 and add 2 new ones, while 5 nodes and 3
                ' sub-documents remove nodes 4 and 3. A node at a position that now holds another
                ' document is removed, and the node that moves up into that position is used for
                ' it, or a new node when none is left.
                For intIndex = 0 To MySubDocuments.Count - 1
                    SubDocument = MySubDocuments.Item(intIndex)
                    ' Documents are compared by reference with Is, so a distinct object for the
                    ' same file counts as a different document.
                    If intIndex < .Count AndAlso Not CType(.Item(intIndex), TreeNode_Document).Document Is SubDocument Then .RemoveAt(intIndex)
                    Select Case intIndex
                        Case Is < .Count
                            ChildTreeNode = CType(.Item(intIndex), TreeNode_Document)
                        Case Else
                            ' Each new node gets the callbacks the add-in returns for its own
                            ' sub-document, not those of the parent.
                            Callbacks = MyAddIn.GetDocumentCallbacks(SubDocument)
                            ChildTreeNode = New TreeNode_Document(SubDocument, PDMConnection, Callbacks, Level)
                            ParentNode.Nodes.Insert(intIndex, ChildTreeNode)
                    End Select
                    ' Recursively call TraverstPDMDOcument function with each DOcument in SubDocuments collection in IDocument
                    TraversePdmDocument(SubDocument, ChildTreeNode, PDMConnection, Level + 1)
                Next intIndex

                ' Removing from the end keeps indices valid while dropping the nodes beyond the
                ' sub-document count.
                For intIndex = .Count - 1 To MySubDocuments.Count Step -1
                    .Remove(.Item(intIndex))
                Next intIndex
            End With
        End If

        MyLogger.End()
        Exit Sub
ErrHandler:
        CentralErrorHandler(True)
        Resume Next

    End Sub

End Class
