Imports System.Threading
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program as modMain.main does, on one UI thread, in the registry that HOME and
''' MONO_REGISTRY_PATH point at, wiped first (a fresh install, so a fresh evaluation). Message boxes, file dialogs and the
''' name dialog are answered as a user would, from Replies in order; a message box whose buttons
''' don't hold the next reply gets its first button. Each message box's text is kept in Shown.
''' </summary>
Public Module Harness
    Public Replies As New Queue(Of String)
    Public Shown As New List(Of String)
    Private ReadOnly Work As New System.Collections.Concurrent.BlockingCollection(Of Action)

    Sub New()
        ' Each run wipes the registry it uses: never let that be the machine's own.
        For Each store As String In {"HOME", "MONO_REGISTRY_PATH"}
            If Not (Environment.GetEnvironmentVariable(store) & "").StartsWith(Path.GetTempPath()) Then
                Throw New InvalidOperationException("Run the tests with HOME and MONO_REGISTRY_PATH in temporary folders.")
            End If
        Next
        Dim ui As New Thread(AddressOf Pump)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
    End Sub

    Private Sub Pump()
        Dim ticker As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler ticker.Tick, AddressOf Answer
        ticker.Start()
        For Each job As Action In Work.GetConsumingEnumerable()
            job()
        Next
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If Pending Then Exit Sub
            If Not (f.Visible And f.Enabled) Then Continue For
            ' Mono's message box keeps its text here.
            Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                Shown.Add(text.GetValue(f))
                Dim buttons As List(Of String) = f.Controls.OfType(Of Button).Select(Function(b) b.Text.Replace("&", "")).ToList()
                Press(f, If(Replies.Count > 0 AndAlso buttons.Contains(Replies.Peek()), Replies.Dequeue(), buttons(0)))
            ElseIf f.GetType().Name = "DialogForm" Then
                f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Replies.Dequeue()
                Press(f, f.Text.Replace(" As", ""))
            ElseIf TypeOf f Is frmEdit Then
                Dim reply As String = Replies.Dequeue()
                If reply <> "Cancel" Then DirectCast(f, frmEdit).txtName.Text = reply
                Press(f, If(reply = "Cancel", "Cancel", "OK"))
            End If
        Next
    End Sub

    ' The button is pressed from the message loop, so a box that it opens is answered too.
    Private Pending As Boolean

    Private Sub Press(ByVal f As Form, ByVal caption As String)
        Pending = True
        f.BeginInvoke(Sub()
                          Pending = False
                          f.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = caption).PerformClick()
                      End Sub)
    End Sub

    ''' <summary>
    ''' Runs the program with args, calls body once its window is shown, then quits it.
    ''' </summary>
    Public Sub Run(ByVal body As Action(Of frmRegistry), ByVal ParamArray args() As String)
        Start(body, True, args)
    End Sub

    ''' <summary>
    ''' As Run, in the registry the last run left.
    ''' </summary>
    Public Sub Restart(ByVal body As Action(Of frmRegistry))
        Start(body, False, New String() {})
    End Sub

    Private Sub Start(ByVal body As Action(Of frmRegistry), ByVal wipe As Boolean, ByVal args() As String)
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEvent(False)
        Work.Add(Sub()
                     Try
                         Fresh(wipe)
                         AddHandler modMain.frmRegistry.Shown, Sub()
                                                                   Try
                                                                       body(modMain.frmRegistry)
                                                                   Catch ex As Exception
                                                                       failure = ex
                                                                   End Try
                                                                   Replies.Clear()
                                                                   modMain.frmRegistry.Close()
                                                               End Sub
                         modMain.main(args)
                     Catch ex As Exception
                         failure = ex
                     End Try
                     done.Set()
                 End Sub)
        done.WaitOne()
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ' A clean registry and the program's state as a new start has it.
    Private Sub Fresh(ByVal wipe As Boolean)
        For Each hive As RegistryKey In {Registry.ClassesRoot, Registry.CurrentUser, Registry.LocalMachine}
            For Each name As String In hive.GetSubKeyNames()
                If wipe Then hive.DeleteSubKeyTree(name)
            Next
        Next
        Replies.Clear()
        Shown.Clear()
        modMain.frmRegistry = New frmRegistry
        modMain.frmEdit = New frmEdit
        modMain.frmRegEdit = Nothing
        modMain.frmFind = Nothing
        modMain.frmFav = Nothing
        modMain.frmAbout = Nothing
        modMain.frmLicense = Nothing
        modMain.RegFind = New modMain.FindStructure
        modMain.RegTmpValue = New modMain.RegValueStructure
        modMain.RegModify = New modMain.RegModifyValue
        modMain.IsDemo = False
        modMain.IsDemoExpired = False
        modMain.RunningDays = 0
    End Sub

    ''' <summary>
    ''' Expands the tree from "My Device" down through the named keys, as a user clicks them
    ''' open, and selects the last one.
    ''' </summary>
    Public Function Open(ByVal frm As frmRegistry, ByVal ParamArray names() As String) As TreeNode
        Dim node As TreeNode = frm.tvwReg.Nodes(0)
        For Each name As String In names
            node = node.Nodes.Cast(Of TreeNode).First(Function(n) String.Equals(n.Text, name, StringComparison.OrdinalIgnoreCase))
            node.Expand()
        Next
        frm.tvwReg.SelectedNode = node
        Return node
    End Function

    ''' <summary>
    ''' Focuses the named row of the value list, as a tap on it does.
    ''' </summary>
    Public Sub Pick(ByVal frm As frmRegistry, ByVal name As String)
        frm.lvwReg.Items.Cast(Of ListViewItem).First(Function(i) i.Text = name).Focused = True
    End Sub

    Public Function Row(ByVal frm As frmRegistry, ByVal name As String) As String()
        Dim item As ListViewItem = frm.lvwReg.Items.Cast(Of ListViewItem).FirstOrDefault(Function(i) i.Text = name)
        If item Is Nothing Then Return Nothing
        Return {item.Text, item.SubItems(1).Text, item.SubItems(2).Text}
    End Function
End Module
