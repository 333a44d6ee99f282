''' <summary>
''' Shows the available versions as a searchable list of buttons, where clicking one writes its name
''' and link to a file, stores it as the selected version, closes this form and updates the main
''' form's label. When the window handle is created, the list is first built from the versions
''' already held, then rebuilt after an awaited update using the current search text. Every text
''' change in the search box rebuilds the list from the filtered result.
''' </summary>
Public Class VersionSelector
    Private Sub ReloadFromVersions(ByRef versionlist As List(Of VersionSelectorPublic.MinecraftVersion))
        ' The controls are copied with ToList first, because disposing a control removes it from
        ' the panel, and looping over the live collection would skip buttons.
        For Each oldButton As Control In FlowLayoutPanel1.Controls.Cast(Of Control)().ToList()
            oldButton.Dispose()
            oldButton.Font.Dispose()
        Next
        FlowLayoutPanel1.Controls.Clear()
        ' This value flips after each button, so rows alternate between two background image
        ' pairs, and the first row uses set 2.
        Dim offset As Boolean = False
        For Each v In versionlist
            Dim nButton As New Button
            nButton.Text = v.name
            AddHandler nButton.Click, Sub(sender, e)
                                          ' The file gets two lines, the name and then the link,
                                          ' separated by a line feed.
                                          System.IO.File.WriteAllText("Versions/SelectedVersion.txt", v.name & vbLf & v.link)
                                          VersionSelectorPublic.selectedVersion = v
                                          Me.Close()
                                          MainForm.SelectedVersionLabel.Text = "Selected version: " & v.name
                                      End Sub
            nButton.Size = New Point(Width - 40, 30)
            nButton.ForeColor = Color.FromArgb(255, 255, 255, 255)
            nButton.Font = New Font("Century Gothic", 14, FontStyle.Regular)
            nButton.FlatStyle = FlatStyle.Flat
            nButton.BackgroundImageLayout = ImageLayout.Stretch
            nButton.FlatAppearance.BorderSize = 0
            ' A transparent hover colour stops the flat style from painting over the image, and
            ' the hover effect comes from the MouseEnter and MouseLeave image swaps instead.
            nButton.FlatAppearance.MouseOverBackColor = Color.Transparent

            If offset Then
                nButton.BackgroundImage = My.Resources.VersionListButton1
                ' The sender is an Object, so BackgroundImage is found at run time through late
                ' binding.
                AddHandler nButton.MouseEnter, Sub(sender, e) sender.BackgroundImage = My.Resources.VersionListButton1HL
                AddHandler nButton.MouseLeave, Sub(sender, e) sender.BackgroundImage = My.Resources.VersionListButton1
            Else
                nButton.BackgroundImage = My.Resources.VersionListButton2
                AddHandler nButton.MouseEnter, Sub(sender, e) sender.BackgroundImage = My.Resources.VersionListButton2HL
                AddHandler nButton.MouseLeave, Sub(sender, e) sender.BackgroundImage = My.Resources.VersionListButton2
            End If


            offset = Not offset
            FlowLayoutPanel1.Controls.Add(nButton)
        Next
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        ReloadFromVersions(VersionSelectorPublic.SortVersions(TextBox1.Text))
    End Sub

    Private Sub TextBox1_Click(sender As Object, e As EventArgs) Handles TextBox1.Click
        ' Only the exact placeholder is cleared, so text the user typed stays.
        If TextBox1.Text = "Search..." Then TextBox1.Text = ""
    End Sub


    Private Sub TextBox1_Leave(sender As Object, e As EventArgs) Handles TextBox1.Leave
        If TextBox1.Text = "" Then TextBox1.Text = "Search..."
    End Sub


    Private Async Sub VersionSelector_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        Me.Text = "Loading Versions..."
        TextBox1.Select()
        ' Setting the text raises TextChanged, which already rebuilds the list once from the
        ' SortVersions result.
        TextBox1.Text = "Search..."
        ReloadFromVersions(VersionSelectorPublic.minecraftVersions)
        Await VersionSelectorPublic.UpdateVersionList()
        ' Rebuilding with the current text keeps any search the user typed while the update was
        ' awaited.
        ReloadFromVersions(VersionSelectorPublic.SortVersions(TextBox1.Text))
        Me.Text = "Version Selector"
    End Sub

End Class
