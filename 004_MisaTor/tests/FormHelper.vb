Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens Form1 as the program does, answers its message boxes, and reaches its private members
''' by name.
''' </summary>
Public Module FormHelper
    Public Const SettingsKey As String = "Software\TorneFen\MisaTor\"
    Public ReadOnly ServerUrl As String = If(Environment.GetEnvironmentVariable("MISATOR_TEST_SERVER"), "http://127.0.0.1:5080")
    ''' <summary>The texts of the message boxes the dialog closer answered.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>What the dialog closer answers a message box with.</summary>
    Public Answer As DialogResult = DialogResult.Yes
    Private WithEvents DialogCloser As Timer

    Public Function OpenForm() As MisaTor.Form1
        Messages.Clear()
        Answer = DialogResult.Yes
        If DialogCloser Is Nothing Then DialogCloser = New Timer With {.Interval = 100, .Enabled = True}
        Dim form As New MisaTor.Form1
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Logs in with the weldaVo login, as a user fills the boxes and clicks Connect.
    ''' </summary>
    Public Function LoggedIn(Optional user As String = "jdoe", Optional password As String = "jdoe-pass") As MisaTor.Form1
        Dim form = OpenForm()
        Control(form, "rbweldaVo").Checked = True
        Control(form, "txtServerURL").Text = ServerUrl
        Control(form, "txtweldaVoUserID").Text = user
        Control(form, "txtweldaVoPassword").Text = password
        Control(form, "btnConnect").PerformClick()
        Return form
    End Function

    ''' <summary>
    ''' Answers every message box the program shows, the way a user clicks its button.
    ''' </summary>
    Private Sub DialogCloser_Tick(sender As Object, e As EventArgs) Handles DialogCloser.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box))
            box.DialogResult = Answer
        Next
        For Each picker In Application.OpenForms.OfType(Of MisaTor.frmMyMatters)().ToList()
            Control(picker, "btnAdd").PerformClick()
        Next
    End Sub

    Public Function Field(form As Object, name As String) As Object
        Return form.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(form)
    End Function

    Public Function Control(form As Object, name As String) As Object
        Return Field(form, "_" & name)
    End Function

    Public Function CallMember(form As Object, name As String, ParamArray args() As Object) As Object
        Return form.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, args.Select(Function(a) a.GetType()).ToArray(), Nothing).Invoke(form, args)
    End Function

    ''' <summary>Opens tree nodes by their texts as a user double-clicks them; selects the last.</summary>
    Public Function OpenNode(form As Object, ParamArray texts() As String) As TreeNode
        Dim nodes As TreeNodeCollection = CType(Control(form, "tvMyMatters"), TreeView).Nodes
        Dim found As TreeNode = Nothing
        For Each t In texts
            found = nodes.Cast(Of TreeNode)().First(Function(n) n.Text = t)
            CallMember(form, "TreeDoubleClick", found)
            nodes = found.Nodes
        Next
        CType(Control(form, "tvMyMatters"), TreeView).SelectedNode = found
        Return found
    End Function

    ''' <summary>Opens the control's context menu as a right-click does (WM_CONTEXTMENU).</summary>
    Public Function RightClick(target As Control) As ContextMenuStrip
        Dim args() As Object = {Message.Create(target.Handle, &H7B, target.Handle, New IntPtr(-1))}
        GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
        Return target.ContextMenuStrip
    End Function

    Public Function Progress(form As Object) As String()
        Return CType(Control(form, "lvProgress"), ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
    End Function
End Module
