''' <summary>
''' Adds a workspace to one of the user's My Matters categories on the server.
''' </summary>
Public Class frmMyMatters
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The caller sets these four fields before showing the dialog; the ids build the REST paths
    ''' and the request body, and wsname only labels the prompt and the error message.
    ''' </summary>
    Public libraryid As String
    Public userid As String
    Public wsid As String
    Public wsname As String
    ''' <summary>
    ''' Stays True unless the server accepts the POST, so closing by Cancel, Escape or the title bar
    ''' tells the caller nothing was added.
    ''' </summary>
    Public cancelled As Boolean = True
    ''' <summary>
    ''' Each item is a KeyValuePair whose Key, the category name, is shown through DisplayMember and
    ''' whose Value is the category id; an empty id marks the top My Matters level.
    ''' </summary>
    Friend WithEvents lbCategories As New ListBox With {.Location = New Point(12, 36), .Size = New Size(360, 160), .DisplayMember = "Key"}
    Friend WithEvents lblWorkspace As New Label With {.Location = New Point(12, 12), .AutoSize = True}
    Friend WithEvents btnAdd As New Button With {.Text = "Add", .Location = New Point(216, 206)}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(297, 206), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Add to My Matters"
        ClientSize = New Size(384, 240)
        Controls.AddRange({lblWorkspace, lbCategories, btnAdd, btnCancel})
        AcceptButton = btnAdd
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Looks up the open main window on every use; First throws when no Form1 is open.
    ''' </summary>
    Private ReadOnly Property Main As Form1
        Get
            Return Application.OpenForms.OfType(Of Form1)().First()
        End Get
    End Property

    Private Sub frmMyMatters_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblWorkspace.Text = "Add " & wsname & " to:"
        ' Added before the server call so the top level can still be chosen when the GET fails or
        ' returns no categories.
        lbCategories.Items.Add(New KeyValuePair(Of String, String)("My Matters", ""))
        Dim result = Main.RestCall("/libraries/" & libraryid & "/users/" & userid & "/my-matters/children", "GET")
        If result IsNot Nothing AndAlso result.containskey("data") Then
            For Each category In result("data")
                ' Only children that are folders with folder_type category become targets.
                If category("wstype") = "folder" AndAlso category("folder_type") = "category" Then
                    lbCategories.Items.Add(New KeyValuePair(Of String, String)(category("name"), category("id")))
                End If
            Next
        End If
        ' The top entry added above keeps the count at one or more, so the top level is
        ' preselected.
        If lbCategories.Items.Count > 0 Then lbCategories.SelectedIndex = 0
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If lbCategories.SelectedItem Is Nothing Then Exit Sub
        Dim category As KeyValuePair(Of String, String) = lbCategories.SelectedItem
        Dim endpoint As String = "/libraries/" & libraryid & "/users/" & userid & "/my-matters/"
        ' An empty id posts to .../my-matters/children, while id 42 posts to
        ' .../my-matters/categories/42/children.
        If category.Value <> "" Then endpoint &= "categories/" & category.Value & "/"
        ' The body is a one-key JSON object carrying the workspace id, such as {"id":"123"}.
        Dim result = Main.RestCall(endpoint & "children", "POST",
                                   New Web.Script.Serialization.JavaScriptSerializer().Serialize(New Dictionary(Of String, String) From {{"id", wsid}}))
        ' On failure the dialog stays open, so the user can pick another category or cancel.
        If result Is Nothing Then
            MessageBox.Show("Unable to add " & wsname & " to My Matters")
            Exit Sub
        End If
        cancelled = False
        Close()
    End Sub
End Class
