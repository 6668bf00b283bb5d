Imports System.Reflection

''' <summary>
''' Plays the user for the tests. A timer that ticks inside the program's modal loops answers its
''' message boxes, recording their texts, and hands each dialog that opens to the next queued step.
''' NewProfile gives each test an empty user profile: no settings, a new home folder, logged off.
''' </summary>
Public Class Desktop

    Protected Shared _Timer As Timer = Nothing
    Protected Shared _Answers As New Queue(Of DialogResult)
    Protected Shared _Steps As New Queue(Of KeyValuePair(Of Type, Action(Of Form)))
    Protected Shared _Handled As New List(Of Form)
    Protected Shared _Driven As New List(Of Form)

    ''' <summary>
    ''' The texts of the message boxes shown since NewProfile, in order.
    ''' </summary>
    Public Shared ReadOnly Messages As New List(Of String)

    Public Shared Function NewProfile() As String
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Jalmetra", False)
        Settings.Load()
        Dim home As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cards-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(home)
        Settings.CurrentSettings.HomeFolder = home
        Settings.CurrentSettings.ExecuteSetup = False
        If Authentication.Authenticated Then Authentication.LogOff()
        Messages.Clear()
        _Answers.Clear()
        _Steps.Clear()
        _Handled.Clear()
        _Driven.Clear()
        If _Timer Is Nothing Then
            _Timer = New Timer
            _Timer.Interval = 50
            AddHandler _Timer.Tick, AddressOf TickHandler
        End If
        _Timer.Enabled = True
        Return home
    End Function

    ''' <summary>
    ''' How the next message boxes are answered; an unanswered one is closed with OK.
    ''' </summary>
    Public Shared Sub Answer(ByVal ParamArray results() As DialogResult)
        For Each result As DialogResult In results
            _Answers.Enqueue(result)
        Next
    End Sub

    ''' <summary>
    ''' The next form of type T that opens is handed to the action, which fills it and sets its
    ''' DialogResult to close it.
    ''' </summary>
    Public Shared Sub OnShown(Of T As Form)(ByVal action As Action(Of T))
        _Steps.Enqueue(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) action(CType(f, T))))
    End Sub

    ''' <summary>
    ''' True when every queued step has run.
    ''' </summary>
    Public Shared ReadOnly Property Done() As Boolean
        Get
            Return _Steps.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' A control of a form, by the name of its Protected WithEvents field.
    ''' </summary>
    Public Shared Function Part(Of T)(ByVal owner As Object, ByVal name As String) As T
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim type As Type = owner.GetType()
        Do While type IsNot Nothing
            Dim prop As PropertyInfo = type.GetProperty(name, flags Or BindingFlags.DeclaredOnly)
            If prop IsNot Nothing Then Return CType(prop.GetValue(owner, Nothing), T)
            Dim field As FieldInfo = type.GetField(name, flags Or BindingFlags.DeclaredOnly)
            If field IsNot Nothing Then Return CType(field.GetValue(owner), T)
            type = type.BaseType
        Loop
        Throw New ArgumentException(name)
    End Function

    ''' <summary>
    ''' Lets the program's own queued window messages and timers run for a while.
    ''' </summary>
    Public Shared Sub Wait(ByVal milliseconds As Integer)
        Dim until As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        Do While DateTime.Now < until
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' How many links the browser stand-in has logged so far.
    ''' </summary>
    Public Shared Function BrowsedCount() As Integer
        Dim log As String = Environment.GetEnvironmentVariable("BROWSER_LOG")
        Return If(File.Exists(log), File.ReadAllLines(log).Length, 0)
    End Function

    ''' <summary>
    ''' The links logged after the first ones, once there are count of them or five seconds have
    ''' passed: the browser stand-in runs as a process of its own.
    ''' </summary>
    Public Shared Function Browsed(ByVal before As Integer, ByVal count As Integer) As String()
        Dim until As DateTime = DateTime.Now.AddSeconds(5)
        Do While BrowsedCount() < before + count AndAlso DateTime.Now < until
            Threading.Thread.Sleep(50)
        Loop
        Return File.ReadAllLines(Environment.GetEnvironmentVariable("BROWSER_LOG")).Skip(before).ToArray()
    End Function

    ''' <summary>
    ''' While a message box is open, a dialog's accept handler may still be running under it, so
    ''' steps wait for the next tick without one. A dialog whose step is still running (it opened
    ''' another dialog) takes no other step until that one is done.
    ''' </summary>
    Protected Shared Sub TickHandler(ByVal sender As Object, ByVal e As EventArgs)
        Dim forms As List(Of Form) = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
        Dim boxes As List(Of Form) = forms.Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
        For Each box As Form In boxes.Except(_Handled).ToList()
            _Handled.Add(box)
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)))
            box.DialogResult = If(_Answers.Count > 0, _Answers.Dequeue(), DialogResult.OK)
        Next
        If boxes.Count > 0 OrElse _Steps.Count = 0 Then Return

        Dim dialog As Form = forms.FirstOrDefault(Function(f) _Steps.Peek().Key.IsInstanceOfType(f) AndAlso Not _Driven.Contains(f))
        If dialog Is Nothing Then Return
        ' Run outside this tick, so the message boxes the step leads to are answered too. A
        ' dialog that stays open, after a refused accept, takes the next step as well.
        dialog.BeginInvoke(New Action(Of Form, Action(Of Form))(AddressOf RunStep), dialog, _Steps.Dequeue().Value)
    End Sub

    ''' <summary>
    ''' A step that fails closes its dialog, so the test fails instead of waiting for ever.
    ''' </summary>
    Protected Shared Sub RunStep(ByVal dialog As Form, ByVal action As Action(Of Form))
        _Driven.Add(dialog)
        Try
            action(dialog)
        Catch ex As Exception
            TestContext.Progress.WriteLine(ex.ToString())
            dialog.DialogResult = DialogResult.Cancel
        Finally
            _Driven.Remove(dialog)
        End Try
    End Sub

End Class
