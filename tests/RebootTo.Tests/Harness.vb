Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32
Imports System.Runtime.CompilerServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the programs as their own start does, on an STA thread of the test process or as a
''' process of their own, and finds the windows that they open.
''' </summary>
Friend Module Harness
    Friend Const ServiceKey As String = "SYSTEM\CurrentControlSet\Services\SF-Reboot-To"
    Friend Const SettingsKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\System Functions\Reboot-To"

    ''' <summary>
    ''' Runs a test's body in a process of its own, as the program's own start would have it
    ''' (one run a process): True in the test runner, once that process has passed; False in the
    ''' process itself, where the body then runs.
    ''' </summary>
    Friend Function Isolated(<CallerFilePath> Optional ByVal file As String = "", <CallerMemberName> Optional ByVal test As String = "") As Boolean
        If Environment.GetEnvironmentVariable("REBOOTTO_TEST") IsNot Nothing Then Return False
        ' The output goes to a file: what the test process starts (a service, a server) may outlive it.
        Dim log As String = IO.Path.GetTempFileName()
        Dim info As New ProcessStartInfo("sh", "-c ""exec mono \""$0\"" \""$@\"" > \""$REBOOTTO_TEST\"" 2>&1"" """ & New Uri(GetType(Harness).Assembly.CodeBase).LocalPath & """ " & IO.Path.GetFileNameWithoutExtension(file) & " " & test) With {.UseShellExecute = False}
        info.EnvironmentVariables("REBOOTTO_TEST") = log
        Dim child As Process = Process.Start(info)
        If Not child.WaitForExit(300000) Then child.Kill()
        Dim output As String = IO.File.ReadAllText(log)
        IO.File.Delete(log)
        Assert.True(output.Contains("test passed"), output)
        Return True
    End Function

    Public Function Main(ByVal args As String()) As Integer
        Try
            Dim testClass As Type = GetType(Harness).Assembly.GetType("RebootTo.Tests." & args(0))
            Dim instance As Object = Activator.CreateInstance(testClass)
            Try
                Dim method As MethodInfo = testClass.GetMethod(args(1))
                ' A theory's row is the InlineData whose first value the runner passed.
                Dim row As Object() = Nothing
                If args.Length > 2 Then row = method.GetCustomAttributes(Of InlineDataAttribute)().SelectMany(Function(a) a.GetData(method)).First(Function(r) CStr(r(0)) = args(2))
                method.Invoke(instance, row)
            Finally
                If TypeOf instance Is IDisposable Then CType(instance, IDisposable).Dispose()
            End Try
            ' The runner reads this line: a program's finalizers may still fail while the process ends.
            Console.WriteLine("test passed")
            Environment.Exit(0)
        Catch ex As Exception
            Console.WriteLine(If(ex.InnerException, ex).ToString())
            Environment.Exit(1)
        End Try
        Return 1
    End Function

    Friend Function StartInProcess(ByVal main As Action(Of String()), ByVal ParamArray args As String()) As Thread
        Dim t As New Thread(Sub() main(args))
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        Return t
    End Function

    Friend Function RunProgram(ByVal exe As String, ByVal ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo("mono", exe & " " & String.Join(" ", args)) With {.UseShellExecute = False}
        Return Process.Start(info)
    End Function

    Friend Function WaitFor(Of T As Class)(ByVal find As Func(Of T), Optional ByVal seconds As Integer = 20) As T
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do
            Try
                Dim found As T = find()
                If found IsNot Nothing Then Return found
            Catch ex As Exception
                ' Not there yet, or the list of open forms changed while it was read.
            End Try
            Thread.Sleep(100)
        Loop While Date.Now < deadline
        Return Nothing
    End Function

    Friend Function OpenForm(Of F As Form)(Optional ByVal seconds As Integer = 20) As F
        Return WaitFor(Function() Application.OpenForms.OfType(Of F)().FirstOrDefault(Function(x) Not x.IsDisposed), seconds)
    End Function

    ''' <summary>The message box that is open, if one opens in time.</summary>
    Friend Function MessageBoxForm(Optional ByVal seconds As Integer = 20) As Form
        Return WaitFor(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.GetType().Name = "MessageBoxForm" AndAlso Not x.IsDisposed), seconds)
    End Function

    Friend Function Field(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    ''' <summary>Reads a message box's text and closes it.</summary>
    Friend Function Answer(ByVal box As Form) As String
        Dim text As String = CStr(Field(box, "msgbox_text"))
        Dim ok As Button = CType(Field(box, "buttons"), Button())(0)
        box.Invoke(Sub() ok.PerformClick())
        Return text
    End Function

    Friend Sub CloseForm(ByVal form As Form, ByVal program As Thread)
        form.Invoke(Sub() form.Close())
        Assert.True(program.Join(20000), "the program did not end")
    End Sub

    ''' <summary>Starts a program in the test process and then a second copy of it; the message that the running copy shows.</summary>
    Friend Function SecondStartMessage(Of F As Form)(ByVal main As Action(Of String()), ByVal exe As String) As String
        StartInProcess(main)
        OpenForm(Of F)()
        Thread.Sleep(3000)
        Assert.True(RunProgram(exe, "/x").WaitForExit(30000))
        Return Answer(MessageBoxForm())
    End Function

    ''' <summary>Installs the service stand-in with the version and the package that it offers, and the update check.</summary>
    Friend Sub InstallService(ByVal version As String, ByVal package As String, ByVal updateChecker As Object)
        Assert.True(RunProgram("RebootToService.exe", "/install", version, """" & package & """").WaitForExit(30000))
        Registry.SetValue(SettingsKey, "UpdateChecker", updateChecker)
    End Sub

    Friend Sub RemoveService()
        Dim pid As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\" & ServiceKey, "ProcessId", Nothing)
        If pid IsNot Nothing Then
            Try
                Process.GetProcessById(CInt(pid)).Kill()
            Catch ex As ArgumentException
            End Try
        End If
        Registry.LocalMachine.DeleteSubKeyTree(ServiceKey, False)
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\System Functions\Reboot-To", False)
    End Sub
End Module

''' <summary>
''' A test that starts with no Reboot-To service or settings on the machine and leaves none.
''' </summary>
Public MustInherit Class WithoutService
    Implements IDisposable

    Protected Sub New()
        RemoveService()
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        RemoveService()
    End Sub
End Class
