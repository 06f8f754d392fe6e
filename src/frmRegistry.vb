Option Strict Off
Option Explicit On
Imports System.io
Imports OpenNETCF.Win32
Partial Public Class frmRegistry
	Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
    ''' <summary>
    ''' InitializeComponent has to run here, before Load fires, because the Load handler and
    ''' everything after it use the controls and menus it creates.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ' Captions of the hive nodes in LoadAllRegistry.
    Private Const HKEY_CLASSES_ROOT As String = "HKEY_CLASSES_ROOT"
    Private Const HKEY_CURRENT_USER As String = "HKEY_CURRENT_USER"
    Private Const HKEY_LOCAL_MACHINE As String = "HKEY_LOCAL_MACHINE"

    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents popupMnuDetails As System.Windows.Forms.ContextMenu
    ''' <summary>
    ''' One image list serves both the tree and the list, so the indices set in LoadImage mean the
    ''' same icon in both controls.
    ''' </summary>
    Friend WithEvents img As System.Windows.Forms.ImageList
    Friend WithEvents mnuTool As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolImport As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolExport As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolBackup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolAbout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuReg As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditKey As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditString As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditBinary As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditDWord As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditMultiString As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditExpString As System.Windows.Forms.MenuItem
    Friend WithEvents mnuView As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSearch As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSearchNew As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSearchNext As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFavAdd As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFavShow As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConDelete As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConRename As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConExport As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConCopyTree As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConCutTree As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConFav As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItmModify As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItmDelete As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItmRename As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItmCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItmCut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItmRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem11 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem14 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem15 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem16 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem17 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem20 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem21 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem22 As System.Windows.Forms.MenuItem

    Private Sub InitializeComponent()
        Me.mnuMain = New System.Windows.Forms.MainMenu()
        Me.mnuTool = New System.Windows.Forms.MenuItem()
        Me.mnuToolImport = New System.Windows.Forms.MenuItem()
        Me.mnuToolExport = New System.Windows.Forms.MenuItem()
        Me.MenuItem6 = New System.Windows.Forms.MenuItem()
        Me.mnuToolBackup = New System.Windows.Forms.MenuItem()
        Me.MenuItem10 = New System.Windows.Forms.MenuItem()
        Me.mnuToolAbout = New System.Windows.Forms.MenuItem()
        Me.mnuReg = New System.Windows.Forms.MenuItem()
        Me.MenuItem4 = New System.Windows.Forms.MenuItem()
        Me.mnuToolRefresh = New System.Windows.Forms.MenuItem()
        Me.MenuItem15 = New System.Windows.Forms.MenuItem()
        Me.mnuFileExit = New System.Windows.Forms.MenuItem()
        Me.mnuEdit = New System.Windows.Forms.MenuItem()
        Me.mnuEditKey = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnuEditString = New System.Windows.Forms.MenuItem()
        Me.mnuEditBinary = New System.Windows.Forms.MenuItem()
        Me.mnuEditDWord = New System.Windows.Forms.MenuItem()
        Me.mnuEditMultiString = New System.Windows.Forms.MenuItem()
        Me.mnuEditExpString = New System.Windows.Forms.MenuItem()
        Me.mnuView = New System.Windows.Forms.MenuItem()
        Me.mnuViewValues = New System.Windows.Forms.MenuItem()
        Me.mnuViewKeys = New System.Windows.Forms.MenuItem()
        Me.MenuItem11 = New System.Windows.Forms.MenuItem()
        Me.mnuViewBoth = New System.Windows.Forms.MenuItem()
        Me.MenuItem7 = New System.Windows.Forms.MenuItem()
        Me.mnuViewStatus = New System.Windows.Forms.MenuItem()
        Me.mnuSearch = New System.Windows.Forms.MenuItem()
        Me.mnuSearchNew = New System.Windows.Forms.MenuItem()
        Me.MenuItem17 = New System.Windows.Forms.MenuItem()
        Me.mnuSearchNext = New System.Windows.Forms.MenuItem()
        Me.mnuFav = New System.Windows.Forms.MenuItem()
        Me.mnuFavAdd = New System.Windows.Forms.MenuItem()
        Me.MenuItem13 = New System.Windows.Forms.MenuItem()
        Me.mnuFavShow = New System.Windows.Forms.MenuItem()
        Me.MenuItem16 = New System.Windows.Forms.MenuItem()
        Me.img = New System.Windows.Forms.ImageList()
        Me.tvwReg = New System.Windows.Forms.TreeView()
        Me.popupMnu = New System.Windows.Forms.ContextMenu()
        Me.mnuConDelete = New System.Windows.Forms.MenuItem()
        Me.mnuConRename = New System.Windows.Forms.MenuItem()
        Me.MenuItem5 = New System.Windows.Forms.MenuItem()
        Me.mnuConExport = New System.Windows.Forms.MenuItem()
        Me.MenuItem9 = New System.Windows.Forms.MenuItem()
        Me.mnuConCopy = New System.Windows.Forms.MenuItem()
        Me.MenuItem12 = New System.Windows.Forms.MenuItem()
        Me.mnuConCopyTree = New System.Windows.Forms.MenuItem()
        Me.mnuConCutTree = New System.Windows.Forms.MenuItem()
        Me.mnuConPaste = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.mnuConFav = New System.Windows.Forms.MenuItem()
        Me.MenuItem8 = New System.Windows.Forms.MenuItem()
        Me.mnuConRefresh = New System.Windows.Forms.MenuItem()
        Me.lvwReg = New System.Windows.Forms.ListView()
        Me.saveDlg = New System.Windows.Forms.SaveFileDialog()
        Me.openDlg = New System.Windows.Forms.OpenFileDialog()
        Me.popupMnuDetails = New System.Windows.Forms.ContextMenu()
        Me.mnuItmModify = New System.Windows.Forms.MenuItem()
        Me.MenuItem14 = New System.Windows.Forms.MenuItem()
        Me.mnuItmDelete = New System.Windows.Forms.MenuItem()
        Me.MenuItem22 = New System.Windows.Forms.MenuItem()
        Me.mnuItmRename = New System.Windows.Forms.MenuItem()
        Me.MenuItem20 = New System.Windows.Forms.MenuItem()
        Me.mnuItmCopy = New System.Windows.Forms.MenuItem()
        Me.mnuItmCut = New System.Windows.Forms.MenuItem()
        Me.mnuItmPaste = New System.Windows.Forms.MenuItem()
        Me.MenuItem21 = New System.Windows.Forms.MenuItem()
        Me.mnuItmRefresh = New System.Windows.Forms.MenuItem()
        Me.tvwTmp = New System.Windows.Forms.TreeView()
        Me.lblWait = New System.Windows.Forms.Label()
        Me.tmrCheck = New System.Windows.Forms.Timer()
        Me.StatBar = New System.Windows.Forms.TextBox()
        Me.mnuMain.MenuItems.Add(Me.mnuTool)
        Me.mnuMain.MenuItems.Add(Me.mnuEdit)
        Me.mnuMain.MenuItems.Add(Me.mnuView)
        Me.mnuMain.MenuItems.Add(Me.mnuSearch)
        Me.mnuMain.MenuItems.Add(Me.mnuFav)
        '
        'mnuTool
        '
        Me.mnuTool.MenuItems.Add(Me.mnuToolImport)
        Me.mnuTool.MenuItems.Add(Me.mnuToolExport)
        Me.mnuTool.MenuItems.Add(Me.MenuItem6)
        Me.mnuTool.MenuItems.Add(Me.mnuToolBackup)
        Me.mnuTool.MenuItems.Add(Me.MenuItem10)
        Me.mnuTool.MenuItems.Add(Me.mnuToolAbout)
        Me.mnuTool.MenuItems.Add(Me.mnuReg)
        Me.mnuTool.MenuItems.Add(Me.MenuItem4)
        Me.mnuTool.MenuItems.Add(Me.mnuToolRefresh)
        Me.mnuTool.MenuItems.Add(Me.MenuItem15)
        Me.mnuTool.MenuItems.Add(Me.mnuFileExit)
        Me.mnuTool.Text = "Option"
        '
        'mnuToolImport
        '
        Me.mnuToolImport.Text = "Import..."
        '
        'mnuToolExport
        '
        Me.mnuToolExport.Text = "Export..."
        '
        'MenuItem6
        '
        Me.MenuItem6.Text = "-"
        '
        'mnuToolBackup
        '
        Me.mnuToolBackup.Text = "Backup..."
        '
        'MenuItem10
        '
        Me.MenuItem10.Text = "-"
        '
        'mnuToolAbout
        '
        Me.mnuToolAbout.Text = "About"
        '
        'mnuReg
        '
        Me.mnuReg.Text = "Registration"
        '
        'MenuItem4
        '
        Me.MenuItem4.Text = "-"
        '
        'mnuToolRefresh
        '
        Me.mnuToolRefresh.Text = "Refresh"
        '
        'MenuItem15
        '
        Me.MenuItem15.Text = "-"
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Text = "Exit"
        '
        'mnuEdit
        '
        Me.mnuEdit.MenuItems.Add(Me.mnuEditKey)
        Me.mnuEdit.MenuItems.Add(Me.MenuItem2)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditString)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditBinary)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditDWord)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditMultiString)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditExpString)
        Me.mnuEdit.Text = "Edit"
        '
        'mnuEditKey
        '
        Me.mnuEditKey.Text = "New Key"
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "-"
        '
        'mnuEditString
        '
        Me.mnuEditString.Text = "New String Value"
        '
        'mnuEditBinary
        '
        Me.mnuEditBinary.Text = "New Binary Value"
        '
        'mnuEditDWord
        '
        Me.mnuEditDWord.Text = "New DWord Value"
        '
        'mnuEditMultiString
        '
        Me.mnuEditMultiString.Text = "New Multi-String Value"
        '
        'mnuEditExpString
        '
        Me.mnuEditExpString.Text = "New Expandable String Value"
        '
        'mnuView
        '
        Me.mnuView.MenuItems.Add(Me.mnuViewValues)
        Me.mnuView.MenuItems.Add(Me.mnuViewKeys)
        Me.mnuView.MenuItems.Add(Me.MenuItem11)
        Me.mnuView.MenuItems.Add(Me.mnuViewBoth)
        Me.mnuView.MenuItems.Add(Me.MenuItem7)
        Me.mnuView.MenuItems.Add(Me.mnuViewStatus)
        Me.mnuView.Text = "View"
        '
        'mnuViewValues
        '
        Me.mnuViewValues.Text = "Show Values"
        '
        'mnuViewKeys
        '
        Me.mnuViewKeys.Text = "Show Keys"
        '
        'MenuItem11
        '
        Me.MenuItem11.Text = "-"
        '
        'mnuViewBoth
        '
        Me.mnuViewBoth.Checked = True
        Me.mnuViewBoth.Text = "Show Both"
        '
        'MenuItem7
        '
        Me.MenuItem7.Text = "-"
        '
        'mnuViewStatus
        '
        Me.mnuViewStatus.Checked = True
        Me.mnuViewStatus.Text = "Show Status"
        '
        'mnuSearch
        '
        Me.mnuSearch.MenuItems.Add(Me.mnuSearchNew)
        Me.mnuSearch.MenuItems.Add(Me.MenuItem17)
        Me.mnuSearch.MenuItems.Add(Me.mnuSearchNext)
        Me.mnuSearch.Text = "Search"
        '
        'mnuSearchNew
        '
        Me.mnuSearchNew.Text = "Find New"
        '
        'MenuItem17
        '
        Me.MenuItem17.Text = "-"
        '
        'mnuSearchNext
        '
        Me.mnuSearchNext.Text = "Find Next"
        '
        'mnuFav
        '
        Me.mnuFav.MenuItems.Add(Me.mnuFavAdd)
        Me.mnuFav.MenuItems.Add(Me.MenuItem13)
        Me.mnuFav.MenuItems.Add(Me.mnuFavShow)
        Me.mnuFav.MenuItems.Add(Me.MenuItem16)
        Me.mnuFav.Text = "Fav."
        '
        'mnuFavAdd
        '
        Me.mnuFavAdd.Text = "Add Fav."
        '
        'MenuItem13
        '
        Me.MenuItem13.Text = "-"
        '
        'mnuFavShow
        '
        Me.mnuFavShow.Text = "Manage Fav."
        '
        'MenuItem16
        '
        Me.MenuItem16.Text = "-"
        '
        'img
        '
        Me.img.ImageSize = New System.Drawing.Size(16, 16)
        '
        'tvwReg
        '
        Me.tvwReg.ImageList = Me.img
        Me.tvwReg.Location = New System.Drawing.Point(2, 2)
        Me.tvwReg.Size = New System.Drawing.Size(238, 142)
        '
        'popupMnu
        '
        Me.popupMnu.MenuItems.Add(Me.mnuConDelete)
        Me.popupMnu.MenuItems.Add(Me.mnuConRename)
        Me.popupMnu.MenuItems.Add(Me.MenuItem5)
        Me.popupMnu.MenuItems.Add(Me.mnuConExport)
        Me.popupMnu.MenuItems.Add(Me.MenuItem9)
        Me.popupMnu.MenuItems.Add(Me.mnuConCopy)
        Me.popupMnu.MenuItems.Add(Me.MenuItem12)
        Me.popupMnu.MenuItems.Add(Me.mnuConCopyTree)
        Me.popupMnu.MenuItems.Add(Me.mnuConCutTree)
        Me.popupMnu.MenuItems.Add(Me.mnuConPaste)
        Me.popupMnu.MenuItems.Add(Me.MenuItem3)
        Me.popupMnu.MenuItems.Add(Me.mnuConFav)
        Me.popupMnu.MenuItems.Add(Me.MenuItem8)
        Me.popupMnu.MenuItems.Add(Me.mnuConRefresh)
        '
        'mnuConDelete
        '
        Me.mnuConDelete.Text = "Delete"
        '
        'mnuConRename
        '
        Me.mnuConRename.Text = "Rename"
        '
        'MenuItem5
        '
        Me.MenuItem5.Text = "-"
        '
        'mnuConExport
        '
        Me.mnuConExport.Text = "Export..."
        '
        'MenuItem9
        '
        Me.MenuItem9.Text = "-"
        '
        'mnuConCopy
        '
        Me.mnuConCopy.Text = "Copy Key Name"
        '
        'MenuItem12
        '
        Me.MenuItem12.Text = "-"
        '
        'mnuConCopyTree
        '
        Me.mnuConCopyTree.Text = "Copy"
        '
        'mnuConCutTree
        '
        Me.mnuConCutTree.Text = "Cut"
        '
        'mnuConPaste
        '
        Me.mnuConPaste.Text = "Paste"
        '
        'MenuItem3
        '
        Me.MenuItem3.Text = "-"
        '
        'mnuConFav
        '
        Me.mnuConFav.Text = "Add as Favourite"
        '
        'MenuItem8
        '
        Me.MenuItem8.Text = "-"
        '
        'mnuConRefresh
        '
        Me.mnuConRefresh.Text = "Refresh"
        '
        'lvwReg
        '
        Me.lvwReg.FullRowSelect = True
        Me.lvwReg.Location = New System.Drawing.Point(2, 146)
        Me.lvwReg.Size = New System.Drawing.Size(240, 102)
        Me.lvwReg.SmallImageList = Me.img
        Me.lvwReg.View = System.Windows.Forms.View.Details
        '
        'saveDlg
        '
        Me.saveDlg.FileName = "doc1"
        '
        'popupMnuDetails
        '
        Me.popupMnuDetails.MenuItems.Add(Me.mnuItmModify)
        Me.popupMnuDetails.MenuItems.Add(Me.MenuItem14)
        Me.popupMnuDetails.MenuItems.Add(Me.mnuItmDelete)
        Me.popupMnuDetails.MenuItems.Add(Me.MenuItem22)
        Me.popupMnuDetails.MenuItems.Add(Me.mnuItmRename)
        Me.popupMnuDetails.MenuItems.Add(Me.MenuItem20)
        Me.popupMnuDetails.MenuItems.Add(Me.mnuItmCopy)
        Me.popupMnuDetails.MenuItems.Add(Me.mnuItmCut)
        Me.popupMnuDetails.MenuItems.Add(Me.mnuItmPaste)
        Me.popupMnuDetails.MenuItems.Add(Me.MenuItem21)
        Me.popupMnuDetails.MenuItems.Add(Me.mnuItmRefresh)
        '
        'mnuItmModify
        '
        Me.mnuItmModify.Text = "Modify Value"
        '
        'MenuItem14
        '
        Me.MenuItem14.Text = "-"
        '
        'mnuItmDelete
        '
        Me.mnuItmDelete.Text = "Delete"
        '
        'MenuItem22
        '
        Me.MenuItem22.Text = "-"
        '
        'mnuItmRename
        '
        Me.mnuItmRename.Text = "Rename"
        '
        'MenuItem20
        '
        Me.MenuItem20.Text = "-"
        '
        'mnuItmCopy
        '
        Me.mnuItmCopy.Text = "Copy"
        '
        'mnuItmCut
        '
        Me.mnuItmCut.Text = "Cut"
        '
        'mnuItmPaste
        '
        Me.mnuItmPaste.Text = "Paste"
        '
        'MenuItem21
        '
        Me.MenuItem21.Text = "-"
        '
        'mnuItmRefresh
        '
        Me.mnuItmRefresh.Text = "Refresh"
        '
        'tvwTmp
        '
        Me.tvwTmp.ImageIndex = -1
        Me.tvwTmp.Location = New System.Drawing.Point(0, 144)
        Me.tvwTmp.SelectedImageIndex = -1
        Me.tvwTmp.Size = New System.Drawing.Size(238, 104)
        Me.tvwTmp.Visible = False
        '
        'lblWait
        '
        Me.lblWait.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblWait.Location = New System.Drawing.Point(46, 102)
        Me.lblWait.Size = New System.Drawing.Size(158, 28)
        Me.lblWait.Text = "Initializing Registry. Please wait..."
        Me.lblWait.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'StatBar
        '
        Me.StatBar.BackColor = System.Drawing.Color.White
        Me.StatBar.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular)
        Me.StatBar.Location = New System.Drawing.Point(0, 248)
        Me.StatBar.ReadOnly = True
        Me.StatBar.Size = New System.Drawing.Size(240, 21)
        Me.StatBar.Text = ""
        '
        'frmRegistry
        '
        Me.ClientSize = New System.Drawing.Size(240, 269)
        Me.Controls.Add(Me.StatBar)
        Me.Controls.Add(Me.lblWait)
        Me.Controls.Add(Me.tvwTmp)
        Me.Controls.Add(Me.lvwReg)
        Me.Controls.Add(Me.tvwReg)
        Me.MaximizeBox = False
        Me.Menu = Me.mnuMain
        Me.MinimizeBox = False
        Me.Text = "QuavoVex Registry Editor"

    End Sub
#End Region

    ''' <summary>
    ''' Builds only the device root and the three hives. Each hive with subkeys gets a placeholder
    ''' child so it shows an expand marker; real subkeys are loaded on first select.
    ''' </summary>
    Private Sub LoadAllRegistry()
        Dim Root As TreeNode
        ' Clearing first lets a refresh rebuild the tree from scratch instead of adding a second
        ' set of hives under the old ones.
        tvwReg.Nodes.Clear()

        ' BeginUpdate stops repainting while the nodes are added; the matching EndUpdate at the
        ' end of the method shows the finished tree in one redraw.
        tvwReg.BeginUpdate()
        Root = tvwReg.Nodes.Add("My Device")
        Root.ImageIndex = 0
        ' Tags form the key path that search and the saved last path are matched against, e.g.
        ' root "\" plus "HKLM" gives "\HKLM".
        Root.Tag = "\"

        ' Each hive is added under Nodes(0), the device root, so Parent.Tag is "\" and the hive
        ' tag becomes "\HKCR", "\HKCU" or "\HKLM".
        Root = tvwReg.Nodes(0).Nodes.Add(HKEY_CLASSES_ROOT)
        Root.ImageIndex = 1
        Root.Tag = Root.Parent.Tag & "HKCR"
        ' A hive whose SubKeyCount is 0 gets no placeholder, so it shows no expand marker and
        ' AfterSelect has nothing to load for it.
        If (OpenNETCF.Win32.Registry.ClassesRoot.SubKeyCount > 0) Then
            AddDummyNode(Root)
        End If

        Root = tvwReg.Nodes(0).Nodes.Add(HKEY_CURRENT_USER)
        Root.ImageIndex = 1
        Root.Tag = Root.Parent.Tag & "HKCU"
        If (OpenNETCF.Win32.Registry.CurrentUser.SubKeyCount > 0) Then
            AddDummyNode(Root)
        End If

        Root = tvwReg.Nodes(0).Nodes.Add(HKEY_LOCAL_MACHINE)
        Root.ImageIndex = 1
        Root.Tag = Root.Parent.Tag & "HKLM"
        If (OpenNETCF.Win32.Registry.LocalMachine.SubKeyCount > 0) Then
            AddDummyNode(Root)
        End If
        ' Root is pointed back at the device root so that only the top level is expanded, leaving
        ' the three hives collapsed until the user opens one.
        Root = tvwReg.Nodes(0)
        Root.Expand()
        tvwReg.EndUpdate()
    End Sub

    ''' <summary>
    ''' Gives the node one placeholder child so the tree draws an expand marker before any real
    ''' subkeys have been read.
    ''' </summary>
    Private Sub AddDummyNode(ByVal DummyNode As TreeNode)
        Dim tmpNode As TreeNode

        ' The "DUMMY_" tag prefix is what tvwReg_AfterSelect looks for to tell a placeholder from
        ' a loaded subkey, e.g. "DUMMY_\HKLM".
        tmpNode = DummyNode.Nodes.Add("DUMMY")
        ' The tag is built from the parent's tag, so the placeholder also records which key it
        ' stands for.
        tmpNode.Tag = "DUMMY_" & DummyNode.Tag

    End Sub

    ''' <summary>
    ''' Images are added in a fixed order and referenced by index elsewhere: 0 root, 1 open folder,
    ''' 2 closed folder, 3 key, then the value types. Reordering or inserting icons shifts those
    ''' indices.
    ''' </summary>
    Private Sub LoadImage()
        Dim icontroot As Icon
        Dim iconFolderOpen As Icon
        Dim iconFolderClose As Icon
        Dim iconKeyFile As Icon
        Dim iconReg_Binary As Icon
        Dim iconReg_String As Icon
        Dim iconReg_Dword As Icon
        Dim iconReg_Multi As Icon
        Dim iconReg_Expand As Icon
        Dim iconReg_Unknow As Icon
        Dim iconFind As Icon
        Dim iconFav As Icon
        Dim help As Icon

        ' Setting ImageSize before any Add keeps every icon at 16x16, the size the designer also
        ' gave this list.
        With Me.img
            .ImageSize = New System.Drawing.Size(16, 16)
        End With
        ' The root icon is added first, so it lands at index 0; the ImageIndex values set in
        ' LoadAllRegistry and AfterSelect depend on this position.
        icontroot = MyResources.GetResIcon("RegistryEditor", "RootIco.ico")
        img.Images.Add(icontroot)

        iconFolderOpen = MyResources.GetResIcon("RegistryEditor", "Open.ico")
        img.Images.Add(iconFolderOpen)

        iconFolderClose = MyResources.GetResIcon("RegistryEditor", "Close.ico")
        img.Images.Add(iconFolderClose)

        iconKeyFile = MyResources.GetResIcon("RegistryEditor", "Key.ico")
        img.Images.Add(iconKeyFile)

        iconReg_Binary = MyResources.GetResIcon("RegistryEditor", "Reg_Binary.ico")
        img.Images.Add(iconReg_Binary)

        iconReg_String = MyResources.GetResIcon("RegistryEditor", "Reg_String.ico")
        img.Images.Add(iconReg_String)

        iconReg_Dword = MyResources.GetResIcon("RegistryEditor", "Reg_Dword.ico")
        img.Images.Add(iconReg_Dword)

        iconReg_Multi = MyResources.GetResIcon("RegistryEditor", "Reg_Multi.ico")
        img.Images.Add(iconReg_Multi)

        iconReg_Expand = MyResources.GetResIcon("RegistryEditor", "Reg_Expand.ico")
        img.Images.Add(iconReg_Expand)

        ' Counting the Adds, the unknown-type icon is index 9, the find icon 10, the favourite
        ' icon 11 and the help icon 12.
        iconReg_Unknow = MyResources.GetResIcon("RegistryEditor", "Reg_Unknown.ico")
        img.Images.Add(iconReg_Unknow)

        iconFind = MyResources.GetResIcon("RegistryEditor", "RegFind.ico")
        img.Images.Add(iconFind)

        iconFav = MyResources.GetResIcon("RegistryEditor", "Fav.ico")
        img.Images.Add(iconFav)

        help = MyResources.GetResIcon("RegistryEditor", "help.ico")
        img.Images.Add(help)

    End Sub
    ''' <summary>
    ''' The order of these steps matters: the headers and images are set up before RefreshTree
    ''' builds any nodes.
    ''' </summary>
    Private Sub frmRegistry_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PopupDemoMessage(True)
        ' Interval is in milliseconds, so 60000 makes the timer tick once a minute.
        tmrCheck.Interval = 60000
        tmrCheck.Enabled = True
        ' Kept False while the tree is built so that selection events at startup do not overwrite
        ' the stored last path.
        Me.LastPathLoaded = False
        ' The tree and the list each get their own menu: key actions on the tree, value actions on
        ' the list.
        Me.tvwReg.ContextMenu = popupMnu
        Me.lvwReg.ContextMenu = popupMnuDetails
        ' Images must be loaded before RefreshTree, because the tree nodes set image indices as
        ' they are created.
        LoadHeader()
        LoadImage()
        RefreshTree()
        SipShowIM(SIPF_OFF)
    End Sub

    ''' <summary>
    ''' Writes the current RegFind.FoundTag under LastPath on each selection after startup, so the
    ''' next launch can reopen the same key.
    ''' </summary>
    Private Sub SaveSettings()
        Dim RegKey As OpenNETCF.Win32.RegistryKey
        Try
            ' The key is opened with write access because SetValue follows. When the key does not
            ' exist, it is created instead.
            RegKey = OpenNETCF.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\QuavoVex\RegistryEditor", True)
            If RegKey Is Nothing Then
                RegKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\QuavoVex\RegistryEditor", True)
            End If
            ' Stores the current path under LastPath, creating the settings key on first run.
            RegKey.SetValue("LastPath", RegFind.FoundTag)
        Catch ex As Exception
        End Try
        ' Close and Dispose sit after the Try, so they also run when opening the key or writing
        ' the value fails. Errors inside the Try are swallowed without a message.
        If Not RegKey Is Nothing Then
            RegKey.Close()
            RegKey.Dispose()
            RegKey = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Walks the tree from the root to the key named by RegFind.FoundTag, expanding each level so
    ''' placeholder nodes are replaced on the way.
    ''' </summary>
    Public Sub SelectFoundKey()
        ' Any exception during the walk ends it quietly and leaves the selection wherever it had
        ' got to.
        Try
            Dim Split() As String
            Dim iLoop As Integer
            Dim RootNode As TreeNode
            ' The walk always starts at the device root, whatever was selected before.
            tvwReg.SelectedNode = tvwReg.Nodes(0)
            RootNode = tvwReg.SelectedNode
            ' The hive part is compared below with "\" & RegFind.HKey against tags such as
            ' "\HKLM", so it must be in the same short form that LoadAllRegistry puts in the tags.
            RegFind.HKey = TrimHKey(RegFind.FoundTag)
            RegFind.SubKey = GetSubKey(RegFind.FoundTag)
            ' Splitting on "\" yields one segment per tree level; for example "Software\Apps"
            ' gives "Software" and then "Apps".
            Split = Strings.Split(RegFind.SubKey, "\")
            ' An empty path opens only the device root.
            If StrComp(RegFind.FoundTag, "", CompareMethod.Text) = 0 Then
                tvwReg.SelectedNode.Expand()
                System.Windows.Forms.Application.DoEvents()
                Exit Sub
            End If
            ' Only the children of the device root are checked, and the first hive whose tag
            ' matches is expanded. With no match, RootNode stays the device root.
            For iLoop = 0 To RootNode.Nodes.Count - 1
                If (StrComp(RootNode.Nodes(iLoop).Tag, "\" & RegFind.HKey, CompareMethod.Text) = 0) Then
                    RootNode = RootNode.Nodes(iLoop)
                    RootNode.Expand()
                    ' DoEvents lets the expansion and its lazy load finish before the next level
                    ' is searched.
                    System.Windows.Forms.Application.DoEvents()
                    Exit For
                End If
            Next
            ' Each segment is looked up one level below the previous node, so the path is followed
            ' level by level through the tree.
            For iLoop = 0 To Split.GetUpperBound(0)
                RootNode = ExpandNode(RootNode, Split(iLoop))
                ' If a path segment is not found, the walk continues from the current selection.
                If RootNode Is Nothing Then
                    RootNode = tvwReg.SelectedNode
                End If
                System.Windows.Forms.Application.DoEvents()
            Next
            ' This check stops the final FindNode and the selection from being handed Nothing.
            If RootNode Is Nothing Then
                RootNode = tvwReg.SelectedNode
            End If
            ' Outside an active search, the first call only clears FirstTime. Later calls move on
            ' to the next hit.
            If Not RegFind.isFind Then
                If Not FirstTime Then
                    FindNext()
                Else
                    FirstTime = False
                End If
            End If
            ' Assigning SelectedNode raises AfterSelect again, which loads any placeholder and
            ' fills the value list for the key that was found.
            If Not RootNode Is Nothing Then
                FindNode(RootNode, "")
                tvwReg.SelectedNode = RootNode

            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Runs the saved path through the same walk as a search hit. Unlike SaveSettings, it logs
    ''' failures through ErrLog.
    ''' </summary>
    Private Sub LoadPrevSettings()
        Try
            Dim RegKey As OpenNETCF.Win32.RegistryKey
            ' The settings key is created here on first run, so the read below has a key to read
            ' from.
            RegKey = OpenNETCF.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\QuavoVex\RegistryEditor", True)
            If RegKey Is Nothing Then
                RegKey = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\QuavoVex\RegistryEditor", True)
            End If
            ' The saved path becomes the search target, so SelectFoundKey reopens the last visited
            ' key.
            RegFind.LastPath = RegKey.GetValue("LastPath")
            ' FoundTag is overwritten because SelectFoundKey takes its target only from there.
            RegFind.FoundTag = RegFind.LastPath
            ' The key is closed before the tree walk starts, so it is not held open while nodes
            ' are expanded.
            If Not RegKey Is Nothing Then
                RegKey.Close()
                RegKey.Dispose()
                RegKey = Nothing
            End If
            SelectFoundKey()
        Catch ex As Exception
            ErrLog("LoadPrevSettings", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Sets the fonts and the value list's three columns. Existing columns and items are cleared
    ''' first, so a second call does not add duplicate columns.
    ''' </summary>
    Private Sub LoadHeader()
        Dim lvw As ListView

        Dim tvw As TreeView
        tvw = Me.tvwReg

        tvw.Font = New Font("Tahoma", 9, FontStyle.Regular)
        tvw = Nothing

        lvw = Me.lvwReg

        lvw.Columns.Clear()
        lvw.Items.Clear()
        ' Column widths total 210 pixels, which fits the 240-pixel list.
        lvw.Columns.Add("Name", 80, HorizontalAlignment.Left)
        lvw.Columns.Add("Value", 80, HorizontalAlignment.Left)
        lvw.Columns.Add("Type", 50, HorizontalAlignment.Left)
        lvw.FullRowSelect = True
        lvw.View = View.Details

        lvw.Font = New Font("Tahoma", 9, FontStyle.Regular)
        lvw = Nothing
    End Sub

    ''' <summary>
    ''' Runs on every selection, whether from the user or from code. It loads subkeys on demand,
    ''' picks the icon, records the position and refreshes the value list.
    ''' </summary>
    Private Sub tvwReg_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwReg.AfterSelect
        Dim SelNode As TreeNode
        SelNode = e.Node
        Dim iCount As Integer
        ' The status line shows the key path stored in the tag, for example "\HKLM".
        Me.StatBar.Text = SelNode.Tag

        ' A first child tagged "DUMMY_" means this key's subkeys have not been read yet.
        iCount = SelNode.GetNodeCount(False)
        If iCount > 0 Then
            ' InStr finds "DUMMY_" anywhere in the first child's tag, without regard to case.
            If InStr(CStr(SelNode.Nodes(0).Tag), "DUMMY_", CompareMethod.Text) > 0 Then
                ' The placeholder is removed before AddNodes runs, so it never appears next to the
                ' real subkeys. Once loaded, the first child no longer carries the placeholder
                ' tag, so later selections skip the load.
                SelNode.Nodes.Clear()
                AddNodes(SelNode)
            End If
        End If

        Me.tvwReg.SelectedNode = SelNode
        ' Icon choice: the root uses 0, an expanded key uses 1 (open folder), and a leaf or
        ' collapsed key uses 2 (closed folder).
        If (Me.tvwReg.SelectedNode Is Me.tvwReg.Nodes(0)) Then
            Me.tvwReg.SelectedNode.ImageIndex = 0
            Me.tvwReg.SelectedNode.SelectedImageIndex = 0
        ElseIf (e.Node.Nodes.Count = 0) Then
            e.Node.ImageIndex = 2
            e.Node.SelectedImageIndex = 2
        ElseIf (e.Node.IsExpanded()) Then
            e.Node.ImageIndex = 1
            e.Node.SelectedImageIndex = 1
        Else
            e.Node.ImageIndex = 2
            e.Node.SelectedImageIndex = 2
        End If


        Me.tvwReg.SelectedNode = Me.tvwReg.SelectedNode
        ' Only plain browsing updates the search position, so a running search keeps its own
        ' place.
        If Not RegFind.isFind Then
            ' The hive and subkey are split out of the tag in the same way as in SelectFoundKey,
            ' so Find Next starts from the key being browsed.
            RegFind.HKey = TrimHKey(tvwReg.SelectedNode.Tag)
            RegFind.SubKey = GetSubKey(tvwReg.SelectedNode.Tag)
            RegFind.FoundTag = tvwReg.SelectedNode.Tag
        End If
        ' Every selection after startup is written back as the last path.
        If Me.LastPathLoaded Then
            SaveSettings()
        End If
        ' Called last, so the value list is filled using the final selection and the updated
        ' RegFind fields.
        LoadKeyDetails()
    End Sub

    ''' <summary>
    ''' All four last-hit fields are reset to empty strings, so the next search does not carry over
    ''' the position of the previous hit.
    ''' </summary>
    Public Sub ClearFindDetails()
        ' Clears the record of the previous search hit.
        RegFind.LastHitName = ""
        RegFind.LastHit = ""
        RegFind.LastHitType = ""
        RegFind.LastHitValue = ""
    End Sub

End Class
