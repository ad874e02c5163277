''' <summary>
''' Each test goes through frmProgrammer as the program joins it, with the driver's calls going
''' to the stand-in from stubs/. The tests of one class run one at a time, as they share the
''' driver module's state and My.Settings.
''' </summary>
Public Class ProgrammerTests
    Private ReadOnly Settings As My.MySettings = My.MySettings.Default
    Private ProgressSeen As Boolean

    ''' <summary>
    ''' Runs click and answers the modal dialogs it opens as a user would, from a timer on this
    ''' thread: a message box is read and closed; a file dialog gets fileName and Open once, or
    ''' Cancel when fileName is Nothing or it comes back. Returns the message box's text, and notes
    ''' in ProgressSeen whether the progress bar moved meanwhile.
    ''' </summary>
    Private Function Answer(ByVal form As frmProgrammer, ByVal click As Action, Optional ByVal fileName As String = Nothing) As String
        Dim message As String = Nothing
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                ProgressSeen = ProgressSeen OrElse form.pbSend.Visible AndAlso form.pbSend.Value > 0
                For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
                    Dim text = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    If text IsNot Nothing Then
                        message = text.GetValue(dialog)
                        dialog.Close()
                    ElseIf dialog IsNot form AndAlso fileName IsNot Nothing Then
                        GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form.ofdFirmware).Text = fileName
                        fileName = Nothing
                        CType(dialog.AcceptButton, Button).PerformClick()
                    ElseIf dialog IsNot form Then
                        CType(dialog.CancelButton, Button).PerformClick()
                    End If
                Next
            End Sub
        t.Start()
        click()
        t.Stop()
        Return message
    End Function

    Private Function NewBin(ByVal size As Integer) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "firmware-for-the-board", Guid.NewGuid().ToString() & ".bin")
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Dim data(size - 1) As Byte
        Dim random As New Random(size)
        random.NextBytes(data)
        File.WriteAllBytes(path, data)
        Return path
    End Function

    <Fact>
    Public Sub StartShowsSavedPathCutAfter50Characters()
        Settings.Firmware = "/home/user/firmware.bin"
        Using form As New frmProgrammer
            form.Show()
            Assert.Equal("/home/user/firmware.bin", form.lblFile.Text)
        End Using
        Settings.Firmware = "/home/user/projects/board/firmware/release/v1.2/main.bin"
        Using form As New frmProgrammer
            form.Show()
            Assert.Equal("/ho... projects/board/firmware/release/v1.2/main.bin", form.lblFile.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChooseFirmwareSavesAndShowsPathAndCancelKeepsIt()
        Dim path = NewBin(10)
        Settings.Firmware = ""
        Using form As New frmProgrammer
            form.Show()
            Answer(form, AddressOf form.btnFile.PerformClick, path)
            Assert.Equal(path, Settings.Firmware)
            Settings.Reload()
            Assert.Equal(path, Settings.Firmware)
            Assert.Equal(path.Substring(0, 3) & "... " & path.Substring(path.Length - 45), form.lblFile.Text)

            Answer(form, AddressOf form.btnFile.PerformClick)
            Assert.Equal(path, Settings.Firmware)
        End Using
    End Sub

    <Fact>
    Public Sub ProgrammingWritesTheFileToTheBoard()
        Dim flash = IO.Path.GetTempFileName()
        Settings.Firmware = NewBin(5000)
        Environment.SetEnvironmentVariable("FTDI_STUB_FLASH", flash)
        Using form As New frmProgrammer
            form.Show()
            Assert.Equal("Operacja zakończyła się sukcesem !", Answer(form, AddressOf form.btnWrite.PerformClick))
            Assert.True(ProgressSeen)
            Assert.False(form.pbSend.Visible)
        End Using
        Assert.Equal(File.ReadAllBytes(Settings.Firmware), File.ReadAllBytes(flash))
    End Sub

    <Theory>
    <InlineData(-1, "", "Nie wskazano pliku z firmware !")>
    <InlineData(0, "", "Wskazany plik nie istnieje !")>
    <InlineData(64532, "", "Zbyt długi plik !!!")>
    <InlineData(100, "FTDI_STUB_UNPLUGGED", "Nie wykryto urządzenia podłączonego przez USB !")>
    <InlineData(100, "FTDI_STUB_HELD", "Inna aplikacja komunikuje się z urządzeniem !")>
    <InlineData(100, "FTDI_STUB_FAIL_FT_ResetDevice", "Błąd komunikacji #1 !")>
    <InlineData(100, "FTDI_STUB_FAIL_FT_SetBitMode", "Błąd komunikacji !")>
    <InlineData(100, "FTDI_STUB_SILENT", "Błąd inicjalizacji #1 !")>
    Public Sub ProgrammingStopsWithTheFailedStepsMessage(ByVal size As Integer, ByVal fault As String, ByVal message As String)
        ' size -1: no file chosen; 0: a chosen file that is missing.
        Settings.Firmware = If(size < 0, "", If(size = 0, "/nonexistent/firmware.bin", NewBin(size)))
        If fault <> "" Then Environment.SetEnvironmentVariable(fault, "1")
        Try
            Using form As New frmProgrammer
                form.Show()
                Assert.Equal(message, Answer(form, AddressOf form.btnWrite.PerformClick))
            End Using
        Finally
            If fault <> "" Then Environment.SetEnvironmentVariable(fault, Nothing)
        End Try
        ' The device was left closed, so closing it again is refused.
        Assert.NotEqual(FT_OK, FT_Close(FT_Handle))
    End Sub
End Class
