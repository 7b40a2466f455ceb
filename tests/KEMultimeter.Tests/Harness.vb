' Starts the KE Multimeter through its own entry point on a UI thread, answers its message boxes
' (recording their text), exception dialogs and file dialogs (handing over NextFile), and runs
' socat pty pairs with the device stand-in.
Imports System.Reflection
Imports Project1

<CollectionDefinition("KE")>
Public Class KECollection
    Implements ICollectionFixture(Of Rig)
End Class

Public Class Rig
    Implements IDisposable

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     GetType(MainForm).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Dim t As Stopwatch = Stopwatch.StartNew
        While M Is Nothing AndAlso failure Is Nothing AndAlso t.ElapsedMilliseconds < 30000
            Thread.Sleep(100)
            M = Application.OpenForms.OfType(Of MainForm).FirstOrDefault
        End While
        If M Is Nothing Then Throw New InvalidOperationException("The program did not start.", failure)
        Run(Sub()
                Dim answerer As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler answerer.Tick, AddressOf Answer
                answerer.Start()
            End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Run(Sub() M.Close())
        Directory.Delete(Dir, True)
    End Sub
End Class

Public Module Ui
    Public M As MainForm
    ' The texts of the message boxes shown, each answered with OK.
    Public ReadOnly Messages As New List(Of String)
    ' The file that the next file dialog hands over.
    Public NextFile As String
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath, "ke-tests-" & Process.GetCurrentProcess.Id)

    Friend Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
            If f.GetType.Name = "MessageBoxForm" Then
                Messages.Add(CStr(Field(f, "msgbox_text")))
                f.DialogResult = DialogResult.OK
            ElseIf TypeOf f Is ThreadExceptionDialog Then
                ' The exception dialog's Ignore.
                Messages.Add(f.GetType.Name)
                f.DialogResult = DialogResult.Ignore
            ElseIf f.GetType.Name = "DialogForm" AndAlso f.Visible Then
                Dim dialog As Object = Field(f, "owner")
                CType(Field(dialog, "fileNameComboBox"), ComboBox).Text = NextFile
                CType(Field(dialog, "openSaveButton"), Button).PerformClick()
            End If
        Next
    End Sub

    ' The form's coefficients, in the order B_Save writes them.
    Public Function Coefficients() As Integer()
        Return Run(Function() New Integer() {M.VHStg, M.VHOff, M.VLStg, M.VLOff, M.IHStg, M.IHOff, M.ILStg, M.ILOff})
    End Function

    ' Each test starts with "File" selected and no message seen.
    Public Sub Reset()
        Run(Sub()
                M.C_COMPorts.SelectedIndex = 0
                Messages.Clear()
            End Sub)
    End Sub

    ' Runs on the UI thread, as the program's own handlers do; fails after a timeout.
    Public Function Run(Of T)(ByVal f As Func(Of T)) As T
        Dim result As T, err As Exception = Nothing
        Dim done As New ManualResetEventSlim
        M.BeginInvoke(New Action(Sub()
                                     Try
                                         result = f()
                                     Catch ex As Exception
                                         err = ex
                                     End Try
                                     done.Set()
                                 End Sub))
        If Not done.Wait(30000) Then Throw New TimeoutException("UI thread busy")
        If err IsNot Nothing Then Throw New TargetInvocationException(err)
        Return result
    End Function

    Public Sub Run(ByVal a As Action)
        Run(Function()
                a()
                Return 0
            End Function)
    End Sub

    Public Sub Click(ByVal b As Button)
        Run(Sub() b.PerformClick())
    End Sub

    ' A mouse press on b as the message loop delivers it: down and up through the window procedure,
    ' where an exception from the handler goes to Application.ThreadException.
    Public Sub Press(ByVal b As Button)
        Dim xplat As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI")
        Dim msg As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.Msg")
        Dim send As MethodInfo = xplat.GetMethod("SendMessage", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static,
                                                 Nothing, {GetType(IntPtr), msg, GetType(IntPtr), GetType(IntPtr)}, Nothing)
        Run(Sub()
                Dim at As New IntPtr(b.Height \ 2 << 16 Or b.Width \ 2)
                send.Invoke(Nothing, {b.Handle, [Enum].ToObject(msg, &H201), New IntPtr(1), at})
                send.Invoke(Nothing, {b.Handle, [Enum].ToObject(msg, &H202), IntPtr.Zero, at})
            End Sub)
    End Sub

    Public Sub WaitFor(ByVal ok As Func(Of Boolean), ByVal what As String, Optional ByVal ms As Integer = 5000)
        Dim t As Stopwatch = Stopwatch.StartNew
        While Not Run(ok)
            If t.ElapsedMilliseconds > ms Then Assert.True(False, "timed out waiting for " & what)
            Thread.Sleep(50)
        End While
    End Sub

    Public Function Field(ByVal o As Object, ByVal name As String) As Object
        Return FieldOf(o, name).GetValue(o)
    End Function

    Public Function FieldOf(ByVal o As Object, ByVal name As String) As FieldInfo
        Dim t As Type = o.GetType
        While t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance) Is Nothing
            t = t.BaseType
        End While
        Return t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
    End Function

    Public Function CallPrivate(ByVal o As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return o.GetType.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(o, args)
    End Function

    ' Writes a .kui file the way B_Save does: a version line, eight coefficients, then 500 records of
    ' UH, UL, IH, IL, each high byte first.
    Public Function Kui(ByVal name As String, ByVal coef() As Integer, ByVal record As Func(Of Integer, Integer())) As String
        Dim file As String = Path.Combine(Dir, name)
        Using w As New StreamWriter(file)
            w.WriteLine("1.0:KUI-UI-Messer File")
            For Each c As Integer In coef
                w.WriteLine(c)
            Next
            For r As Integer = 0 To 499
                For Each v As Integer In record(r)
                    w.Write(Chr(v \ 256))
                    w.Write(Chr(v Mod 256))
                Next
            Next
        End Using
        Return file
    End Function

    ' The first serial port that the form lists; MSCOMM_PORT (set by Pair) names the pty behind it.
    Public Sub SelectPort()
        Run(Sub()
                Assert.True(M.C_COMPorts.Items.Count > 1, "no serial port listed (/dev/ttyS*, ttyUSB*, ttyACM*)")
                M.C_COMPorts.SelectedIndex = 1
            End Sub)
    End Sub
End Module

' A socat pty pair: the program's end (MSCOMM_PORT points at it) and the device's end, Dev.
Public Class Pair
    Implements IDisposable
    Public ReadOnly Dev As String
    Private ReadOnly Socat As Process

    Public Sub New()
        Dim app As String = Path.Combine(Dir, "port" & Environment.TickCount)
        Dev = app & ".dev"
        Socat = Process.Start("socat", "pty,raw,echo=0,link=" & app & " pty,raw,echo=0,link=" & Dev)
        Dim t As Stopwatch = Stopwatch.StartNew
        While Not (File.Exists(app) AndAlso File.Exists(Dev)) AndAlso t.ElapsedMilliseconds < 5000
            Thread.Sleep(50)
        End While
        Environment.SetEnvironmentVariable("MSCOMM_PORT", app)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Socat.Kill()
    End Sub
End Class

' The device stand-in on a pair of its own; Send writes a line to its standard input.
Public Class Device
    Inherits Pair
    Private ReadOnly Proc As Process

    Public Sub New()
        Dim exe As String = Path.Combine(Path.GetDirectoryName(GetType(Device).Assembly.Location), "KEDevice.exe")
        Proc = Process.Start(New ProcessStartInfo("mono", exe & " " & Dev) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Proc.BeginOutputReadLine()
    End Sub

    Public Sub Send(ByVal line As String)
        Proc.StandardInput.WriteLine(line)
        Proc.StandardInput.Flush()
    End Sub

    Public Overrides Sub Dispose()
        If Not Proc.HasExited Then Proc.Kill()
        MyBase.Dispose()
    End Sub
End Class

' A pair whose device end answers each two-byte command with the next byte of a script, and
' records the commands as "first,second".
Public Class Scripted
    Inherits Pair
    Private ReadOnly Seen As New List(Of String)

    Public Sub New(ByVal answers() As Byte)
        Dim device As New Thread(
            Sub()
                Try
                    Using input As New FileStream(Dev, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                          output As New FileStream(Dev, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
                        For Each answer As Byte In answers
                            Dim cmd(1) As Byte
                            If input.Read(cmd, 0, 2) = 1 Then input.Read(cmd, 1, 1)
                            SyncLock Seen
                                Seen.Add(cmd(0) & "," & cmd(1))
                            End SyncLock
                            output.WriteByte(answer)
                            output.Flush()
                        Next
                    End Using
                Catch ex As IOException
                End Try
            End Sub) With {.IsBackground = True}
        device.Start()
    End Sub

    Public Function Commands() As String()
        SyncLock Seen
            Return Seen.ToArray
        End SyncLock
    End Function
End Class
