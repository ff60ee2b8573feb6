Imports System.Reflection
Imports System.Windows.Forms
Imports NorveTec.DalraLin.Library.Plugin

''' <summary>
''' What the form tests share: reaching a form's own members, and answering its modal dialogs.
''' </summary>
Module FormAccess

    Public Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Private ReadOnly _answering As New Dictionary(Of Type, Timer)

    ''' <summary>A property (WithEvents fields are properties) or else a field, public or not.</summary>
    Public Function Member(ByVal o As Object, ByVal name As String) As Object
        Dim p As PropertyInfo = o.GetType.GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(o, Nothing)
        Return o.GetType.GetField(name, Flags).GetValue(o)
    End Function

    ''' <summary>
    ''' Answers the next dialog of type T to open, from within its modal loop, a few ticks after it
    ''' shows, once its Load has filled it. An earlier answer of the same type still waiting is
    ''' dropped, so it can't answer a later test's dialog.
    ''' </summary>
    Public Sub AnswerDialog(Of T As Form)(ByVal answer As Action(Of T))
        Dim waiting As Timer = Nothing
        If _answering.TryGetValue(GetType(T), waiting) Then waiting.Dispose()
        Dim tmr As New Timer With {.Interval = 50}
        _answering(GetType(T)) = tmr
        Dim seen As Integer = 0
        AddHandler tmr.Tick, Sub()
                                 Dim dlg As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                                 If dlg IsNot Nothing Then seen += 1
                                 If seen > 2 Then
                                     tmr.Dispose()
                                     _answering.Remove(GetType(T))
                                     answer(dlg)
                                 End If
                             End Sub
        tmr.Start()
    End Sub
    ''' <summary>Lets the forms handle their messages until the condition holds, at most ms.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 20000) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew
        While Not condition() AndAlso sw.ElapsedMilliseconds < ms
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function
    ''' <summary>The browser stand-in has written a whole line to its log.</summary>
    Public Function BrowserWasHanded(ByVal log As String) As Boolean
        Return System.IO.File.Exists(log) AndAlso System.IO.File.ReadAllText(log).EndsWith(vbLf)
    End Function
    ''' <summary>
    ''' Opens a library plug-in from the program's folder: the first type in the DLL that
    ''' implements iLibraryPlugin, its settings handler first, then language, colours and the first
    ''' NextMenu("").
    ''' </summary>
    Public Function OpenLibraryPlugin(ByVal dll As String, ByVal answer As iLibraryPlugin.GetApplicationSettingEventHandler) As iLibraryPlugin
        Dim plugAssembly As Assembly = Assembly.LoadFrom(IO.Path.Combine(NorveTec.DalraLin.Settings.ApplicationPath, dll))
        Dim t As Type = plugAssembly.GetTypes.First(Function(x) x.GetInterfaces.Contains(GetType(iLibraryPlugin)))
        Dim plugin As iLibraryPlugin = CType(Activator.CreateInstance(t), iLibraryPlugin)
        AddHandler plugin.GetApplicationSetting, answer
        plugin.SetLanguageStrings(NorveTec.DalraLin.Language.GetLanguageReader)
        plugin.SetColors(New Colors)
        Assert.True(plugin.NextMenu(""))
        Return plugin
    End Function
End Module
