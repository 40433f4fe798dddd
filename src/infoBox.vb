''' <summary>
''' Fills the About dialog's title and labels from the application's assembly information when it
''' loads, and closes it when OK is clicked.
''' </summary>
Public NotInheritable Class infoBox

    Private Sub infoBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Définissez le titre de la boîte de dialogue À propos.
        Dim ApplicationTitle As String
        ' An empty assembly title falls back to the assembly name without its extension, so the
        ' caption never reads just "À propos de ".
        If My.Application.Info.Title <> "" Then
            ApplicationTitle = My.Application.Info.Title
        Else
            ApplicationTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Text = String.Format("À propos de {0}", ApplicationTitle)

        ' Initialisez les libellés texte de la boîte de dialogue.
        Me.LabelProductName.Text = My.Application.Info.ProductName
        Me.LabelVersion.Text = String.Format("Version {0}", My.Application.Info.Version.ToString)
        Me.LabelCopyright.Text = My.Application.Info.Copyright
        Me.LabelCompanyName.Text = My.Application.Info.CompanyName
        Me.TextBoxDescription.Text = My.Application.Info.Description
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

End Class
