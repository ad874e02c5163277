' Lets the user pick a .bin firmware image and writes it to a device attached through an FTDI USB
' serial adapter, using the D2XX FT_ calls. The path lives in My.Settings.Firmware. btnWrite_Click
' reads the file into Firmware and then runs, in order: FtdiInit opens FT_Handle, SetReset changes
' the bit mode, CpuInit does a byte handshake, SendLen announces the size, and SendFirmware sends
' the image. Outgoing packets start with &HAA and end with the 16-bit sum that AddCrc appends, and
' replies are checked the same way. Everything runs on the UI thread, polling with Stopwatch
' limits and Application.DoEvents so the progress timer keeps animating.
Imports System.IO
Public Class frmProgrammer
    ''' <summary>
    ''' Whole file image, filled by btnWrite_Click; SendLen and SendFirmware read it, so they must
    ''' run after it is loaded.
    ''' </summary>
    Dim Firmware As Byte()
    Private Sub frmProgrammer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If My.Settings.Firmware.Length > 50 Then
            ' Paths over 50 characters keep the first 3 and last 45 characters: a 60-character
            ' path shows as 52 characters, with "... " in between.
            lblFile.Text = My.Settings.Firmware.Substring(0, 3) & "... " & My.Settings.Firmware.Substring(My.Settings.Firmware.Length - 45)
        Else
            lblFile.Text = My.Settings.Firmware
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub btnFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFile.Click
        ofdFirmware.Filter = "Firmware Files (*.bin)|*.bin"
        If ofdFirmware.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Saved immediately so the chosen file is shown again by frmProgrammer_Load on the
            ' next start.
            My.Settings.Firmware = ofdFirmware.FileName
            My.Settings.Save()
            If ofdFirmware.FileName.Length > 50 Then
                lblFile.Text = ofdFirmware.FileName.Substring(0, 3) & "... " & ofdFirmware.FileName.Substring(ofdFirmware.FileName.Length - 45)
            Else
                lblFile.Text = ofdFirmware.FileName
            End If

        End If
    End Sub

    Private Sub btnWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWrite.Click
        If My.Settings.Firmware = "" Then
            MsgBox("Nie wskazano pliku z firmware !", MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        End If
        If Not File.Exists(My.Settings.Firmware) Then
            MsgBox("Wskazany plik nie istnieje !", MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        End If
        Firmware = IO.File.ReadAllBytes(My.Settings.Firmware)
        ' The packet length field in SendFirmware is Firmware.Length + 4. Keeping it at or below
        ' 64535 means its high byte, at most 252, fits in a Byte, so files over 64531 bytes are
        ' refused.
        If Firmware.Length + 4 > 64535 Then
            MsgBox("Zbyt długi plik !!!", MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        End If

        ' A return of 0 falls through. On -1 and -2 no handle is left open; on -3 the open itself
        ' failed.
        Select Case FtdiInit()
            Case -1
                MsgBox("Nie wykryto urządzenia podłączonego przez USB !", MsgBoxStyle.Critical, Me.Text)
                Exit Sub
            Case -2
                MsgBox("Błąd komunikacji #1 !", MsgBoxStyle.Critical, Me.Text)
                Exit Sub
            Case -3
                MsgBox("Inna aplikacja komunikuje się z urządzeniem !", MsgBoxStyle.Critical, Me.Text)
                Exit Sub
        End Select
        ' From here FtdiInit has opened FT_Handle, so every exit closes it and hides the progress
        ' bar.
        ShowProgress()
        If Not SetReset() Then
            MsgBox("Błąd komunikacji !", MsgBoxStyle.Critical, Me.Text)
            FT_Close(FT_Handle)
            HideProgress()
            Exit Sub
        End If
        ' Short pause between the reset sequence and the first handshake byte.
        Sleep(50)
        If Not CpuInit() Then
            MsgBox("Błąd inicjalizacji #1 !", MsgBoxStyle.Critical, Me.Text)
            FT_Close(FT_Handle)
            HideProgress()
            Exit Sub
        End If
        If Not SendLen() Then
            MsgBox("Błąd inicjalizacji #2 !", MsgBoxStyle.Critical, Me.Text)
            FT_Close(FT_Handle)
            HideProgress()
            Exit Sub
        End If
        If Not SendFirmware() Then
            MsgBox("Błąd komunikacji #2 !", MsgBoxStyle.Critical, Me.Text)
            FT_Close(FT_Handle)
            HideProgress()
            Exit Sub
        End If
        FT_Close(FT_Handle)
        HideProgress()
        MsgBox("Operacja zakończyła się sukcesem !", MsgBoxStyle.Information, Me.Text)

    End Sub
    ''' <summary>
    ''' Returns 0 on success with FT_Handle open, -1 when no device is present, -2 on a driver call
    ''' failure, and -3 when the open fails. Only device index 0 is used.
    ''' </summary>
    Private Function FtdiInit() As Integer
        Dim DevCount, DevNr As Integer
        Dim DevInfo As String
        Dim StatusFTDI As String = vbNullChar
        FT_Status = FT_GetNumberOfDevices(DevCount, StatusFTDI, &H80000000)
        If FT_Status <> FT_OK Then
            Return -2
        End If
        If DevCount = 0 Then
            Return -1
        End If

        DevNr = 0
        ' The driver writes a null-terminated string into this pre-sized buffer. Left then keeps
        ' the text before the first Chr(0).
        DevInfo = Space(16)
        FT_Status = FT_GetDeviceString(DevNr, DevInfo, &H40000001)
        If FT_Status <> FT_OK Then
            Return -2
        End If
        FT_Serial_Number = Microsoft.VisualBasic.Left(DevInfo, InStr(1, DevInfo, Chr(0), CompareMethod.Binary) - 1)
        DevInfo = Space(64)
        FT_Status = FT_GetDeviceString(DevNr, DevInfo, &H40000002)
        If FT_Status <> FT_OK Then
            Return -2
        End If
        FT_Description = Microsoft.VisualBasic.Left(DevInfo, InStr(1, DevInfo, Chr(0), CompareMethod.Binary) - 1)

        ' The device is opened by the description just read, not by index. Every failure after
        ' this line closes FT_Handle before returning.
        FT_Status = FT_OpenByDescription(FT_Description, FT_OPEN_BY_DESCRIPTION, FT_Handle)
        If FT_Status <> FT_OK Then
            Return -3
        End If

        FT_Status = FT_ResetDevice(FT_Handle)
        If FT_Status <> FT_OK Then
            FT_Close(FT_Handle)
            Return -2
        End If

        FT_Status = FT_Purge(FT_Handle, 3)
        If FT_Status <> FT_OK Then
            FT_Close(FT_Handle)
            Return -2
        End If

        FT_Status = FT_SetBaudRate(FT_Handle, 115200)
        If FT_Status <> FT_OK Then
            FT_Close(FT_Handle)
            Return -2
        End If

        FT_Status = FT_SetDataCharacteristics(FT_Handle, FT_BITS_8, FT_STOP_BITS_1, FT_PARITY_NONE)
        If FT_Status <> FT_OK Then
            FT_Close(FT_Handle)
            Return -2
        End If

        FT_Status = FT_SetFlowControl(FT_Handle, &H100, 0, 0)
        If FT_Status <> FT_OK Then
            FT_Close(FT_Handle)
            Return -2
        End If

        FT_Status = FT_SetRts(FT_Handle)
        If FT_Status <> FT_OK Then
            FT_Close(FT_Handle)
            Return -2
        End If

        FT_Status = FT_SetDtr(FT_Handle)
        If FT_Status <> FT_OK Then
            FT_Close(FT_Handle)
            Return -2
        End If

        ' Gives the line settings time to take effect before the caller continues.
        Sleep(100)
        Return 0
    End Function
    ''' <summary>
    ''' Sets bit mode &amp;H20 with value &amp;H60, holds it for 500 ms, then sets &amp;H66. The
    ''' wait pumps messages instead of sleeping so the form stays responsive.
    ''' </summary>
    Private Function SetReset() As Boolean
        Dim sw As New Stopwatch

        FT_Status = FT_SetBitMode(FT_Handle, &H60, &H20)
        If FT_Status <> FT_OK Then
            Return False
        End If
        sw.Start()
        While sw.ElapsedMilliseconds < 500
            Application.DoEvents()
        End While


        FT_Status = FT_SetBitMode(FT_Handle, &H66, &H20)
        If FT_Status <> FT_OK Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Empties the receive queue, then sends &amp;HB5 up to 12 times, waiting up to 20 ms each time
    ''' for any reply. After that it sends &amp;HCC &amp;H08 and expects exactly &amp;H5B &amp;H08
    ''' back within 100 ms.
    ''' </summary>
    Private Function CpuInit() As Boolean
        Dim RxBuffer(100) As Byte
        Dim RxBytes, TxBytes As Integer
        Dim i As Integer
        Dim sw As New Stopwatch
        'Clear Input buffer
        FT_Status = FT_GetQueueStatus(FT_Handle, FT_RxQ_Bytes)
        If FT_Status <> FT_OK Then
            MsgBox("1")
            Return False
        End If
        If FT_RxQ_Bytes > 0 Then
            FT_Status = FT_Read_Bytes(FT_Handle, RxBuffer(0), FT_RxQ_Bytes, RxBytes)
            If FT_Status <> FT_OK Then
                MsgBox("2")
                Return False
            End If
        End If
        For i = 1 To 12
            ' RxBuffer(0) serves as both the transmit byte and the received byte. If nothing
            ' arrives, it still holds &HB5, the test below fails, and the next attempt runs.
            RxBuffer(0) = &HB5
            FT_Status = FT_Write_Bytes(FT_Handle, RxBuffer(0), 1, TxBytes)
            If FT_Status <> FT_OK Then
                Return False
            End If
            sw.Restart()
            While sw.ElapsedMilliseconds < 20
                Application.DoEvents()
                FT_Status = FT_GetQueueStatus(FT_Handle, FT_RxQ_Bytes)
                If FT_Status <> FT_OK Then
                    Return False
                End If
                If FT_RxQ_Bytes > 0 Then
                    FT_Status = FT_Read_Bytes(FT_Handle, RxBuffer(0), FT_RxQ_Bytes, RxBytes)
                    If FT_Status <> FT_OK Then
                        Return False
                    End If
                    Exit While
                End If
            End While
            If RxBuffer(0) = &H5B Then
                Exit For
            End If
        Next
        ' A VB For loop that finishes without Exit For leaves i at 13, so this means all 12
        ' attempts went unanswered.
        If i > 12 Then
            Return False
        End If
        'Start partition
        RxBuffer(0) = &HCC
        RxBuffer(1) = &H8
        FT_Status = FT_Write_Bytes(FT_Handle, RxBuffer(0), 2, TxBytes)
        If FT_Status <> FT_OK Then
            Return False
        End If
        sw.Restart()
        While sw.ElapsedMilliseconds < 100
            FT_Status = FT_GetQueueStatus(FT_Handle, FT_RxQ_Bytes)
            If FT_Status <> FT_OK Then
                Return False
            End If
            ' The reply is read only once exactly 2 bytes are queued; any other count keeps
            ' polling until the 100 ms run out.
            If FT_RxQ_Bytes = 2 Then
                FT_Status = FT_Read_Bytes(FT_Handle, RxBuffer(0), FT_RxQ_Bytes, RxBytes)
                If FT_Status <> FT_OK Then
                    Return False
                End If
                If RxBuffer(0) = &H5B And RxBuffer(1) = &H8 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Application.DoEvents()
            End If
        End While
        Return False

    End Function
    ''' <summary>
    ''' Sends a 12-byte header whose last two bytes are the firmware length, high byte first; AddCrc
    ''' makes it 14 bytes. A length of 1000 gives &amp;H03 &amp;HE8, and the bytes at indexes 1 to
    ''' 11 sum to 334 = &amp;H014E, so &amp;H01 &amp;H4E is appended.
    ''' </summary>
    Private Function SendLen() As Boolean
        Dim Buffer(11) As Byte
        Dim RxBytes, TxBytes As Integer
        Dim i, s As UInteger
        Dim sw As New Stopwatch
        Buffer(0) = &HAA
        Buffer(1) = &H1
        Buffer(2) = 0
        Buffer(3) = &H8
        Buffer(4) = &H33
        Buffer(5) = &H22
        Buffer(6) = &H4
        Buffer(7) = &H1
        Buffer(8) = 0
        Buffer(9) = 0
        Buffer(10) = Firmware.Length >> 8 And &HFF
        Buffer(11) = Firmware.Length And &HFF

        AddCrc(Buffer)

        FT_Status = FT_Write_Bytes(FT_Handle, Buffer(0), Buffer.Length, TxBytes)
        If FT_Status <> FT_OK Then
            Return False
        End If
        sw.Start()
        While sw.ElapsedMilliseconds < 100
            FT_Status = FT_GetQueueStatus(FT_Handle, FT_RxQ_Bytes)
            If FT_Status <> FT_OK Then
                Return False
            End If

            ' A reply needs at least 7 bytes: &HAA, four bytes, and their 16-bit sum stored high
            ' byte first in bytes 5 and 6.
            If FT_RxQ_Bytes >= 7 Then

                FT_Status = FT_Read_Bytes(FT_Handle, Buffer(0), FT_RxQ_Bytes, RxBytes)

                If FT_Status <> FT_OK Then
                    Return False
                End If

                If Buffer(0) <> &HAA Then
                    Return False
                End If
                s = 0
                For i = 1 To 4
                    s = s + Buffer(i)
                Next
                s = s And &HFFFFUL

                If (CUInt(Buffer(5)) << 8) + Buffer(6) <> s Then
                    Return False
                End If
                Return True


            End If
            Application.DoEvents()
        End While
        Return False
    End Function
    Private Function SendFirmware() As Boolean
        ' The upper bound Length + 7 gives Length + 8 elements: an 8-byte header followed by the
        ' image. AddCrc then grows it by 2.
        Dim Buffer(Firmware.Length + 7) As Byte
        Dim RxBytes, TxBytes As Integer
        Dim i, s As UInteger
        Dim sw As New Stopwatch
        Buffer(0) = &HAA
        Buffer(1) = &H3
        ' For 1000 firmware bytes the field is 1004 = &H03EC, so bytes 2 and 3 are &H03 and &HEC.
        Buffer(2) = (Firmware.Length + 4) >> 8
        Buffer(3) = (Firmware.Length + 4) And &HFF
        Buffer(4) = 0
        Buffer(5) = 0
        Buffer(6) = 0
        Buffer(7) = 0

        System.Array.Copy(Firmware, 0, Buffer, 8, Firmware.Length)

        AddCrc(Buffer)

        FT_Status = FT_Write_Bytes(FT_Handle, Buffer(0), Buffer.Length, TxBytes)
        If FT_Status <> FT_OK Then
            Return False
        End If
        sw.Start()
        ' The 3-second limit allows for the device taking longer to answer after receiving the
        ' full image.
        While sw.ElapsedMilliseconds < 3000
            FT_Status = FT_GetQueueStatus(FT_Handle, FT_RxQ_Bytes)
            If FT_Status <> FT_OK Then
                Return False
            End If

            ' The acknowledgement must be at least 11 bytes, with &HAA and &H04 first. The sum of
            ' bytes 1 to 8 must match bytes 9 and 10, high byte first.
            If FT_RxQ_Bytes >= 11 Then

                FT_Status = FT_Read_Bytes(FT_Handle, Buffer(0), FT_RxQ_Bytes, RxBytes)

                If FT_Status <> FT_OK Then
                    Return False
                End If

                If Buffer(0) <> &HAA Then
                    Return False
                End If
                If Buffer(1) <> &H4 Then
                    Return False
                End If
                s = 0
                For i = 1 To 8
                    s = s + Buffer(i)
                Next
                s = s And &HFFFFUL

                If (CUInt(Buffer(9)) << 8) + Buffer(10) <> s Then
                    Return False
                End If

                'Send end of operation
                Buffer(0) = &HAA
                Buffer(1) = &H5
                Buffer(2) = &H0
                Buffer(3) = &H0
                Buffer(4) = &H0
                Buffer(5) = &H5
                FT_Status = FT_Write_Bytes(FT_Handle, Buffer(0), 6, TxBytes)
                If FT_Status <> FT_OK Then
                    Return False
                End If
                Debug.Print("Koniec !!!")
                Return True

            End If
            Application.DoEvents()
        End While
        Return False

    End Function
    ''' <summary>
    ''' Sums every byte except index 0, keeping the total within 16 bits after each addition. It
    ''' then grows the array by two and stores the sum high byte first. ByRef is required because
    ''' ReDim Preserve makes a new array that the caller must receive.
    ''' </summary>
    Private Sub AddCrc(ByRef b() As Byte)
        Dim Suma As UInteger
        Dim i, LenBuffer As UInteger
        LenBuffer = b.Length - 1
        For i = 1 To b.Length - 1
            Suma += b(i)
            Suma = Suma And &HFFFFUL
        Next
        ReDim Preserve b(LenBuffer + 2)
        b(LenBuffer + 1) = Suma >> 8
        b(LenBuffer + 2) = Suma And &HFFUL
    End Sub

    ''' <summary>
    ''' Makes an endless animation, not a real measure of progress: 0, 5, ..., 100, then back to 0.
    ''' </summary>
    Private Sub timProgress_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timProgress.Tick
        If pbSend.Value < 100 Then
            pbSend.Value = pbSend.Value + 5
        Else
            pbSend.Value = 0
        End If
    End Sub
    ''' <summary>
    ''' Called only after FtdiInit succeeds; btnWrite_Click calls HideProgress on every later exit.
    ''' </summary>
    Private Sub ShowProgress()
        pbSend.Value = 0
        pbSend.Visible = True
        timProgress.Enabled = True
    End Sub
    Private Sub HideProgress()
        pbSend.Visible = False
        timProgress.Enabled = False
    End Sub
End Class
