''' <summary>
''' These create the form, so they need a display (Xvfb where there is none). None reaches a
''' message box.
''' </summary>
Public Class FormTests

    <Fact>
    Public Sub TheFormIsCreatedWithItsIcon()
        ' The expected title carries the version string, so changing the form's version text means
        ' changing this assertion too.
        Using form As New HDPatch
            Assert.Equal("HDPatch v0.3.01", form.Text)
            Assert.NotNull(form.Icon)
        End Using
    End Sub

    <Fact>
    Public Sub PatchIFOFileWritesTheTitleBytesToIfoAndBup()
        Dim original() As Byte = Fill(1024, 7)
        ' The IFO and its BUP copy start identical (1024 bytes of 7), so one expected array checks
        ' both, and only offsets 532 to 534 may differ after the patch.
        Dim ifo As String = WriteFile("HV001I01.IFO", original)
        Dim bup As String = WriteFile("HV001I01.BUP", original)
        Dim expected() As Byte = CType(original.Clone(), Byte())
        expected(532) = 43
        expected(533) = 24
        expected(534) = 128

        Using form As New HDPatch
            ' PatchIFOFile reads its target from the dialog's FileName, so setting it here selects
            ' the EVO without showing the dialog.
            form.FileDialog.FileName = WriteFile("HV001T01.EVO", ProgramStream(1))
            ' The method is private, so it is reached by reflection, and anything it throws
            ' arrives wrapped in a TargetInvocationException, which is why the assertions below
            ' read InnerException.
            Dim patchIFO As MethodInfo = GetType(HDPatch).GetMethod("PatchIFOFile", BindingFlags.NonPublic Or BindingFlags.Instance)
            patchIFO.Invoke(form, Nothing)
            Assert.Equal(expected, File.ReadAllBytes(ifo))
            Assert.Equal(expected, File.ReadAllBytes(bup))

            ' With only the IFO left, the same call now fails.
            File.Delete(bup)
            Dim ex As Exception = Assert.Throws(Of TargetInvocationException)(Sub() patchIFO.Invoke(form, Nothing)).InnerException
            Assert.StartsWith("Can't find IFO/BUP files for HV001T01.EVO", ex.Message)

            ' Any other part of the title is refused and keeps its own bytes.
            Dim part2() As Byte = ProgramStream(1)
            form.FileDialog.FileName = WriteFile("HV001T02.EVO", part2)
            ex = Assert.Throws(Of TargetInvocationException)(Sub() patchIFO.Invoke(form, Nothing)).InnerException
            Assert.StartsWith("Can't find IFO/BUP files for HV001T02.EVO", ex.Message)
            ' The refused part must come back byte for byte as written.
            Assert.Equal(part2, File.ReadAllBytes(form.FileDialog.FileName))
        End Using
    End Sub

    <Fact>
    Public Sub PresetsFillTheFields()
        Using form As New HDPatch
            ' Reads the three preset-driven controls into strings so each menu click can be
            ' compared in one assertion.
            Dim fields = Function() New String() {form.tbVSize.Text, form.cbFrameRate.SelectedIndex.ToString(), form.cbFirstHeaderOnly.Checked.ToString()}
            form.mnu720pPre.PerformClick()
            Assert.Equal({"1080", "3", "True"}, fields())
            form.mnuFix1088.PerformClick()
            ' Fix1088 clears only the first-header box and keeps the size and frame rate of the
            ' preset before it.
            Assert.Equal({"1080", "3", "False"}, fields())
            form.mnu720pPost.PerformClick()
            Assert.Equal({"720", "6", "True"}, fields())
            form.mnuFix1088.PerformClick()
            form.mnu720pPostMPEG.PerformClick()
            ' 720pPostMPEG sets the box back to True after Fix1088 cleared it and gives the same
            ' three values as 720pPost.
            Assert.Equal({"720", "6", "True"}, fields())
        End Using
    End Sub

End Class
