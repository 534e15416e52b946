' Stand-in for the maker's Intradoc module (it cannot be had): the save and open dialogs that the add-in shows.
' The Intradoc store is the folder <CommonApplicationData>\Top System\Intradoc\<SysDep>\<SysYear>.

Namespace Intradoc
    Friend Module Store
        Public Function Folder(ByVal sysDep As String, ByVal sysYear As String) As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Top System", "Intradoc", sysDep, sysYear)
        End Function

        ''' <summary>Adds the dialog's buttons: the first is the Enter key's, the last the Escape key's.</summary>
        Public Sub AddButtons(ByVal form As Form, ByVal main As Control, ParamArray buttons As Button())
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
            bar.Controls.AddRange(buttons)
            main.Dock = DockStyle.Fill
            form.Controls.Add(main)
            form.Controls.Add(bar)
            form.AcceptButton = buttons(0)
            form.CancelButton = buttons(buttons.Length - 1)
            form.StartPosition = FormStartPosition.CenterScreen
        End Sub
    End Module

    ''' <summary>Saves a copy of the document into the Intradoc store under the name shown.</summary>
    Public Class FrmSaveDoc
        Inherits Form

        Private ReadOnly document As Object
        Private ReadOnly folder As String
        Private ReadOnly txtName As New TextBox

        Public Sub New(ByVal docId As String, ByVal user As String, ByVal application As String, ByVal sysDep As String, ByVal sysYear As String, ByVal lg As String, ByVal document As Object, ByVal option1 As Boolean,
                       ByVal extra1 As Object, ByVal extra2 As Object, ByVal extra3 As Object, ByVal extra4 As Object, ByVal extra5 As Object, ByVal extra6 As Object, ByVal extra7 As Object, ByVal option2 As Boolean)
            Me.document = document
            folder = Store.Folder(sysDep, sysYear)
            Text = "Intradoc"
            txtName.Text = document.Name
            Dim btSave As New Button With {.Text = "Save"}
            AddHandler btSave.Click, AddressOf Save
            AddButtons(Me, txtName, btSave, New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel})
            Height = 120
        End Sub

        Private Sub Save(ByVal sender As Object, ByVal e As EventArgs)
            If txtName.Text.Trim() = "" Then
                MessageBox.Show(Me, "Enter a name for the document.", Text)
                Return
            End If
            Directory.CreateDirectory(folder)
            document.SaveCopyAs(Path.Combine(folder, txtName.Text.Trim()))
            DialogResult = DialogResult.OK
        End Sub
    End Class

    ''' <summary>Lists the store's documents whose extension is in a semicolon-separated list.</summary>
    Public Class FrmOpenDoc
        Inherits Form

        Private ReadOnly lstDocs As New ListBox

        Public Property FullPath As String = ""

        Public Sub New(ByVal user As String, ByVal application As String, ByVal sysDep As String, ByVal sysYear As String, ByVal lg As String, ByVal extra As Object, ByVal extensions As String)
            Dim folder As String = Store.Folder(sysDep, sysYear)
            Dim allowed As String() = extensions.ToLower().Split(";"c)
            If Directory.Exists(folder) Then
                lstDocs.Items.AddRange(Directory.GetFiles(folder).Where(Function(f) allowed.Contains(Path.GetExtension(f).ToLower())).OrderBy(Function(f) f).ToArray())
            End If
            Text = "Intradoc"
            Dim btOpen As New Button With {.Text = "Open"}
            AddHandler btOpen.Click, AddressOf Open
            AddButtons(Me, lstDocs, btOpen, New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel})
        End Sub

        Private Sub Open(ByVal sender As Object, ByVal e As EventArgs)
            If lstDocs.SelectedItem Is Nothing Then Return
            FullPath = lstDocs.SelectedItem
            DialogResult = DialogResult.OK
        End Sub
    End Class
End Namespace

Namespace TopSystem.Windows
    ''' <summary>Tells the user that the server cannot be reached and that the add-in works offline.</summary>
    Public Class formOffLine
        Inherits Form

        Public Sub New()
            Text = "Miridor"
            Dim message As New Label With {.Text = "The Miridor server cannot be reached: the add-in works offline.", .Padding = New Padding(10)}
            Intradoc.AddButtons(Me, message, New Button With {.Text = "OK", .DialogResult = DialogResult.OK})
            Height = 140
        End Sub
    End Class
End Namespace
