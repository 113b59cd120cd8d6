' Runs the form end to end on temporary folders. Two files with one content must show as two rows
' on one colour, and a second search on a missing folder must clear those rows. Parallel test runs
' are turned off for the assembly, so these tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FormMainTests
    <Fact>
    Public Sub FindShowsTheCopiesOfOneContentOnOneColour()
        Dim root = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        For Each name In {"a", "b"}
            Directory.CreateDirectory(Path.Combine(root, name))
            File.WriteAllText(Path.Combine(root, name, "same.txt"), "one content")
        Next
        File.WriteAllText(Path.Combine(root, "a", "other.txt"), "another content")
        Try
            Using form As New FormMain
                form.Show()
                form.TextFolders.Text = root
                ' Each copy has its own creation time, which the grouping key would otherwise
                ' compare, so the two copies could fall into separate groups.
                form.CheckNotCompareFileDate.Checked = True
                form.ButtonFind.PerformClick()
                Dim rows = form.AdvTreeResult.Nodes
                ' other.txt has a different content, so only the two same.txt rows remain; sorting
                ' makes the check independent of scan order.
                Assert.Equal({Path.Combine(root, "a", "same.txt"), Path.Combine(root, "b", "same.txt")}, rows.Select(Function(n) n.Cells(1).Text).OrderBy(Function(s) s))
                Assert.Equal(rows(0).Style.BackColor, rows(1).Style.BackColor)

                form.TextFolders.Text = Path.Combine(root, "missing")
                form.ButtonFind.PerformClick()
                Assert.Empty(form.AdvTreeResult.Nodes)
            End Using
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub
End Class
