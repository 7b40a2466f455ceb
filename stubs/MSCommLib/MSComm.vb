' Stand-in for MSCommLib.MSComm, the serial communications control (a COM control that cannot be
' had here). Only the members that the KE Multimeter calls. It hands on to
' System.IO.Ports.SerialPort (a pseudo terminal, which Mono's SerialPort cannot open, through the C
' library). The environment variable MSCOMM_PORT names the device path to open instead of
' "COM" & CommPort (on Linux, for example the program's end of a socat pty pair).
Namespace MSCommLib

    Public Enum OnCommConstants
        comEvReceive = 2
    End Enum

    Public Enum CommEventConstants
        comEventOverrun = 1006
        comEventRxOver = 1008
    End Enum

    Public Class MSComm
        ' Raised on the thread that opened the port (the form's), whenever at least RThreshold
        ' bytes are buffered, so it also arrives inside Application.DoEvents loops.
        Public Event OnComm()

        Public Property CommPort As Short = 1
        Public Property Settings As String = "9600,N,8,1"
        Public Property RThreshold As Short
        Public Property InputLen As Short
        Public Property CommEvent As Integer

        Private WithEvents Poll As New System.Windows.Forms.Timer With {.Interval = 1}
        Private Port As SerialPort
        Private Fd As Integer = -1

        ' Mono's SerialPort cannot open a pseudo terminal (it sets DTR, which a pty lacks), so a
        ' pty is read and written through the C library.
        Private Declare Function open Lib "libc" (ByVal path As String, ByVal flags As Integer) As Integer
        Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buf() As Byte, ByVal n As IntPtr) As IntPtr
        Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buf() As Byte, ByVal n As IntPtr) As IntPtr
        Private Declare Function ioctl Lib "libc" (ByVal fd As Integer, ByVal request As Integer, ByRef n As Integer) As Integer
        Private Declare Function close Lib "libc" (ByVal fd As Integer) As Integer
        Private Const O_RDWR_NOCTTY As Integer = &H102, FIONREAD As Integer = &H541B

        Public Property PortOpen As Boolean
            Get
                Return Poll.Enabled
            End Get
            Set(ByVal value As Boolean)
                If value = Poll.Enabled Then Return
                If value Then
                    Dim name As String = Environment.GetEnvironmentVariable("MSCOMM_PORT")
                    If String.IsNullOrEmpty(name) Then name = "COM" & CommPort
                    Dim s() As String = Settings.Split(","c)
                    Port = New SerialPort(name, CInt(s(0)), CType("NOEMS".IndexOf(s(1).ToUpper), Parity), CInt(s(2)),
                                          If(s(3) = "1.5", StopBits.OnePointFive, CType(CInt(s(3)), StopBits)))
                    Try
                        Port.Open()
                    Catch ex As IO.IOException When IO.File.Exists(name)
                        Port = Nothing
                        Fd = open(name, O_RDWR_NOCTTY)
                        If Fd < 0 Then Throw
                    End Try
                    Poll.Start()
                Else
                    Poll.Stop()
                    If Port Is Nothing Then close(Fd) Else Port.Close()
                    Port = Nothing
                    Fd = -1
                End If
            End Set
        End Property

        Public WriteOnly Property Output As String
            Set(ByVal value As String)
                Dim b() As Byte = Encoding.Default.GetBytes(value)
                If Port Is Nothing Then write(Fd, b, New IntPtr(b.Length)) Else Port.Write(b, 0, b.Length)
            End Set
        End Property

        ' InputLen 0 reads every buffered byte.
        Public ReadOnly Property Input As String
            Get
                Dim n As Integer = Buffered()
                If InputLen > 0 AndAlso InputLen < n Then n = InputLen
                Dim b(n - 1) As Byte
                If Port Is Nothing Then n = read(Fd, b, New IntPtr(n)).ToInt32 Else n = Port.Read(b, 0, n)
                Return Encoding.Default.GetString(b, 0, Math.Max(n, 0))
            End Get
        End Property

        Private Function Buffered() As Integer
            If Port IsNot Nothing Then Return Port.BytesToRead
            Dim n As Integer
            ioctl(Fd, FIONREAD, n)
            Return n
        End Function

        Private Sub Poll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Poll.Tick
            If RThreshold > 0 AndAlso Buffered() >= RThreshold Then
                CommEvent = OnCommConstants.comEvReceive
                RaiseEvent OnComm()
            End If
        End Sub
    End Class
End Namespace
