' The KE Multimeter's jobs, each from the program's start through its real forms, then the rules
' they rest on. File dialogs get NextFile; the serial jobs run against the device stand-in.
Imports System.Reflection
Imports Project1

''' <summary>
''' Rules is in the same "KE" collection, so every class here shares the one Rig, and with it one
''' running program and one MainForm, and xUnit runs them one after another. Each step therefore
''' leaves the form as the next one expects: "File" selected, connection closed, filter 0.
''' </summary>
<Collection("KE")>
Public Class Jobs
    ''' <summary>
    ''' Slope 256 and offset 0 on every range make a raw value map straight through (AD / 200 V, AD
    ''' / 2000 A). So raw 1200 reads 6 V and raw 2000 reads 1 A.
    ''' </summary>
    Private Shared ReadOnly Unit() As Integer = {256, 0, 256, 0, 256, 0, 256, 0}
    ' The device stand-in's own gains, which its calibration bytes start equal to.
    Private Shared ReadOnly Gains() As Integer = {2255, -1, 301, 0, 2563, -1, 256, 0}

    Public Sub New(ByVal rig As Rig)
        ' xUnit builds a new instance for each fact, so Reset runs before every one: "File" is
        ' selected and Messages is emptied.
        Reset()
    End Sub

    <Fact>
    Public Sub Starts()
        Run(Sub()
                Assert.True(M.Visible)
                Assert.Equal("KE Multimeter", M.Text)
                Assert.Equal(16, M.Icon.Width)
                Assert.Equal("File", M.C_COMPorts.Items(0))
            End Sub)
    End Sub

    <Fact>
    Public Sub FileReplayMovesChartsAndLabels()
        ' Record r: U = 6 + r/100 V on the high range, I = 1 A.
        NextFile = Kui("ramp.kui", Unit, Function(r) {1200 + 2 * r, 0, 2000, 0})
        ' With "File" selected, Connect opens a file dialog, which Answer fills with NextFile and
        ' confirms.
        Click(M.B_Connect)
        Assert.Equal("Disconnect", Run(Function() M.B_Connect.Text))
        Run(Sub() M.N_SampleRate.Value = 20)
        Click(M.B_Start)
        ' The labels use a comma as the decimal separator, as every expected text in this document
        ' does.
        WaitFor(Function() M.L_U.Text.StartsWith("6,"), "U from the file")
        Dim first As String = Run(Function() M.L_U.Text)
        WaitFor(Function() M.L_U.Text <> first, "U to move")
        Run(Sub()
                Assert.False(M.B_Connect.Enabled)
                Assert.Equal("1,000", M.L_I.Text)
                Assert.Equal(CDbl(M.L_U.Text), CDbl(M.L_R.Text), 2)
                Assert.Equal(CDbl(M.L_U.Text), CDbl(M.L_P.Text), 2)
                For Each p As PictureBox In {M.P_U, M.P_I, M.P_R, M.P_P}
                    Assert.NotNull(p.Image)
                Next
            End Sub)
        ' The second press of Start stops the replay, and only then is Connect enabled again.
        Click(M.B_Start)
        Assert.True(Run(Function() M.B_Connect.Enabled))
        Click(M.B_Connect)
        Assert.Equal("Connect", Run(Function() M.B_Connect.Text))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub SampleRateGivesHz()
        Run(Sub() M.N_SampleRate.Value = 40)
        ' The rate is shown as a frequency: 40 gives 1000 / 40 = 25 Hz.
        Assert.Equal("25,00", Run(Function() M.L_Freq.Text))
        ' Leaves the rate at 100 for the facts that follow on the shared form.
        Run(Sub() M.N_SampleRate.Value = 100)
    End Sub

    <Fact>
    Public Sub FilterSliderAveragesTheReplay()
        ' Raw 1000 and 2000 alternate: 5 V and 10 V under the unit coefficients.
        NextFile = Kui("alternating.kui", Unit, Function(r) {If(r Mod 2 = 0, 1000, 2000), 0, 0, 0})
        Click(M.B_Connect)
        Run(Sub()
                M.S_Filter.Value = 1
                ' Setting Value does not raise Scroll, so OnScroll is called to run the form's own
                ' handler, which sets L_Filter.
                GetType(TrackBar).GetMethod("OnScroll", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(M.S_Filter, {EventArgs.Empty})
                Assert.Equal("Filter 1", M.L_Filter.Text)
                M.N_SampleRate.Value = 20
            End Sub)
        Click(M.B_Start)
        ' Filter 1 averages the two newest samples: (1000 + 2000) / 2 = 1500, which reads 7.50 V.
        WaitFor(Function() M.L_U.Text = "7,50", "the average of 5 V and 10 V")
        Click(M.B_Start)
        Run(Sub()
                Dim uh() As UShort = CType(Field(M, "UH"), UShort())
                Dim newest As Integer = CInt(Field(M, "Histpointer"))
                For k As Integer = 0 To 4
                    ' The index steps back from the newest entry and adds 500 before Mod, so it
                    ' wraps across the start of the 500-entry ring.
                    Assert.Equal(1500, CInt(uh((newest - k + 500) Mod 500)))
                Next
                M.S_Filter.Value = 0
            End Sub)
        Click(M.B_Connect)
    End Sub

    <Fact>
    Public Sub LoadShowsTheFile()
        ' The newest record is the last: UH 4990 gives (4990*512/256 + 2)/200 = 49.91 V.
        NextFile = Kui("load.kui", {512, 2, 256, 0, 256, 0, 256, 0}, Function(r) {10 * r, 0, 1000, 0})
        Click(M.B_Load)
        Run(Sub()
                Assert.Equal({512, 2, 256, 0}, {M.VHStg, M.VHOff, M.VLStg, M.VLOff})
                Assert.Equal("49,91", M.L_U.Text)
                Assert.Equal("0,500", M.L_I.Text)
                ' R = 49.91 / 0.5 = 99.820 and P = 49.91 * 0.5 = 24.955. IH 1000 gives 0.5 A.
                Assert.Equal("99,820", M.L_R.Text)
                Assert.Equal("24,955", M.L_P.Text)
            End Sub)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub SaveWritesWhatLoadReads()
        ' Every byte value 0..255 stands in the records, high and low.
        Dim record As Func(Of Integer, Integer()) = Function(r) {r * 257 Mod 65536, (r * 257 + 1) Mod 65536, 65535 - r, r}
        NextFile = Kui("all.kui", Gains, record)
        Click(M.B_Load)
        Dim source As String = NextFile
        NextFile = Path.Combine(Dir, "saved.kui")
        Click(M.B_Save)
        ' The saved file must match the loaded one byte for byte: version line, coefficients and
        ' all 500 records.
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(NextFile))
        ' IH is emptied so that only the second load can bring back its values.
        Run(Sub() Array.Clear(CType(Field(M, "IH"), UShort()), 0, 500))
        Click(M.B_Load)
        Dim ih() As UShort = Run(Function() CType(Field(M, "IH"), UShort()))
        For r As Integer = 0 To 499
            ' The third value of each record is IH, here 65535 - r.
            Assert.Equal(65535 - r, CInt(ih(r)))
        Next
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub SerialConnectMeasureDisconnect()
        Using dev As New Device()
            SelectPort()
            Click(M.B_Connect)
            Assert.Equal("Disconnect", Run(Function() M.B_Connect.Text))
            ' Connect reads the 12 calibration bytes, which KEDevice sets from its own gains, so
            ' the coefficients come back as Gains.
            Assert.Equal(Gains, Coefficients())
            Click(M.B_Calibrate)
            Dim kal As Kalibrierung = Run(Function() Application.OpenForms.OfType(Of Kalibrierung).First)
            Assert.Contains("VHStg=2255, VHOff=-1", Run(Function() kal.T_Hinweis.Text))
            Click(kal.B_Abbruch)
            Click(M.B_Start)
            ' KEDevice starts at 5 V and 0.1 A.
            WaitFor(Function() M.L_U.Text = "5,00" AndAlso M.L_I.Text = "0,100", "5 V and 0.1 A from the device")
            dev.Send("U 8")
            ' The reading passes through rounding to a whole AD count on the high range. For 8 V,
            ' AD = (1600 + 1) * 256 / 2255 ≈ 182, which reads back about 8.01 V, so a tolerance is
            ' used.
            WaitFor(Function() Math.Abs(CDbl(M.L_U.Text) - 8) < 0.05, "8 V from the device")
            Click(M.B_Start)
            ' Connect comes back only once the device has answered the stop command with 0, so
            ' this is a wait, not an assert.
            WaitFor(Function() M.B_Connect.Enabled, "the stop answer")
            Click(M.B_Connect)
            Assert.False(Run(Function() M.MSComm1.PortOpen))
        End Using
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub CalibrationWizardWritesNewCoefficients()
        ' Device values and what a reference meter reads (V, V, V, mA, mA, A). The voltage stays
        ' below 11 V, where the first byte of a packet still in flight at a stop is the stop's 0.
        Dim settings() As String = {"U 0.3", "U 5", "U 10", "I 0.015", "I 0.4", "I 4"}
        Dim readings() As String = {"0,35", "5,15", "10,25", "16", "410", "4,1"}
        Using dev As New Device()
            SelectPort()
            Click(M.B_Connect)
            Click(M.B_Calibrate)
            Dim kal As Kalibrierung = Run(Function() Application.OpenForms.OfType(Of Kalibrierung).First)
            ' At step k the device is set to the k-th value. The input gets the reference reading
            ' of the value before it, and the first step has none. Between the two OK presses the
            ' measurement runs for three seconds, and each step waits for the stop answer.
            For k As Integer = 0 To 5
                Dim reading As String = If(k > 0, readings(k - 1), "")
                dev.Send(settings(k))
                If k = 1 Then
                    ' A non-numeric entry: the exception dialog, then the same step again.
                    Run(Sub() kal.T_Input.Text = "abc")
                    ' Press goes through the window procedure, so the handler's exception reaches
                    ' the ThreadExceptionDialog, which Answer ignores. A Click would rethrow it
                    ' out of Run.
                    Press(kal.B_OK)
                    Assert.Equal({"ThreadExceptionDialog"}, Run(Function() Messages.ToArray))
                    ' After the failed entry the wizard is still at status 2, so the step is
                    ' repeated with a valid reading.
                    Assert.Equal(2, CInt(Run(Function() kal.status)))
                    Run(Sub() Messages.Clear())
                End If
                If k > 0 Then Run(Sub() kal.T_Input.Text = reading)
                Click(kal.B_OK)
                Thread.Sleep(3000)
                Click(kal.B_OK)
                WaitFor(Function() M.B_Calibrate.Enabled, "the stop answer")
            Next
            Run(Sub() kal.T_Input.Text = readings(5))
            Click(kal.B_OK)
            Assert.Empty(Messages)
            Assert.Equal("Ja - übertragen!", Run(Function() kal.B_OK.Text))
            Click(kal.B_OK)
            Assert.Equal({"Übertragung erfolgreich."}, Run(Function() Messages.ToArray))
            Dim written() As Integer = Coefficients()
            Assert.NotEqual(Gains, written)
            ' Disconnecting and connecting again reads the bytes back from KEDevice, which stored
            ' each write. Equal coefficients show that the transfer reached the device.
            Click(M.B_Connect)
            Click(M.B_Connect)
            Assert.Equal(written, Coefficients())
            Click(M.B_Connect)
        End Using
    End Sub
End Class

<Collection("KE")>
Public Class Rules
    Public Sub New(ByVal rig As Rig)
        Reset()
    End Sub

    Private Shared Sub Feed(ByVal uh As Integer, ByVal filtsize As Byte)
        ' Builds an eight-character packet in which only UH is set, high byte first; 2500 gives
        ' Chr(9) & Chr(196).
        CallPrivate(M, "ProcessData", Chr(uh \ 256) & Chr(uh Mod 256) & New String(Chr(0), 6), filtsize)
    End Sub

    Private Shared Function Newest() As Integer
        Return CType(Field(M, "UH"), UShort())(CInt(Field(M, "Histpointer")))
    End Function

    <Fact>
    Public Sub FilterAveragesTheNewestFiltsizePlusOne()
        Run(Sub()
                For v As Integer = 1 To 25
                    Feed(v * 100, 3)
                Next
                ' Filter 3 averages the four newest values: (2500 + 2400 + 2300 + 2200) / 4 =
                ' 2350.
                Assert.Equal((2500 + 2400 + 2300 + 2200) \ 4, Newest())
                Feed(700, 0)
                Assert.Equal(700, Newest())
                ' 19 averages the whole ring of 20, across its wrap.
                For v As Integer = 1 To 20
                    Feed(v * 100, 19)
                Next
                ' (100 + 200 + … + 2000) / 20 = 21000 / 20 = 1050.
                Assert.Equal(1050, Newest())
            End Sub)
    End Sub

    <Fact>
    Public Sub RangesSwitchAtUSwitchAndISwitchAndZeroCurrentGivesZeroR()
        ' Puts unit coefficients on all four ranges and fills the whole of UH, UL, IH and IL with
        ' one raw value each, so FillAnzeigen sees a constant history.
        Dim show As Func(Of Integer(), String()) =
            Function(p)
                M.VHStg = 256 : M.VLStg = 256 : M.IHStg = 256 : M.ILStg = 256
                M.VHOff = 0 : M.VLOff = 0 : M.IHOff = 0 : M.ILOff = 0
                For Each c As Integer In {0, 1, 2, 3}
                    Dim a() As UShort = CType(Field(M, {"UH", "UL", "IH", "IL"}(c)), UShort())
                    For k As Integer = 0 To 499
                        a(k) = CUShort(p(c))
                    Next
                Next
                CallPrivate(M, "FillAnzeigen")
                Return {M.L_U.Text, M.L_I.Text, M.L_R.Text, M.L_P.Text}
            End Function
        ' Above 5.5 V and 0.45 A the high ranges count; at the thresholds the low ones.
        Assert.Equal({"6,00", "0,500", "12,000", "3,000"}, Run(Function() show({1200, 600, 1000, 800})))
        ' UH 1100 is exactly 5.5 V, so the reading comes from UL 1000, which is 5 V. IH 900 is
        ' exactly 0.45 A, so IL 800 gives 0.4 A. Then R = 12.5 and P = 2.
        Assert.Equal({"5,00", "0,400", "12,500", "2,000"}, Run(Function() show({1100, 1000, 900, 800})))
        Assert.Equal({"6,00", "0,000", "0,000", "0,000"}, Run(Function() show({1200, 0, 0, 0})))
    End Sub

    <Fact>
    Public Sub WizardStep12FitsLinesThroughThePoints()
        Dim text As String = Run(Function()
                                     Using kal As New Kalibrierung()
                                         ' X and Y are filled as if every earlier step had run, so
                                         ' one OK press at status 12 computes all four fits.
                                         FieldOf(kal, "X").SetValue(kal, New Double() {100, 1000, 100, 500, 100, 900, 100, 1100})
                                         FieldOf(kal, "Y").SetValue(kal, New Double() {0.51, 5.01, 5.01, 25.01, 0.051, 0.451, 0.451, 0})
                                         kal.status = 12
                                         kal.T_Input.Text = "5,451"
                                         CallPrivate(kal, "B_OK_Click", Nothing, EventArgs.Empty)
                                         Return kal.T_Hinweis.Text
                                     End Using
                                 End Function)
        Assert.Contains("Neu: VHStg=2560, VHOff=2", text)
        Assert.Contains("Neu: VLStg=256, VLOff=2", text)
        Assert.Contains("Neu: IHStg=2560, IHOff=-98", text)
        Assert.Contains("Neu: ILStg=256, ILOff=2", text)
    End Sub

    <Fact>
    Public Sub ReadAndWriteFrameAddressesAndData()
        ' Plays the device: records each command and answers from the script.
        Dim answers() As Byte = {2, 200, 0, 9, 150, 5, 1, 129, 3, 12, 255, 2, 129, 5, 7}
        Dim seen() As String
        Using pair As New Scripted(answers)
            SelectPort()
            ' Connect sends [32, adr + 128] for adr 32..43. VH's bytes 9, 150, 5 give VHStg 9 *
            ' 256 + 150 = 2454 and VHOff 5 - 1 = 4.
            Click(M.B_Connect)
            ' Bytes in the order VL, VH, IL, IH: slope high, low, then offset + 1. The form's
            ' coefficients read VH, VL, IH, IL.
            Assert.Equal({2454, 4, 712, -1, 3327, 1, 385, 2}, Coefficients())
            ' Address 200 goes out as "33,200" instead of the 32 form used at connect, and the
            ' device's answer of 129 is returned.
            Assert.Equal(129, CInt(Run(Function() CallPrivate(M, "ReadFromPIC", CByte(200)))))
            ' Writing 5 to address 2 sends 64 + 2 * 2 = 68 with 5 + 128 = 133. The answer 5 echoes
            ' the data, so the call returns True.
            Assert.True(Run(Function() M.WriteToPIC(2, 5)))
            ' Data 200 goes out raw under the odd command 69. The answer 7 is not 200, so the call
            ' returns False.
            Assert.False(Run(Function() M.WriteToPIC(2, 200)))
            Click(M.B_Connect)
            seen = pair.Commands
        End Using
        Dim expected As New List(Of String)
        For adr As Integer = 32 To 43
            expected.Add("32," & (adr + 128))
        Next
        expected.AddRange({"33,200", "68,133", "69,200"})
        Assert.Equal(expected, seen)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub WizardTransferThatFailsLeavesTheCoefficientsTheDeviceHolds()
        ' The 12 calibration bytes, then an answer of 7 to each write, which echoes none of them.
        Dim answers() As Byte = {2, 200, 0, 9, 150, 5, 1, 129, 3, 12, 255, 2, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7}
        Using pair As New Scripted(answers)
            SelectPort()
            Click(M.B_Connect)
            ' First an offset whose byte (offset + 1) would be below 0: nothing is written. Then
            ' writes that fail.
            For Each ihOff As Integer In {-98, 0}
                Run(Sub()
                        Using kal As New Kalibrierung()
                            FieldOf(kal, "IHOff").SetValue(kal, ihOff)
                            kal.status = 13
                            CallPrivate(kal, "B_OK_Click", Nothing, EventArgs.Empty)
                        End Using
                    End Sub)
                Assert.Equal("Es traten Fehler bei der Übertragung an den PIC auf.", Run(Function() Messages.Last))
                ' Both times the form keeps the coefficients read at connect.
                Assert.Equal({2454, 4, 712, -1, 3327, 1, 385, 2}, Coefficients())
            Next
            ' 24 commands: the 12 reads at connect and the 12 writes of the second pass. The first
            ' pass sent nothing.
            Assert.Equal(24, pair.Commands.Length)
            Click(M.B_Connect)
        End Using
    End Sub
End Class
