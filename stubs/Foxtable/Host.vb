' Stand-in for the host platform: its start. Opens the project folder, loads the eight parts, raises the project
' events, connects "ckgl", loads the DataTables, opens the forms and hands control, table and menu events to the
' handlers of the parts.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Public NotInheritable Class Host
        Friend Shared Tables As New TableCollection
        Friend Shared DataTables As New DataTableCollection
        Friend Shared Forms As New WinForm.FormCollection
        Private Shared _currentTable As Table
        Private Shared ReadOnly Parts As New Dictionary(Of String, Type)
        Private Shared status As SWF.StatusStrip

        Public Shared Sub Main(ByVal args As String())
            Open(If(args.Length > 0, args(0), "project"))
            ' An error in the project's code is shown, and the program goes on.
            AddHandler SWF.Application.ThreadException, Sub(s, e) SWF.MessageBox.Show(e.Exception.Message, e.Exception.GetType().Name, SWF.MessageBoxButtons.OK, SWF.MessageBoxIcon.Error)
            ' Runs until the main window is closed and the code has not opened it again.
            AddHandler SWF.Application.Idle, Sub() If Not Forms.Items.Values.Any(Function(f) f.OpensWithProject AndAlso f.Opened) Then SWF.Application.ExitThread()
            SWF.Application.Run()
        End Sub

        ''' <summary>The current table; a change raises the menu part's CurrentTableChanged event.</summary>
        Friend Shared Property CurrentTable As Table
            Get
                Return _currentTable
            End Get
            Set(ByVal value As Table)
                If value Is _currentTable Then Return
                _currentTable = value
                If value IsNot Nothing AndAlso MenuEvents.ContainsKey("CurrentTableChanged") Then RaiseMenu(MenuEvents("CurrentTableChanged"))
            End Set
        End Property

        ''' <summary>The window of the first form that opens with the project.</summary>
        Public Shared ReadOnly Property MainWindow As SWF.Form
            Get
                Dim main As WinForm.Form = Forms.Items.Values.FirstOrDefault(Function(f) f.OpensWithProject)
                Return If(main Is Nothing, Nothing, main.Window)
            End Get
        End Property

        ''' <summary>Opens the project in the folder, as the host's start does, and returns the main window.</summary>
        Public Shared Function Open(ByVal projectFolder As String) As SWF.Form
            Dim culture As CultureInfo = CType(CultureInfo.GetCultureInfo("zh-CN").Clone(), CultureInfo)
            culture.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
            culture.DateTimeFormat.DateSeparator = "-"
            culture.DateTimeFormat.LongTimePattern = "HH:mm:ss"
            Thread.CurrentThread.CurrentCulture = culture
            CultureInfo.DefaultThreadCurrentCulture = culture
            ProjectPathValue = Path.GetFullPath(projectFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            VarsValue = New VarCollection
            Tables = New TableCollection
            DataTables = New DataTableCollection
            Forms = New WinForm.FormCollection
            _currentTable = Nothing
            status = Nothing
            MainTable = Nothing
            Dim folder As String = Path.GetDirectoryName(New Uri(GetType(Host).Assembly.CodeBase).LocalPath)
            For Each file As String In Directory.GetFiles(folder, "0??_*.dll").OrderBy(Function(f) f)
                Parts(Path.GetFileNameWithoutExtension(file)) = Assembly.LoadFrom(file).GetType("UserCode")
            Next

            Dim connect As New BeforeConnectOuterDataSourceEventArgs With {.ProjectPath = ProjectPath}
            RaiseProjectEvent("BeforeConnectOuterDataSource", connect)
            Dim source As String = Regex.Match(connect.ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Jet.Connections("ckgl") = source.Replace("\"c, "/"c)
            RaiseProjectEvent("Initialize")
            ReadDefinitions(ProjectPath & "project.txt")

            For Each f As WinForm.Form In Forms.Items.Values.Where(Function(x) x.OpensWithProject).ToList()
                f.Open()
            Next
            If MainWindow IsNot Nothing Then
                status = New SWF.StatusStrip
                For i As Integer = 1 To 3
                    status.Items.Add(New SWF.ToolStripStatusLabel)
                Next
                Frame(MainWindow)
            End If
            RaiseProjectEvent("AfterOpenProject")
            Return MainWindow
        End Function

        Private Shared menu As SWF.MenuStrip
        Friend Shared Styles As New Dictionary(Of String, CellStyle)
        Friend Shared ReadOnly ContextCommands As New List(Of String())
        Private Shared ReadOnly MenuEvents As New Dictionary(Of String, String)

        ''' <summary>Puts the menu and status bar on the main window; they leave it when it closes, as the code may open it again.</summary>
        Friend Shared Sub Frame(ByVal window As SWF.Form)
            If status Is Nothing Then Return
            window.Controls.Add(status)
            If menu.Items.Count > 0 Then window.Controls.Add(menu)
            AddHandler window.FormClosed, Sub()
                                              window.Controls.Remove(status)
                                              window.Controls.Remove(menu)
                                          End Sub
        End Sub

        ''' <summary>Reads project.txt: data tables, forms with their controls, ribbon buttons and context commands.</summary>
        Private Shared Sub ReadDefinitions(ByVal file As String)
            menu = New SWF.MenuStrip
            Styles = New Dictionary(Of String, CellStyle)
            ContextCommands.Clear()
            MenuEvents.Clear()
            Dim form As WinForm.Form = Nothing
            For Each line As String In IO.File.ReadAllLines(file)
                If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For
                Dim f As String() = line.Trim().Split(ControlChars.Tab)
                If line.StartsWith(ControlChars.Tab) Then
                    Dim d As New WinForm.ControlDefinition With {.Name = f(0), .Kind = f(1), .Id = If(f(2) = "-", Nothing, f(2))}
                    For Each s As String In f.Skip(3)
                        Dim kv As String() = s.Split({"="c}, 2)
                        d.Settings(kv(0)) = If(kv.Length > 1, kv(1), "")
                    Next
                    form.Definitions.Add(d)
                    If d.Kind = "Table" AndAlso Not d.Settings.ContainsKey("table") Then
                        Dim t As New Table(form.Name & "_" & d.Name, New DataTable(Nothing, "ckgl", New System.Data.DataTable), Nothing)
                        Tables.Items(t.Name) = t
                        If d.Settings.ContainsKey("events") Then t.EventsPart = Parts(d.Settings("events"))
                    End If
                    Continue For
                End If
                Select Case f(0)
                    Case "datatable"
                        ' datatable NAME [PARENT] [EVENTS-PART] [load=FILTER]: loaded whole, or where FILTER; with a parent,
                        ' also shown as PARENT.NAME.
                        Dim dt As New DataTable(f(1), "ckgl", New System.Data.DataTable(f(1)))
                        DataTables.Items(f(1)) = dt
                        dt.LoadFilter = f.Where(Function(x) x.StartsWith("load=")).Select(Function(x) x.Substring(5)).FirstOrDefault()
                        dt.Load(False)
                        Tables.Items(f(1)) = New Table(f(1), dt, Nothing)
                        If f.Length > 2 AndAlso f(2) <> "-" Then
                            Dim t As New Table(f(2) & "." & f(1), dt, Tables(f(2)))
                            Tables.Items(t.Name) = t
                            If f.Length > 3 AndAlso Not f(3).Contains("=") Then t.EventsPart = Parts(f(3))
                        End If
                    Case "form"
                        form = New WinForm.Form(f(1), If(f(2) = "-", Nothing, f(2)), f.Contains("open"))
                        Dim size As String = f.FirstOrDefault(Function(x) x.StartsWith("size="))
                        If size IsNot Nothing Then form.Size = SizeOf(size.Substring(5))
                        Forms.Items(form.Name) = form
                    Case "style"
                        ' style NAME BACKCOLOR: a grid style that DrawCell gives a cell by name.
                        Styles(f(1)) = New CellStyle With {.BackColor = System.Drawing.ColorTranslator.FromHtml(f(2))}
                    Case "menu"
                        ' menu GROUP TEXT ID: a ribbon button whose Click_ID is in 006.
                        Dim group As SWF.ToolStripMenuItem = menu.Items.OfType(Of SWF.ToolStripMenuItem).FirstOrDefault(Function(m) m.Text = f(1))
                        If group Is Nothing Then
                            group = New SWF.ToolStripMenuItem(f(1))
                            menu.Items.Add(group)
                        End If
                        Dim handler As String = "Click_" & f(3)
                        group.DropDownItems.Add(f(2), Nothing, Sub() RaiseMenu(handler, New RibbonButtonEventArgs))
                    Case "context"
                        ' context TEXT ID: a command of every grid's context menu, whose Click_ID is in 006.
                        ContextCommands.Add(f.Skip(1).ToArray())
                    Case "event"
                        ' event NAME ID: a host event handled by NAME_ID of 006.
                        MenuEvents(f(1)) = f(1) & "_" & f(2)
                End Select
            Next
        End Sub

        ''' <summary>A ribbon button, context command or host event: runs its handler in 006.</summary>
        Friend Shared Sub RaiseMenu(ByVal handler As String, ParamArray ByVal args As Object())
            Invoke(Parts("006_My").GetMethod(handler, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static), args)
        End Sub

        ''' <summary>Runs Event_id of the control, or else the form-level Event_formid, from 002's handlers.</summary>
        Public Shared Sub Dispatch(ByVal form As WinForm.Form, ByVal id As String, ByVal eventName As String, ByVal e As EventArgs)
            Dim code As Type = Parts("002_part")
            Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static
            Dim m As MethodInfo = If(id Is Nothing, Nothing, code.GetMethod(eventName & "_" & id, flags))
            If m Is Nothing AndAlso form.Id IsNot Nothing Then m = code.GetMethod(eventName & "_" & form.Id, flags)
            If m IsNot Nothing Then Invoke(m, e)
        End Sub

        ''' <summary>Runs a table event of the part that holds the table's events (001, 003, 004, 005).</summary>
        Friend Shared Sub RaiseTableEvent(ByVal table As Table, ByVal eventName As String, ByVal e As EventArgs)
            If table.EventsPart Is Nothing Then Return
            Dim m As MethodInfo = table.EventsPart.GetMethod(eventName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
            If m IsNot Nothing Then Invoke(m, e)
        End Sub

        Private Shared Sub RaiseProjectEvent(ByVal name As String, ParamArray ByVal args As Object())
            Dim m As MethodInfo = Parts("008_My").GetMethod(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
            If m IsNot Nothing Then Invoke(m, args)
        End Sub

        Private Shared Sub Invoke(ByVal m As MethodInfo, ParamArray ByVal args As Object())
            Try
                m.Invoke(Nothing, args)
            Catch ex As TargetInvocationException
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            End Try
        End Sub

        Friend Shared Sub ShowStatus(ByVal index As Integer, ByVal text As String)
            If status IsNot Nothing AndAlso Not status.IsDisposed Then status.Items(index).Text = text
        End Sub

        ''' <summary>An icon file (backslashes allowed) as a picture, or Nothing where there is none.</summary>
        Friend Shared Function LoadImage(ByVal file As String) As System.Drawing.Image
            file = file.Replace("\"c, "/"c)
            Return If(IO.File.Exists(file), New System.Drawing.Icon(file).ToBitmap(), Nothing)
        End Function

        ''' <summary>A size written WxH in project.txt.</summary>
        Friend Shared Function SizeOf(ByVal text As String) As System.Drawing.Size
            Dim wh As String() = text.Split("x"c)
            Return New System.Drawing.Size(CInt(wh(0)), CInt(wh(1)))
        End Function

        ''' <summary>Closes every window without raising events; tests use it between runs.</summary>
        Public Shared Sub Shutdown()
            For Each f As WinForm.Form In Forms.Items.Values
                If f.Window IsNot Nothing Then f.Window.Dispose()
            Next
        End Sub
    End Class
End Namespace
