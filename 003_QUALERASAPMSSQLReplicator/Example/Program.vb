Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Web.UI
Imports System.Windows.Forms
Imports QUALERA.Web.UI.ComponentModel

''' <summary>
''' Plays both hosts of the replicator's editors: the web admin, which edits the Fields and Indexes
''' of a job through their web editors and prints the HTML, and the management console, whose
''' property grid opens the WinForms editors. With "web" as argument, the grid is not shown.
''' </summary>
Module Program

    <STAThread()>
    Sub Main(ByVal args As String())
        Dim factory As New Factory
        Dim rep As Replicator = factory.CreateReplicator("MATERIALS", "MARA", "Materials")
        rep.SapFields.Add(factory.CreateSapField("MATNR"))
        rep.SapFields.Add(factory.CreateSapField("MTART"))
        rep.Indexes.Add(rep.SapFields(0))

        For Each name As String In New String() {"Indexes", "SapFields"}
            Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(rep)(name)
            Dim editor As UITypeEditorBase = CType(prop.GetEditor(GetType(UITypeEditorBase)), UITypeEditorBase)
            editor.PropertyOwner = rep
            editor.PropertyValue = prop.GetValue(rep)
            Try
                editor.BeginEdit()
                Dim html As New StringWriter
                editor.EditorControl.RenderControl(New HtmlTextWriter(html))
                Console.WriteLine(html.ToString())
                ' The web admin posts back the checked boxes: here, the second row only.
                Dim post As New NameValueCollection
                post.Add("selection", "1")
                CType(editor.EditorControl, IPostBackDataHandler).LoadPostData("selection", post)
                editor.EndEdit()
                Console.Write(name & " after the post:")
                For Each field As SapField In CType(prop.GetValue(rep), IEnumerable)
                    Console.Write(" " & field.ID)
                Next
                Console.WriteLine()
            Catch ex As QUALERA.License.LicenseException
                Console.WriteLine(name & ": " & ex.Message)
            End Try
        Next

        If Array.IndexOf(args, "web") < 0 Then
            Dim window As New Form
            window.Text = "SAP Replicator " & rep.ID
            Dim grid As New PropertyGrid
            grid.Dock = DockStyle.Fill
            grid.SelectedObject = rep
            window.Controls.Add(grid)
            Application.Run(window)
        End If
    End Sub

End Module
