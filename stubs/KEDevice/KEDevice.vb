' Stand-in for the KE Multimeter's measuring device (the controller at the other end of the serial
' cable), serving one end of a socat pty pair: mono KEDevice.exe DEVICE-PATH
' It follows the protocol of MainForm: [32, adr+128] or [33, adr] reads a byte (addresses 32..43 hold
' the 12 calibration bytes); [64+2*adr (+1), dat (+128)] writes calibration byte adr (0..11) and
' echoes dat; [16, rate+128] echoes rate, then sends an 8-byte packet UH, UL, IH, IL (each high
' byte first) every rate*20 ms; [0, 128] stops and answers 0.
' The packets come from a simulated voltage and current; lines "U <volts>" and "I <amperes>" on
' standard input change them.
Module KEDevice
    ' The device's own fixed gains, in the order VHStg, VHOff, VLStg, VLOff, IHStg, IHOff, ILStg, ILOff.
    ReadOnly Gain() As Integer = {2255, -1, 301, 0, 2563, -1, 256, 0}
    ReadOnly Cal(11) As Byte
    Dim U As Double = 5, I As Double = 0.1
    Dim Link As FileStream
    Dim Running As Boolean
    ReadOnly Sampler As New Timer(AddressOf Sample)

    Sub Main(ByVal args() As String)
        ' Calibration bytes start equal to the gains, in the order MainForm.Connect reads them:
        ' VL, VH, IL, IH, each slope high byte, low byte, then offset + 1.
        Dim n As Integer = 0
        For Each k As Integer In {2, 0, 6, 4}
            Cal(n) = Gain(k) \ 256 : Cal(n + 1) = Gain(k) Mod 256 : Cal(n + 2) = Gain(k + 1) + 1
            n += 3
        Next
        Dim port As New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Link = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
        Dim reader As New Thread(AddressOf ReadConsole) With {.IsBackground = True}
        reader.Start()
        Console.WriteLine("KEDevice on " & args(0) & ": U=" & U & " V, I=" & I & " A")
        Dim cmd(1) As Byte
        Do
            n = 0
            While n < 2
                Dim got As Integer = port.Read(cmd, n, 2 - n)
                If got = 0 Then Return
                n += got
            End While
            SyncLock Link
                Select Case cmd(0)
                    Case 0
                        Running = False
                        Sampler.Change(Timeout.Infinite, Timeout.Infinite)
                        Send(0)
                    Case 16
                        Dim rate As Integer = cmd(1) - 128
                        Send(rate)
                        Running = True
                        Sampler.Change(rate * 20, rate * 20)
                    Case 32, 33
                        Dim adr As Integer = If(cmd(0) = 32, cmd(1) - 128, cmd(1))
                        Send(If(adr >= 32 AndAlso adr <= 43, Cal(adr - 32), 0))
                    Case Is >= 64
                        Dim adr As Integer = (cmd(0) - 64) \ 2
                        Dim dat As Integer = If((cmd(0) And 1) = 1, cmd(1), cmd(1) - 128)
                        If adr < 12 Then Cal(adr) = dat
                        Console.WriteLine("write " & adr & " = " & dat)
                        Send(dat)
                End Select
            End SyncLock
        Loop
    End Sub

    Private Sub Send(ParamArray b() As Byte)
        Link.Write(b, 0, b.Length)
        Link.Flush()
    End Sub

    ' The inverse of FillAnzeigen's formulas: value = (AD * Stg / 256 + Off) / 2 / scale.
    Private Function AD(ByVal x As Double, ByVal k As Integer) As Integer
        Return Math.Max(0, Math.Min(65535, CInt((x - Gain(k + 1)) * 256 / Gain(k))))
    End Function

    Private Sub Sample(ByVal state As Object)
        SyncLock Link
            If Not Running Then Return
            Dim v() As Integer = {AD(U * 200, 0), AD(U * 200, 2), AD(I * 2000, 4), AD(I * 2000, 6)}
            Dim p(7) As Byte
            For k As Integer = 0 To 3
                p(2 * k) = v(k) \ 256 : p(2 * k + 1) = v(k) Mod 256
            Next
            Send(p)
        End SyncLock
    End Sub

    Private Sub ReadConsole()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim w() As String = line.Trim.Split(" "c)
            Dim x As Double
            If w.Length = 2 AndAlso Double.TryParse(w(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, x) Then
                If w(0).ToUpperInvariant = "U" Then U = x
                If w(0).ToUpperInvariant = "I" Then I = x
            End If
            Console.WriteLine("U=" & U & " V, I=" & I & " A")
            line = Console.ReadLine()
        End While
    End Sub
End Module
