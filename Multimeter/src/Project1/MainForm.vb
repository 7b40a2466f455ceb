' Reads voltage and current samples from a serial-port device or from a .kui file, filters them
' into 500-slot ring buffers and plots volts, amps, ohms and watts. Connect either loads a file
' into a byte stream that the TimeOut timer replays, or opens the port through the MSComm control
' and reads twelve calibration bytes. Start then begins the timed replay or sends the start
' request to the device. Received text arrives in MSComm1_OnComm, which passes it to ProcessData
' while transferactive is set and to ProcessCommand otherwise. ProcessData writes the shared
' Histpointer ring, and FillAnzeigen, FillCalibrate, CalcAvgAD and the save code read that ring
' back oldest first. In file mode the TimeOut timer is the replay clock; in port mode it is a 200
' ms reply timeout.
Imports MSCommLib
Imports System.IO
Imports System.Text

Namespace Project1
Public Class MainForm

    ''' <summary>
    ''' WithEvents lets MSComm1_OnComm receive the control's events. Connect sets the port number,
    ''' settings and receive threshold before it opens the port.
    ''' </summary>
    Public WithEvents MSComm1 As New MSCommLib.MSComm

    ''' <summary>
    ''' Decides where MSComm1_OnComm sends received text. When True, the text is treated as an
    ''' 8-byte sample for ProcessData; when False, it is treated as a command reply for
    ''' ProcessCommand. ProcessCommand sets it after the start reply, and StopTransfer clears it at
    ''' once.
    ''' </summary>
    Public transferactive As Boolean
    ''' <summary>
    ''' Set only by B_Calibrate_Click. While it is True, received samples are stored without
    ''' filtering, and the display timer draws FillCalibrate instead of FillAnzeigen.
    ''' </summary>
    Public calibrate As Boolean
    ''' <summary>
    ''' Identifies the request that is waiting for a reply, as read by ProcessCommand: 0 start, 1
    ''' stop, 2 read, 3 write. StartTransfer, StopTransfer, ReadFromPIC and WriteToPIC set these
    ''' values in that order.
    ''' </summary>
    Public PICcommand As Byte
    ''' <summary>
    ''' Holds the value the first reply byte must match, or -1 to accept any byte. After a read or
    ''' write reply it holds the reply byte, and TimeOut_Tick sets it back to -1 when no reply
    ''' arrives.
    ''' </summary>
    Public PICreturn As Integer
    ''' <summary>
    ''' Ring length of the history buffers. The arrays use HistSize as their upper bound, which
    ''' gives 501 slots, but every index wraps at HistSize, so slot 500 is never used.
    ''' </summary>
    Const HistSize As Integer = 500
    ''' <summary>
    ''' Number of newest samples that the calibration plot shows and that CalcAvgAD averages. The
    ''' window arithmetic assumes this value stays below HistSize.
    ''' </summary>
    Const CalSize As Integer = 100
    ''' <summary>
    ''' Width given to the four plot boxes at load. It equals HistSize, so each sample gets about
    ''' one pixel column.
    ''' </summary>
    Const AnzWidth As Integer = 500
    ''' <summary>
    ''' FillAnzeigen uses the UH conversion unless the result is at or below this value, in which
    ''' case it recomputes from UL. ISwitch does the same for IH and IL.
    ''' </summary>
    Const USwitch As Double = 5.5 ' Schaltschwelle Spannungsteiler in V
    Const ISwitch As Double = 0.45 ' Schaltschwelle Strommessung in A

    ' Kalibrierungskoeffizienten
    Public VHStg As Integer
    ''' <summary>
    ''' Each Stg/Off pair converts a raw reading: (raw*Stg/256 + Off) / 2 / 100 gives volts, and / 2
    ''' / 1000 gives amps, as in FillAnzeigen. The values come from the device in Connect or from a
    ''' file header, and B_Save_Click writes them back.
    ''' </summary>
    Public VHOff As Integer
    Public VLStg As Integer
    Public VLOff As Integer
    Public IHStg As Integer
    Public IHOff As Integer
    Public ILStg As Integer
    Public ILOff As Integer

    ''' <summary>
    ''' Highest index of the filter rings, so each ring holds 20 samples. It is also the slider
    ''' maximum, so at most 19 older samples are averaged with the newest one.
    ''' </summary>
    Const MaxFilt As Byte = 19 ' Filter maximal 20 Elemente, in 0..19
    ''' <summary>
    ''' Selects the raw channel that FillCalibrate and CalcAvgAD read: 0 means UH, 1 means UL, 2
    ''' means IH, and any other value means IL.
    ''' </summary>
    Public CalWert As Byte ' Byte für die bei der Kalmibrierung ausgegebenen Bit
    ''' <summary>
    ''' Ring buffers of stored raw readings, indexed by Histpointer. All four buffers advance
    ''' together, one slot per sample.
    ''' </summary>
    Private UH() As UInt16 ' Historischer Puffer der gemessenen Werte, gefiltert 
    Private UL() As UInt16
    Private IH() As UInt16
    Private IL() As UInt16
    ''' <summary>
    ''' Becomes True when a reply or a timeout ends a ReadFromPIC or WriteToPIC wait; both methods
    ''' loop until it changes.
    ''' </summary>
    Private received As Boolean
    ''' <summary>
    ''' Index of the newest sample in the history rings. Readers start at Histpointer+1 so that they
    ''' walk the ring oldest first.
    ''' </summary>
    Private Histpointer As Integer
    ''' <summary>
    ''' Unfiltered raw readings used for the moving average. They are indexed by Filtpointer, which
    ''' wraps after index MaxFilt.
    ''' </summary>
    Private UHf(MaxFilt) As UInt16 ' Filterpuffer für die gemessenen Werte
    Private ULf(MaxFilt) As UInt16
    Private IHf(MaxFilt) As UInt16
    Private ILf(MaxFilt) As UInt16
    Private Filtpointer As Integer
    ''' <summary>
    ''' Raw bytes from the data section of a loaded file. TimeOut_Tick replays them 8 at a time;
    ''' fspointer is the next byte to send and wraps to 0 at the end of the array.
    ''' </summary>
    Private fstream() As Byte
    Private fspointer As Integer

    ''' <summary>
    ''' Sets the idle state, in which only Connect and the file actions are usable. The history
    ''' arrays are allocated here, so ProcessData and the file loaders depend on this handler having
    ''' run first.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FillCOMPortList()
        C_COMPorts.Enabled = True
        B_Connect.Text = "Connect"
        B_Connect.Enabled = True
        N_SampleRate.Enabled = True
        B_Start.Text = "Start"
        B_Start.Enabled = False
        S_Filter.Enabled = True
        S_Filter.Maximum = MaxFilt
        B_Load.Enabled = True
        B_Save.Enabled = True
        B_Calibrate.Enabled = True
        TimeOut.Enabled = False
        TimeDispUpd.Enabled = False
        transferactive = False
        calibrate = False

        ' ReDim creates fresh zero-filled arrays, so plots drawn before any data arrives show flat
        ' lines.
        ReDim UH(HistSize)
        ReDim UL(HistSize)
        ReDim IH(HistSize)
        ReDim IL(HistSize)
        Histpointer = 0
        Filtpointer = 0
        P_U.Width = AnzWidth
        P_I.Width = AnzWidth
        P_R.Width = AnzWidth
        P_P.Width = AnzWidth
    End Sub

    Private Sub B_Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Connect.Click
        ' The button caption also records the connection state; Connect and Disconnect switch it.
        If B_Connect.Text = "Connect" Then
            Connect()
        Else
            Disconnect()
        End If
    End Sub

    Private Sub N_SampleRate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles N_SampleRate.ValueChanged
        ' Frequenz berechnen
        Dim freq As Single
        ' The control's value is also used as a timer interval in milliseconds, so it is the
        ' sample period. For example, 50 gives 1/50*1000 = 20.00.
        freq = 1 / N_SampleRate.Value * 1000
        L_Freq.Text = freq.ToString("F2")
    End Sub

    Private Sub B_Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Start.Click
        If B_Start.Text = "Start" Then
            B_Start.Text = "Stop"

            ' Index 0 is the File entry that FillCOMPortList adds. In file mode the TimeOut timer
            ' becomes the sample clock and feeds one record to ProcessData every N_SampleRate
            ' milliseconds.
            If C_COMPorts.SelectedIndex = 0 Then ' Input from File
                TimeOut.Interval = N_SampleRate.Value
                TimeOut.Enabled = True
                TimeDispUpd.Enabled = True
                B_Connect.Enabled = False
                N_SampleRate.Enabled = False
                B_Load.Enabled = False
                B_Save.Enabled = False
            Else
                ' In port mode the period is sent in units of 20 ms, so 100 ms gives rate 5. The
                ' controls are locked only later, when ProcessCommand receives the device's reply.
                StartTransfer(N_SampleRate.Value / 20) ' In 20ms Einheiten
            End If
        Else
            B_Start.Text = "Start"

            If C_COMPorts.SelectedIndex = 0 Then ' Input from File
                TimeOut.Enabled = False
                TimeDispUpd.Enabled = False
                B_Connect.Enabled = True
                N_SampleRate.Enabled = True
                B_Load.Enabled = True
                B_Save.Enabled = True
            Else
                ' The controls are re-enabled only after the device replies, in case 1 of
                ' ProcessCommand.
                StopTransfer()
            End If
        End If
    End Sub

    Private Sub S_Filter_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles S_Filter.Scroll
        L_Filter.Text = "Filter " & S_Filter.Value.ToString
    End Sub

    ''' <summary>
    ''' Loads a whole .kui file straight into the history rings for viewing, with no replay. The
    ''' layout is one header line that is skipped, eight coefficient lines in VH, VL, IH, IL order,
    ''' and then records of eight characters with each value stored high byte first.
    ''' </summary>
    Private Sub B_Load_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Load.Click
        Dim filename As String = ""
        Dim cnt As Integer
        Dim dbuf(0 To 8) As Char
        Dim fs As StreamReader

        With OpenFileDialog
            .Filter = "UI-Messer Files (*.kui)|*.kui"
            .FilterIndex = 1
            .Title = "UI-Messer File laden"
            .FileName = ""
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                filename = .FileName
            End If
        End With

        ' An empty name means the dialog was cancelled, and nothing changes.
        If Len(filename) > 0 Then
            Try
                fs = New StreamReader(filename)
            Catch
                MsgBox("Ladefehler", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Fehler")
                Exit Sub
            End Try

            Try
                fs.BaseStream.Seek(0, SeekOrigin.Begin)
                fs.ReadLine()
                ' Each line is converted to Integer implicitly. A non-numeric line throws, and the
                ' Lesefehler handler below catches it.
                VHStg = fs.ReadLine()
                VHOff = fs.ReadLine()
                VLStg = fs.ReadLine()
                VLOff = fs.ReadLine()
                IHStg = fs.ReadLine()
                IHOff = fs.ReadLine()
                ILStg = fs.ReadLine()
                ILOff = fs.ReadLine()

                ' Reads at most HistSize records. If the file ends earlier, the remaining slots
                ' keep their previous contents.
                For cnt = 0 To HistSize - 1
                    If fs.EndOfStream Then Exit For
                    fs.Read(dbuf, 0, 8)
                    ' Two characters form one 16-bit value; for example, codes 3 and 232 give
                    ' 3*256+232 = 1000.
                    UH(cnt) = Asc(dbuf(0)) * 256 + Asc(dbuf(1))
                    UL(cnt) = Asc(dbuf(2)) * 256 + Asc(dbuf(3))
                    IH(cnt) = Asc(dbuf(4)) * 256 + Asc(dbuf(5))
                    IL(cnt) = Asc(dbuf(6)) * 256 + Asc(dbuf(7))
                Next

                fs.Close()
                ' The last slot, so the next index wraps to 0 and drawing and saving start at the
                ' first record read.
                Histpointer = HistSize - 1
                ' Draws immediately because the display timer is off whenever the Load button is
                ' enabled.
                FillAnzeigen()
            Catch
                MsgBox("Lesefehler", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Fehler")
                fs.Close()
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the coefficients and all 500 history slots, oldest first, in the layout that
    ''' B_Load_Click and Connect read. The test branch runs only when test is set to True by hand;
    ''' it writes Testfile.kui with fixed coefficients and synthetic sine data.
    ''' </summary>
    Private Sub B_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Save.Click
        Dim test As Boolean = False
        If test Then ' ## Testfile
            Dim tmpVHStg As Int32 = 2255
            Dim tmpVHOff As Int32 = -1
            Dim tmpVLStg As Int32 = 301
            Dim tmpVLOff As Int32 = 0
            Dim tmpIHStg As Int32 = 2563
            Dim tmpIHOff As Int32 = -1
            Dim tmpILStg As Int32 = 256
            Dim tmpILOff As Int32 = 0
            Dim ADint As UInt16
            Dim ADbyte1 As Byte
            Dim ADbyte2 As Byte
            Dim tmp As Double

            Dim filename As String = ""
            Dim fs As FileStream
            Dim sw As StreamWriter
            Dim cnt As Integer

            filename = "Testfile.kui"
            fs = New FileStream(filename, FileMode.Create)
            sw = New StreamWriter(fs)
            sw.BaseStream.Seek(0, SeekOrigin.Begin) ' ## Position von Anfang
            sw.WriteLine("1.0:KUI-UI-Messer File")
            sw.WriteLine(tmpVHStg.ToString)
            sw.WriteLine(tmpVHOff.ToString)
            sw.WriteLine(tmpVLStg.ToString)
            sw.WriteLine(tmpVLOff.ToString)
            sw.WriteLine(tmpIHStg.ToString)
            sw.WriteLine(tmpIHOff.ToString)
            sw.WriteLine(tmpILStg.ToString)
            sw.WriteLine(tmpILOff.ToString)

            For cnt = 0 To 499
                ' Produces a synthetic voltage from 0 to 20 with four periods over 500 samples.
                ' The next line inverts the FillAnzeigen formula; for example, tmp = 10 gives
                ' (2000+1)*256/2255, about 227.
                tmp = 10 * Math.Sin(2 * Math.PI * 4 * cnt / 500) + 10
                ADint = (tmp * 2 * 100 - tmpVHOff) * 256 / tmpVHStg
                ' Splits the 16-bit value into a high byte and a low byte; for example, 1000 gives
                ' 3 and 232.
                ADbyte1 = ADint \ 256
                ADbyte2 = ADint - ADbyte1 * 256
                sw.Write(Chr(ADbyte1))
                sw.Write(Chr(ADbyte2))

                ADint = (tmp * 2 * 100 - tmpVLOff) * 256 / tmpVLStg
                ADbyte1 = ADint \ 256
                ADbyte2 = ADint - ADbyte1 * 256
                sw.Write(Chr(ADbyte1))
                sw.Write(Chr(ADbyte2))

                ' Produces a synthetic current from 0 to 4 with six periods. It is encoded with
                ' the current coefficients and the 2*1000 scale that FillAnzeigen divides out
                ' again.
                tmp = 2 * Math.Sin(2 * Math.PI * 6 * cnt / 500) + 2
                ADint = (tmp * 2 * 1000 - tmpIHOff) * 256 / tmpIHStg
                ADbyte1 = ADint \ 256
                ADbyte2 = ADint - ADbyte1 * 256
                sw.Write(Chr(ADbyte1))
                sw.Write(Chr(ADbyte2))

                ADint = (tmp * 2 * 1000 - tmpILOff) * 256 / tmpILStg
                ADbyte1 = ADint \ 256
                ADbyte2 = ADint - ADbyte1 * 256
                sw.Write(Chr(ADbyte1))
                sw.Write(Chr(ADbyte2))
            Next
            sw.Close()
            fs.Close()

        Else ' ## End Testfile

            Dim ADbyte1 As Byte
            Dim ADbyte2 As Byte
            Dim filename As String = ""
            Dim pointer As Integer
            Dim cnt As Integer
            Dim fs As FileStream
            Dim sw As StreamWriter

            With SaveFileDialog
                .Filter = "UI-Messer Files (*.kui)|*.kui"
                .FilterIndex = 1
                .Title = "Daten in UI-Messer-File speichern"
                .FileName = ""
            End With
            If SaveFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                filename = SaveFileDialog.FileName
                fs = New FileStream(filename, FileMode.Create)
                sw = New StreamWriter(fs)

                sw.BaseStream.Seek(0, SeekOrigin.Begin) ' ## Position von Anfang
                sw.WriteLine("1.0:KUI-UI-Messer File")
                sw.WriteLine(VHStg.ToString)
                sw.WriteLine(VHOff.ToString)
                sw.WriteLine(VLStg.ToString)
                sw.WriteLine(VLOff.ToString)
                sw.WriteLine(IHStg.ToString)
                sw.WriteLine(IHOff.ToString)
                sw.WriteLine(ILStg.ToString)
                sw.WriteLine(ILOff.ToString)

                ' Starting at Histpointer and incrementing before each read makes the first record
                ' the oldest slot and the last record the newest.
                pointer = Histpointer
                For cnt = 0 To HistSize - 1
                    pointer = pointer + 1
                    If pointer = HistSize Then pointer = 0
                    ADbyte1 = UH(pointer) \ 256
                    ADbyte2 = UH(pointer) - ADbyte1 * 256
                    sw.Write(Chr(ADbyte1))
                    sw.Write(Chr(ADbyte2))

                    ADbyte1 = UL(pointer) \ 256
                    ADbyte2 = UL(pointer) - ADbyte1 * 256
                    sw.Write(Chr(ADbyte1))
                    sw.Write(Chr(ADbyte2))

                    ADbyte1 = IH(pointer) \ 256
                    ADbyte2 = IH(pointer) - ADbyte1 * 256
                    sw.Write(Chr(ADbyte1))
                    sw.Write(Chr(ADbyte2))

                    ADbyte1 = IL(pointer) \ 256
                    ADbyte2 = IL(pointer) - ADbyte1 * 256
                    sw.Write(Chr(ADbyte1))
                    sw.Write(Chr(ADbyte2))
                Next
                sw.Close()
                fs.Close()
            End If
        End If
    End Sub

    Private Sub B_Calibrate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Calibrate.Click
        ' Switches the receive path to unfiltered storage and the display timer to FillCalibrate.
        ' It then shows the Kalibrierung form with the current coefficients.
        calibrate = True
        Kalibrierung.T_Hinweis.Text = "Aktuelle Kalibrierungs-Koeffizienten:" & vbCrLf & _
            "VHStg=" & VHStg.ToString & ", VHOff=" & VHOff.ToString & vbCrLf & _
            "VLStg=" & VLStg.ToString & ", VLOff=" & VLOff.ToString & vbCrLf & _
            "IHStg=" & IHStg.ToString & ", IHOff=" & IHOff.ToString & vbCrLf & _
            "ILStg=" & ILStg.ToString & ", ILOff=" & ILOff.ToString & vbCrLf & _
            "Für den Messzyklus sollte Gerät mit separaten 5V betrieben werden." & vbCrLf & _
            "Kalibrierungsmessungen starten?"
        Kalibrierung.status = 0
        Kalibrierung.B_OK.Text = "Starten"
        Kalibrierung.Show()
    End Sub

    Private Sub FillCOMPortList()
        ' Entry 0 is always File, so every port name sits at index 1 or higher, and SelectedIndex
        ' 0 means file mode throughout the form.
        Dim portlist() As String = IO.Ports.SerialPort.GetPortNames
        Dim port As String

        C_COMPorts.Items.Add("File")
        For Each port In portlist
            C_COMPorts.Items.Add(port)
        Next
        C_COMPorts.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' In file mode this buffers the data section for replay; in port mode it opens the port and
    ''' reads the calibration bytes. On success the button reads Disconnect and Start is enabled; a
    ''' cancel or a failure leaves the controls unchanged.
    ''' </summary>
    Private Sub Connect()
        If C_COMPorts.SelectedIndex = 0 Then ' Input from File
            ' ## File-Connect (Datei laden)
            Dim filename As String = ""
            Dim cnt As Integer
            Dim dbuf(0 To 1) As Char
            Dim fs As StreamReader

            ' Sized for exactly 500 records of 8 bytes. A shorter file leaves the tail at zero,
            ' and those zero bytes are replayed as well.
            ReDim fstream(3999) ' 500 Messungen * 8 Bytes
            With OpenFileDialog
                .Filter = "UI-Messer Files (*.kui)|*.kui"
                .FilterIndex = 1
                .Title = "UI-Messer File laden"
                .FileName = ""
                If .ShowDialog = Windows.Forms.DialogResult.OK Then
                    filename = .FileName
                End If
            End With

            If Len(filename) > 0 Then
                Try
                    fs = New StreamReader(filename)
                Catch
                    MsgBox("Ladefehler", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Fehler")
                    Exit Sub
                End Try

                Try
                    fs.BaseStream.Seek(0, SeekOrigin.Begin)
                    fs.ReadLine()
                    VHStg = fs.ReadLine()
                    VHOff = fs.ReadLine()
                    VLStg = fs.ReadLine()
                    VLOff = fs.ReadLine()
                    IHStg = fs.ReadLine()
                    IHOff = fs.ReadLine()
                    ILStg = fs.ReadLine()
                    ILOff = fs.ReadLine()

                    ' Copies the data section one character at a time, storing each character's
                    ' code as the byte value.
                    For cnt = 0 To 4000 - 1
                        If fs.EndOfStream Then Exit For
                        fs.Read(dbuf, 0, 1)
                        fstream(cnt) = Asc(dbuf(0))
                    Next

                    fs.Close()
                    fspointer = 0
                    C_COMPorts.Enabled = False
                    B_Connect.Text = "Disconnect"
                    B_Start.Enabled = True
                    B_Calibrate.Enabled = False
                Catch
                    MsgBox("Lesefehler", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Fehler")
                    fs.Close()
                    Exit Sub
                End Try
            End If

        Else ' ## COM-Connect
            Dim returnstr(12) As Byte
            Dim cnt As Byte
            Dim value As Byte

            ' MSComm Object vorbereiten
            MSComm1.CommPort = Val(Mid$(C_COMPorts.SelectedItem, 4))
            MSComm1.Settings = "19200,N,8,1"
            ' A threshold of 1 raises OnComm as soon as any byte arrives, so a command reply is
            ' handled at once. ProcessCommand raises the threshold to 8 for streaming.
            MSComm1.RThreshold = 1
            MSComm1.InputLen = 0
            MSComm1.PortOpen = True

            ' Connect Command; Kalibrierwerte auslesen
            For cnt = 32 To 43
                value = ReadFromPIC(cnt)
                If PICreturn = -1 Then
                    cnt = 44
                Else
                    returnstr(cnt - 32) = value
                End If
            Next
            ' If any read failed, the port is closed and the old coefficients and control states
            ' are kept.
            If PICreturn = -1 Then
                MSComm1.PortOpen = False
                Exit Sub
            End If

            C_COMPorts.Enabled = False
            B_Connect.Text = "Disconnect"
            B_Start.Enabled = True
            B_Calibrate.Enabled = True

            ' The device stores each slope as two bytes, high first, and each offset as one byte
            ' minus 1. Example: bytes 1, 45, 1 give VLStg = 301, VLOff = 0. The order here is VL,
            ' VH, IL, IH, not the VH, VL, IH, IL order of the file header.
            VLStg = returnstr(0) * 256 + returnstr(1)
            VLOff = returnstr(2) - 1
            VHStg = returnstr(3) * 256 + returnstr(4)
            VHOff = returnstr(5) - 1
            ILStg = returnstr(6) * 256 + returnstr(7)
            ILOff = returnstr(8) - 1
            IHStg = returnstr(9) * 256 + returnstr(10)
            IHOff = returnstr(11) - 1
        End If
    End Sub

    ''' <summary>
    ''' Restores the unconnected state; only port mode has a port to close.
    ''' </summary>
    Private Sub Disconnect()
        ' Disconnect
        C_COMPorts.Enabled = True
        B_Connect.Text = "Connect"
        B_Start.Enabled = False
        B_Calibrate.Enabled = False

        If C_COMPorts.SelectedIndex = 0 Then ' Input from File
        Else
            MSComm1.PortOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Sends the start request as byte 16 followed by rate+128; for example, rate 5 gives 133.
    ''' Setting PICreturn to rate makes ProcessCommand accept only a reply whose first byte equals
    ''' the rate. The 200 ms TimeOut reports a missing reply.
    ''' </summary>
    Public Sub StartTransfer(ByVal rate As Byte)
        Dim msg As String

        msg = Chr(16) & Chr(rate + 128)
        PICcommand = 0
        PICreturn = rate
        MSComm1.Output = msg
        TimeOut.Interval = 200
        TimeOut.Enabled = True
    End Sub

    ''' <summary>
    ''' Sends the stop request as bytes 0 and 128 and expects a reply whose first byte is 0.
    ''' transferactive is cleared and RThreshold is set back to 1 at once, so the reply goes to
    ''' ProcessCommand rather than ProcessData.
    ''' </summary>
    Public Sub StopTransfer()
        Dim msg As String

        msg = Chr(0) & Chr(128)

        PICcommand = 1
        PICreturn = 0
        MSComm1.Output = msg
        TimeOut.Interval = 200
        TimeOut.Enabled = True
        MSComm1.RThreshold = 1
        transferactive = False
    End Sub

    ''' <summary>
    ''' Reads one device byte, processing UI messages until ProcessCommand or TimeOut_Tick sets
    ''' received. An address below 128 is sent as 32 followed by adr+128, and any other address as
    ''' 33 followed by adr, so the second byte is always 128 or more. On a timeout it returns 255
    ''' and leaves PICreturn at -1 for the caller to check.
    ''' </summary>
    Private Function ReadFromPIC(ByVal adr As Byte) As Byte
        Dim msgadr, msgdat As Byte
        Dim msg As String

        PICcommand = 2
        TimeOut.Interval = 200
        PICreturn = -1
        received = False

        If adr < 128 Then
            msgadr = 32
            msgdat = adr + 128
        Else
            msgadr = 33
            msgdat = adr
        End If

        msg = Chr(msgadr) & Chr(msgdat)
        MSComm1.Output = msg

        TimeOut.Enabled = True
        ' Application.DoEvents lets the OnComm and timer events run on this thread during the
        ' wait; without it, received could never change.
        While received = False
            Application.DoEvents()
        End While
        If PICreturn = -1 Then
            ReadFromPIC = 255
        Else
            ReadFromPIC = PICreturn
        End If
    End Function

    ''' <summary>
    ''' Sends dat for address adr and waits the same way ReadFromPIC does. The first byte is 64 +
    ''' adr*2; its low bit is set when dat is 128 or more, and dat is then sent unchanged. Smaller
    ''' values are sent with 128 added. For example, adr 3 and dat 200 give bytes 71 and 200.
    ''' Returns True only if the reply byte equals dat.
    ''' </summary>
    Public Function WriteToPIC(ByVal adr As Byte, ByVal dat As Byte) As Boolean
        Dim msgadr, msgdat As Byte
        Dim msg As String

        PICcommand = 3
        TimeOut.Interval = 200
        PICreturn = -1
        received = False

        If dat < 128 Then
            msgadr = 64 + adr * 2
            msgdat = 128 + dat
        Else
            msgadr = 64 + adr * 2 + 1
            msgdat = dat
        End If

        msg = Chr(msgadr) & Chr(msgdat)
        MSComm1.Output = msg

        TimeOut.Enabled = True
        While received = False
            Application.DoEvents()
        End While

        If PICreturn = dat Then
            WriteToPIC = True
        Else
            WriteToPIC = False
        End If
    End Function

    Private Sub MSComm1_OnComm() Handles MSComm1.OnComm
        Dim Comm_Str As String

        ' Any comm event stops the reply timeout, including data that arrives during streaming.
        TimeOut.Enabled = False

        Select Case MSComm1.CommEvent
            Case CommEventConstants.comEventOverrun
                Disconnect()
                MsgBox("comEventOverrun aufgetreten")
            Case CommEventConstants.comEventRxOver
                Disconnect()
                MsgBox("comEventRxOver aufgetreten")
            Case OnCommConstants.comEvReceive
                Comm_Str = MSComm1.Input
                ' While streaming, the text becomes a sample, and during calibration filter size 0
                ' keeps each reading raw; otherwise the text is a command reply.
                If transferactive Then
                    If calibrate = False Then
                        ProcessData(Comm_Str, S_Filter.Value)
                    Else
                        ProcessData(Comm_Str, 0)
                    End If
                Else
                    ProcessCommand(Comm_Str)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Turns one 8-byte record into the next history slot. Both rings advance first, and the
    ''' record's four high/low byte pairs go into the filter ring. The stored value is either that
    ''' reading alone or the mean of it and the filtsize previous filter slots; for example,
    ''' filtsize 3 stores (newest + three older) / 4.
    ''' </summary>
    Private Sub ProcessData(ByVal inputstr As String, ByVal filtsize As Byte)
        Dim rvmsg(0 To 8) As Byte
        Dim enc As Encoding = System.Text.Encoding.Default
        ' Encoding.Default maps each character back to one byte, and bytes 0 to 7 are read below.
        rvmsg = enc.GetBytes(inputstr) ' ASCII-Hex Darstellung je ein Byte
        Dim cnt As Byte
        Dim tmpint As Int32
        Dim tmpuh As Double
        Dim tmpul As Double
        Dim tmpih As Double
        Dim tmpil As Double

        ' Filterpuffer einlesen
        Histpointer = Histpointer + 1
        If Histpointer = HistSize Then Histpointer = 0
        Filtpointer = Filtpointer + 1
        ' The ring holds MaxFilt+1 slots, as the UHf..ILf arrays do.
        If Filtpointer = MaxFilt + 1 Then Filtpointer = 0

        UHf(Filtpointer) = rvmsg(0) * 256 + rvmsg(1)
        ULf(Filtpointer) = rvmsg(2) * 256 + rvmsg(3)
        IHf(Filtpointer) = rvmsg(4) * 256 + rvmsg(5)
        ILf(Filtpointer) = rvmsg(6) * 256 + rvmsg(7)
        If filtsize = 0 Then ' No filtering
            UH(Histpointer) = UHf(Filtpointer)
            UL(Histpointer) = ULf(Filtpointer)
            IH(Histpointer) = IHf(Filtpointer)
            IL(Histpointer) = ILf(Filtpointer)
        Else
            tmpuh = UHf(Filtpointer)
            tmpul = ULf(Filtpointer)
            tmpih = IHf(Filtpointer)
            tmpil = ILf(Filtpointer)
            tmpint = Filtpointer
            ' Walks backwards from the newest slot and wraps from 0 to MaxFilt. For example,
            ' Filtpointer 1 with filtsize 3 sums slots 1, 0, 19 and 18. Until 20 samples have
            ' arrived, the older slots still hold zeros or earlier data.
            For cnt = 1 To filtsize
                tmpint = tmpint - 1
                If tmpint < 0 Then tmpint = MaxFilt
                tmpuh = tmpuh + UHf(tmpint)
                tmpul = tmpul + ULf(tmpint)
                tmpih = tmpih + IHf(tmpint)
                tmpil = tmpil + ILf(tmpint)
            Next
            ' Assigning to UInt16 rounds the Double mean.
            UH(Histpointer) = tmpuh / (filtsize + 1)
            UL(Histpointer) = tmpul / (filtsize + 1)
            IH(Histpointer) = tmpih / (filtsize + 1)
            IL(Histpointer) = tmpil / (filtsize + 1)
        End If
    End Sub

    ''' <summary>
    ''' Handles a reply to the pending request. The first byte must equal PICreturn unless PICreturn
    ''' is -1; a mismatch only shows a message, so the controls stay as they were.
    ''' </summary>
    Private Sub ProcessCommand(ByVal inputstr As String)
        Dim rvmsg(0 To 1) As Byte
        Dim enc As Encoding = System.Text.Encoding.Default
        rvmsg = enc.GetBytes(inputstr) ' ASCII-Hex Darstellung je ein Byte

        If rvmsg(0) = PICreturn Or PICreturn = -1 Then
            Select Case PICcommand
                Case 0
                    ' Start acknowledged: from now on, events fire only once 8 bytes are waiting,
                    ' which is one ProcessData record, and the controls stay locked while
                    ' streaming.
                    MSComm1.RThreshold = 8 ' Größte Paketgröße im Messmodus
                    transferactive = True
                    TimeDispUpd.Enabled = True
                    B_Connect.Enabled = False
                    N_SampleRate.Enabled = False
                    B_Load.Enabled = False
                    B_Save.Enabled = False
                    B_Calibrate.Enabled = False
                Case 1
                    TimeDispUpd.Enabled = False
                    B_Connect.Enabled = True
                    N_SampleRate.Enabled = True
                    B_Load.Enabled = True
                    B_Save.Enabled = True
                    B_Calibrate.Enabled = True
                Case 2
                    ' For read and write requests, this stores the reply byte and releases the
                    ' wait loop in ReadFromPIC or WriteToPIC.
                    received = True
                    PICreturn = rvmsg(0)
                Case 3
                    received = True
                    PICreturn = rvmsg(0)
            End Select
        Else
            MsgBox("Falsches Return vom PIC. Erwartet: " & PICreturn.ToString & ", Erhalten: " & rvmsg(0).ToString)
        End If
    End Sub

    Private Sub TimeOut_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimeOut.Tick
        ' Bei File-Connect: Sendet nach Sampletime neue Daten aus der Datei
        ' Sonst: Sendet nach Sampletime die Meldung, dass kein Return vom PIC gekommen ist
        If C_COMPorts.SelectedIndex = 0 Then
            ' Builds one 8-character record from the replay buffer and wraps to its start, so the
            ' file repeats without end.
            Dim datastr As String = ""
            Dim cnt As Byte
            For cnt = 0 To 7
                datastr = datastr & Chr(fstream(fspointer))
                fspointer = fspointer + 1
                If fspointer = fstream.Length Then fspointer = 0
            Next
            ProcessData(datastr, S_Filter.Value)
        Else
            ' No reply arrived within the interval. Disabling the timer and setting received with
            ' PICreturn at -1 ends any ReadFromPIC or WriteToPIC wait as a failure.
            TimeOut.Enabled = False
            received = True
            PICreturn = -1
            MsgBox("Kein Return vom Gerät erhalten.")
        End If
    End Sub

    Private Sub TimeDispUpd_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimeDispUpd.Tick
        ' Ruft die Updates für die Anzeige im Hauptfenster oder im Kalibrierfenster raus
        If calibrate = False Then
            FillAnzeigen()
        Else
            FillCalibrate()
        End If
    End Sub

    ''' <summary>
    ''' Converts the 500 stored samples, oldest first, into volts, amps, ohms and watts. The newest
    ''' value ends up at index HistSize-1, which the labels show.
    ''' </summary>
    Private Sub FillAnzeigen()
        Dim U_Werte(HistSize) As Double
        Dim I_Werte(HistSize) As Double
        Dim R_Werte(HistSize) As Double
        Dim P_Werte(HistSize) As Double
        Dim U_max, U_min, I_max, I_min, R_max, R_min As Double
        Dim P_max, P_min As Double
        Dim i, reax, reay, temp, x, y As Integer
        Dim bmp_U As Bitmap
        Dim bmp_I As Bitmap
        Dim bmp_R As Bitmap
        Dim bmp_P As Bitmap
        Dim pen_main As System.Drawing.Pen
        Dim factor As Double

        ' Errechnet die Messwerte
        temp = Histpointer
        ' Walks the ring oldest first, so index HistSize-1 is the newest sample. For example, UH
        ' 1000 with VHStg 2255 and VHOff -1 gives (1000*2255/256 - 1)/2/100, about 44.04 V. That
        ' is above USwitch, so UL is not used; a result of 5.5 or less would be replaced by the UL
        ' conversion.
        For i = 0 To HistSize - 1
            temp = temp + 1 : If temp = HistSize Then temp = 0
            U_Werte(i) = ((UH(temp) * VHStg) / 256 + VHOff) / 2 / 100
            If U_Werte(i) <= USwitch Then U_Werte(i) = ((UL(temp) * VLStg) / 256 + VLOff) / 2 / 100
            ' Because of the i = 0 test, the first sample sets both min and max, even though both
            ' start at 0.
            If U_Werte(i) > U_max Or i = 0 Then U_max = U_Werte(i)
            If U_Werte(i) < U_min Or i = 0 Then U_min = U_Werte(i)

            I_Werte(i) = ((IH(temp) * IHStg) / 256 + IHOff) / 2 / 1000
            If I_Werte(i) <= ISwitch Then I_Werte(i) = ((IL(temp) * ILStg) / 256 + ILOff) / 2 / 1000
            If I_Werte(i) > I_max Or i = 0 Then I_max = I_Werte(i)
            If I_Werte(i) < I_min Or i = 0 Then I_min = I_Werte(i)

            ' Zero current gives zero resistance instead of a division result.
            If I_Werte(i) = 0 Then
                R_Werte(i) = 0
            Else
                R_Werte(i) = U_Werte(i) / I_Werte(i)
            End If
            If R_Werte(i) > R_max Or i = 0 Then R_max = R_Werte(i)
            If R_Werte(i) < R_min Or i = 0 Then R_min = R_Werte(i)

            P_Werte(i) = U_Werte(i) * I_Werte(i)
            If P_Werte(i) > P_max Or i = 0 Then P_max = P_Werte(i)
            If P_Werte(i) < P_min Or i = 0 Then P_min = P_Werte(i)
        Next

        L_U.Text = U_Werte(HistSize - 1).ToString("F2")
        L_I.Text = I_Werte(HistSize - 1).ToString("F3")
        L_R.Text = R_Werte(HistSize - 1).ToString("F3")
        L_P.Text = P_Werte(HistSize - 1).ToString("F3")

        ' The Bitmap and colors we'll need to draw
        bmp_U = New Bitmap(P_U.Width, P_U.Height)
        bmp_I = New Bitmap(P_I.Width, P_I.Height)
        bmp_R = New Bitmap(P_R.Width, P_R.Height)
        bmp_P = New Bitmap(P_P.Width, P_P.Height)
        pen_main = New System.Drawing.Pen(Drawing.Color.Red, 1)

        ' Draw U
        Using gr As Graphics = Graphics.FromImage(bmp_U)
            gr.Clear(Drawing.Color.White)
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Scales the value range to the box height, leaving a 5-pixel margin at top and
            ' bottom, so U_min is drawn at Height-5 and U_max at 5. A range below about 1 V is
            ' capped so that 1 V spans the full height; this includes a flat signal, where the
            ' division gives infinity.
            factor = (P_U.Height - 10) / (U_max - U_min)
            If factor > P_U.Height / (1) Then factor = P_U.Height / (1)
            reax = 0
            reay = P_U.Height - (5 + CInt(((U_Werte(0) - U_min) * factor)))
            For i = 1 To HistSize - 1
                ' Each x is i/500 of the width; with the width of 500 set at load, this places one
                ' sample per pixel.
                x = CInt((i / HistSize) * P_U.Width)
                y = P_U.Height - (5 + CInt(((U_Werte(i) - U_min) * factor)))
                gr.DrawLine(pen_main, reax, reay, x, y)
                reax = x : reay = y
            Next
        End Using
        ' A new bitmap is created on every display tick, so the previous one is disposed before it
        ' is replaced.
        If P_U.Image IsNot Nothing Then P_U.Image.Dispose()
        P_U.Image = bmp_U

        ' Draw I
        Using gr As Graphics = Graphics.FromImage(bmp_I)
            gr.Clear(Drawing.Color.White)
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            factor = (P_I.Height - 10) / (I_max - I_min)
            ' For current, the cap lets 0.1 A span the full height, and the power plot below uses
            ' the same cap.
            If factor > P_I.Height / (0.1) Then factor = P_I.Height / (0.1)
            reax = 0
            reay = P_I.Height - (5 + CInt(((I_Werte(0) - I_min) * factor)))
            For i = 1 To HistSize - 1
                x = CInt((i / HistSize) * P_I.Width)
                y = P_I.Height - (5 + CInt(((I_Werte(i) - I_min) * factor)))
                gr.DrawLine(pen_main, reax, reay, x, y)
                reax = x : reay = y
            Next
        End Using
        If P_I.Image IsNot Nothing Then P_I.Image.Dispose()
        P_I.Image = bmp_I

        ' Draw R
        Using gr As Graphics = Graphics.FromImage(bmp_R)
            gr.Clear(Drawing.Color.White)
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            factor = (P_R.Height - 10) / (R_max - R_min)
            If factor > P_R.Height / (1) Then factor = P_R.Height / (1)
            reax = 0
            reay = P_R.Height - (5 + CInt(((R_Werte(0) - R_min) * factor)))
            For i = 1 To HistSize - 1
                x = CInt((i / HistSize) * P_R.Width)
                y = P_R.Height - (5 + CInt(((R_Werte(i) - R_min) * factor)))
                gr.DrawLine(pen_main, reax, reay, x, y)
                reax = x : reay = y
            Next
        End Using
        If P_R.Image IsNot Nothing Then P_R.Image.Dispose()
        P_R.Image = bmp_R

        ' Draw P
        Using gr As Graphics = Graphics.FromImage(bmp_P)
            gr.Clear(Drawing.Color.White)
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            factor = (P_P.Height - 10) / (P_max - P_min)
            If factor > P_P.Height / (0.1) Then factor = P_P.Height / (0.1)
            reax = 0
            reay = P_P.Height - (5 + CInt(((P_Werte(0) - P_min) * factor)))
            For i = 1 To HistSize - 1
                x = CInt((i / HistSize) * P_P.Width)
                y = P_P.Height - (5 + CInt(((P_Werte(i) - P_min) * factor)))
                gr.DrawLine(pen_main, reax, reay, x, y)
                reax = x : reay = y
            Next
        End Using
        If P_P.Image IsNot Nothing Then P_P.Image.Dispose()
        P_P.Image = bmp_P
        pen_main.Dispose()
    End Sub

    ''' <summary>
    ''' Plots the newest CalSize raw readings of the channel that CalWert selects into the picture
    ''' box on the Kalibrierung form. The window starts CalSize slots behind Histpointer and each
    ''' step pre-increments. For example, Histpointer 30 reads slots 431 to 499 and then 0 to 30,
    ''' which is 100 slots ending at the newest.
    ''' </summary>
    Private Sub FillCalibrate()
        Dim calwerte(CalSize) As UInt16
        Dim calmax, calmin As UInt16
        Dim cnt1, reax, reay, x As Integer
        Dim factor As Double
        Dim bmp_cal As Bitmap
        Dim pen_main As System.Drawing.Pen
        Dim pointer As Integer

        pointer = Histpointer - CalSize
        If pointer < 0 Then pointer = pointer + HistSize

        ' Umformen der gesammelten Messwerte auf Pufferbasis
        For cnt1 = 0 To CalSize - 1
            pointer = pointer + 1 : If pointer = HistSize Then pointer = 0
            If CalWert = 0 Then
                calwerte(cnt1) = UH(pointer)
            ElseIf CalWert = 1 Then
                calwerte(cnt1) = UL(pointer)
            ElseIf CalWert = 2 Then
                calwerte(cnt1) = IH(pointer)
            Else
                calwerte(cnt1) = IL(pointer)
            End If
            If calwerte(cnt1) > calmax Or cnt1 = 0 Then calmax = calwerte(cnt1)
            If calwerte(cnt1) < calmin Or cnt1 = 0 Then calmin = calwerte(cnt1)
        Next

        ' The Bitmap and colors we'll need to draw
        bmp_cal = New Bitmap(Kalibrierung.P_Cal.Width, Kalibrierung.P_Cal.Height)
        pen_main = New System.Drawing.Pen(Drawing.Color.Red, 1)

        ' Draw Calibration
        Using gr As Graphics = Graphics.FromImage(bmp_cal)
            gr.Clear(Drawing.Color.White)
            gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Draw line to screen.
            factor = (Kalibrierung.P_Cal.Height - 10) / (calmax - calmin)
            ' The cap lets a flat or narrow trace cover at most 25 raw counts over the full
            ' height. Without it, a zero range would make the factor infinite.
            If factor > Kalibrierung.P_Cal.Height / (25) Then factor = Kalibrierung.P_Cal.Height / (25)
            reax = 0
            reay = Kalibrierung.P_Cal.Height - (5 + CInt(((calwerte(0) - calmin) * factor)))
            For cnt1 = 1 To CalSize - 1
                x = CInt((cnt1 / CalSize) * Kalibrierung.P_Cal.Width)
                Dim y As Integer = Kalibrierung.P_Cal.Height - (5 + CInt(((calwerte(cnt1) - calmin) * factor)))
                gr.DrawLine(pen_main, reax, reay, x, y)
                reax = x : reay = y
            Next
        End Using
        If Kalibrierung.P_Cal.Image IsNot Nothing Then Kalibrierung.P_Cal.Image.Dispose()
        Kalibrierung.P_Cal.Image = bmp_cal
        pen_main.Dispose()
    End Sub

    ''' <summary>
    ''' Averages the same 100-slot window that FillCalibrate draws, for the channel CalWert selects.
    ''' The Integer sum is at most 100*65535, well within range, and the division is done as Double;
    ''' for example, a sum of 123456 gives 1234.56.
    ''' </summary>
    Public Function CalcAvgAD() As Double
        ' Berechnet den Mittelwert der letzten CalSize AD-Wandlerwerte
        Dim cnt1, tmp, tmp2 As Integer

        tmp = Histpointer - CalSize
        If tmp < 0 Then tmp = tmp + HistSize
        tmp2 = 0
        For cnt1 = 0 To CalSize - 1
            tmp = tmp + 1
            If tmp = HistSize Then tmp = 0
            If CalWert = 0 Then
                tmp2 = tmp2 + UH(tmp)
            ElseIf CalWert = 1 Then
                tmp2 = tmp2 + UL(tmp)
            ElseIf CalWert = 2 Then
                tmp2 = tmp2 + IH(tmp)
            Else
                tmp2 = tmp2 + IL(tmp)
            End If
        Next
        CalcAvgAD = tmp2 / CalSize
    End Function

End Class
End Namespace
