Imports System.Diagnostics
Imports System.IO
Imports System.Threading

''' <summary>
''' Starts the program as its user does (VB's application framework with the main form) and
''' answers each window that comes up, as a user would. Each job runs in a process of this exe,
''' which lies beside InterfaceUpdate.exe, so the program's StartupPath is this folder.
''' </summary>
Public Class FormDriver

    Public Shared ReadOnly OutDir As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>Names of the forms answered, in order.</summary>
    Public ReadOnly Seen As New List(Of String)

    Private ReadOnly steps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))

    ''' <summary>
    ''' In the job's own process: runs the named scenario of InterfaceUpdateTests and prints what it
    ''' returns, a line each.
    ''' </summary>
    Public Shared Function Main(ByVal args As String()) As Integer
        Try
            Console.OutputEncoding = System.Text.Encoding.UTF8
            Dim watchdog As New System.Threading.Timer(Sub(o) Environment.Exit(2), Nothing, 30000, Timeout.Infinite)
            Dim lines = CType(GetType(InterfaceUpdateTests).GetMethod(args(0)).Invoke(Nothing, Nothing), String())
            For Each line As String In lines
                Console.WriteLine(line)
            Next
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            Return 1
        End Try
    End Function

    ''' <summary>Runs a scenario in a process of its own and returns the lines it printed.</summary>
    Public Shared Function RunScenario(ByVal scenario As String) As String()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(OutDir, "InterfaceUpdate.Tests.exe") & """ " & scenario)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.StandardOutputEncoding = System.Text.Encoding.UTF8
        info.WorkingDirectory = OutDir
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(output)
            Return output.Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(ChrW(13))).ToArray()
        End Using
    End Function

    ''' <summary>When the named form (a message box by its type name) is the front window, do this.</summary>
    Public Function Answer(ByVal name As String, ByVal act As Action(Of Form)) As FormDriver
        steps.Enqueue(New KeyValuePair(Of String, Action(Of Form))(name, act))
        Return Me
    End Function

    ''' <summary>Runs the program in workDir (the current folder) until its main form closes.</summary>
    Public Sub Run(ByVal workDir As String)
        Dim timer As New System.Windows.Forms.Timer()
        timer.Interval = 200
        AddHandler timer.Tick, AddressOf OnTick
        timer.Start()
        Directory.SetCurrentDirectory(workDir)
        Dim app As New Global.InterfaceUpdate.My.MyApplication()
        app.Run(New String() {})
        timer.Stop()
    End Sub

    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs)
        Dim front As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
        If front Is Nothing OrElse steps.Count = 0 Then Return
        Dim name As String = If(front.Name <> "", front.Name, front.GetType().Name)
        If name <> steps.Peek().Key Then Return
        Dim act As Action(Of Form) = steps.Dequeue().Value
        Seen.Add(name)
        ' Acted on after the tick returns: a dialog opened by the action blocks, and Mono does not
        ' tick a timer whose handler is still running.
        front.BeginInvoke(act, front)
    End Sub

    ''' <summary>Clicks the named button of a form.</summary>
    Public Shared Function Click(ByVal name As String) As Action(Of Form)
        Return Sub(f) CType(f.Controls.Find(name, True)(0), Button).PerformClick()
    End Function

    Public Shared Function Text(ByVal f As Form, ByVal name As String) As String
        Return f.Controls.Find(name, True)(0).Text
    End Function

    ''' <summary>A message box's text.</summary>
    Public Shared Function MessageText(ByVal f As Form) As String
        Return CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
    End Function

    ''' <summary>Writes the ini beside the program, naming the firmware file.</summary>
    Public Shared Sub WriteIni(ByVal motnam As String, ByVal version As String)
        File.WriteAllText(Path.Combine(OutDir, "InterfaceUpdate.ini"),
                          "[data]" & vbCrLf & "motnam=" & motnam & vbCrLf & "version=" & version & vbCrLf)
    End Sub

    ''' <summary>An S-record line with its count and checksum.</summary>
    Public Shared Function SRecord(ByVal type As Integer, ByVal address As UInteger, ByVal data As Byte()) As String
        Dim addrLen As Integer = If(type = 3, 4, If(type = 2, 3, 2))
        Dim body As New List(Of Byte)
        body.Add(CByte(addrLen + data.Length + 1))
        For i As Integer = addrLen - 1 To 0 Step -1
            body.Add(CByte((address >> (8 * i)) And &HFF))
        Next
        body.AddRange(data)
        Dim sum As Integer = body.Sum(Function(b) CInt(b))
        Return "S" & type & String.Concat(body.Select(Function(b) b.ToString("X2"))) & (&HFF - (sum And &HFF)).ToString("X2")
    End Function

End Class
