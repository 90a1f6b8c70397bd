' Test helper: opens a copy of project/ in the host the way its start does, and answers message boxes.
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module ProjectHost
    Private watchdog As Threading.Timer
    Private currentTest As String
    ''' <summary>The display the tests started with, before Start takes it from the viewers.</summary>
    Public ReadOnly Display As String = Environment.GetEnvironmentVariable("DISPLAY")

    ''' <summary>Opens a fresh copy of the project folder; returns the main window.</summary>
    Public Function Start() As Form
        ' The whole run takes well under a minute: past ten, the test that hangs is named and the run ends.
        currentTest = New Diagnostics.StackTrace().GetFrame(1).GetMethod().Name
        If watchdog Is Nothing Then watchdog = New Threading.Timer(
            Sub()
                Try
                    Console.Error.WriteLine("The test run hangs in " & currentTest & "; open forms: " & String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.Text)))
                Finally
                    Diagnostics.Process.GetCurrentProcess().Kill()
                End Try
            End Sub, Nothing, 600000, Threading.Timeout.Infinite)
        Host.Shutdown()
        ' The last test's windows and pictures are finalized now, not on the finalizer thread while this test draws.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim source As String = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(Path.Combine(source, "project", "project.txt"))
            source = Path.GetDirectoryName(source.TrimEnd(Path.DirectorySeparatorChar))
        End While
        source = Path.Combine(source, "project")
        Dim target As String = Path.Combine(Path.GetTempPath(), "ckgl-" & Guid.NewGuid().ToString("N"))
        For Each dir As String In Directory.GetDirectories(source, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(dir.Replace(source, target))
        Next
        Directory.CreateDirectory(target)
        For Each file As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            IO.File.Copy(file, file.Replace(source, target))
        Next
        Dim main As Form = Host.Open(target)
        ' What the program opens through xdg-open gets no display, so that no viewer puts a window on the tests' screen.
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Return main
    End Function

    ''' <summary>Runs the action, answering every message box it shows; returns the messages in order.</summary>
    Public Function Answering(ByVal action As Action, Optional ByVal answer As DialogResult = DialogResult.OK) As List(Of String)
        Return AnsweringFile(action, Nothing, answer)
    End Function

    ''' <summary>Runs the action, answering message boxes with the answer and a file dialog with the file (Cancel where
    ''' Nothing): Mono's dialog is a form whose owner is the FileDialog; its name box is typed into, its button pressed.</summary>
    Public Function AnsweringFile(ByVal action As Action, ByVal file As String, Optional ByVal answer As DialogResult = DialogResult.OK) As List(Of String)
        Dim seen As New List(Of String)
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                        Dim owner As Reflection.FieldInfo = f.GetType().GetField("owner", flags)
                        If owner Is Nothing Then
                            ' Any other modal form (an error dialog, say) is closed and its title kept, so a test fails and never waits.
                            Dim text As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", flags)
                            seen.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                            f.DialogResult = answer
                        Else
                            Dim dialog As Object = owner.GetValue(f)
                            If file IsNot Nothing Then CType(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(dialog), ComboBox).Text = file
                            CType(GetType(FileDialog).GetField(If(file Is Nothing, "cancelButton", "openSaveButton"), flags).GetValue(dialog), Button).PerformClick()
                        End If
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function

    ''' <summary>The host control named on an open form.</summary>
    Public Function Control(ByVal form As String, ByVal name As String) As Foxtable.WinForm.ControlBase
        Return CType(GlobalProperties.Forms(form).Controls(name), Foxtable.WinForm.ControlBase)
    End Function

    ''' <summary>Clicks a button the way a user does.</summary>
    Public Sub Click(ByVal form As String, ByVal name As String)
        CType(Control(form, name).BaseControl, Button).PerformClick()
    End Sub
End Module

Public Module Steps
    ''' <summary>Types a value into a control of an open form.</summary>
    Public Sub Type(ByVal form As String, ByVal name As String, ByVal text As String)
        ProjectHost.Control(form, name).Text = text
    End Sub

    ''' <summary>Logs in through 登陆; returns the messages shown.</summary>
    Public Function Login(ByVal user As String, ByVal password As String) As List(Of String)
        Type("登陆", "ComboBox1", user)
        Type("登陆", "TextBox1", password)
        Return Answering(Sub() Click("登陆", "Button1"))
    End Function

    ''' <summary>Clicks a ribbon button of the main window's menu; returns the messages shown.</summary>
    Public Function Ribbon(ByVal text As String) As List(Of String)
        Dim item As ToolStripItem = RibbonItem(text)
        Return Answering(Sub() item.PerformClick())
    End Function

    ''' <summary>A ribbon button of the main window's menu.</summary>
    Public Function RibbonItem(ByVal text As String) As ToolStripItem
        Dim menu As MenuStrip = Host.MainWindow.Controls.OfType(Of MenuStrip)().Single()
        Return menu.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(g) g.DropDownItems.Cast(Of ToolStripItem)()).Single(Function(i) i.Text = text)
    End Function

    ''' <summary>Adds a user with the password and the rights, encrypted as 权限's save button writes them.</summary>
    Public Sub AddUser(ByVal name As String, ByVal password As String, ByVal rights As String)
        Scalar("insert into [权限] (名称,密码,权限) values (?,?,?)", name, EncryptFunction.EncryptText(password, "KEY_PLACEHOLDER_1", "SALT_PLACEHOLDER_1"), EncryptFunction.EncryptText(rights, "KEY_PLACEHOLDER_2", "SALT_PLACEHOLDER_2"))
    End Sub

    Public Function Scalar(ByVal sql As String, ParamArray ByVal values As Object()) As Object
        Dim cmd As New SQLCommand With {.ConnectionName = "ckgl", .CommandText = sql}
        For Each v As Object In values
            cmd.Parameters.Add("?", v)
        Next
        Return cmd.ExecuteScalar()
    End Function
End Module
