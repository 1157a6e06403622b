Imports System.Reflection

''' <summary>
''' Opens the program's window as the program does (its default instance), reaches its private
''' members, and answers the message boxes and prompts it shows.
''' </summary>
Public Module TestHelpers

    ''' <summary>
    ''' A new default instance of the window, shown so that its Load handlers run. config.ini is
    ''' removed first unless keepConfig, so the window starts with its defaults.
    ''' </summary>
    Public Function OpenWindow(Optional keepConfig As Boolean = False) As importProfiles
        If Not keepConfig Then File.Delete(ConfigPath)
        CloseWindow()
        Dim form = WiHoWi.My.MyProject.Forms.importProfiles
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Closes the default instance as the user does, so FormClosing saves config.ini.
    ''' </summary>
    Public Sub CloseWindow()
        Dim form = WiHoWi.My.MyProject.Forms.importProfiles
        If form.Visible Then form.Close()
        WiHoWi.My.MyProject.Forms.importProfiles = Nothing
    End Sub

    Public ReadOnly Property ConfigPath As String
        Get
            Return Path.Combine(Application.StartupPath, "config.ini")
        End Get
    End Property

    Public Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Dim m = target.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Try
            Return m.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function GetPrivate(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target)
    End Function

    Public Sub SetPrivate(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    ''' <summary>
    ''' Runs action while every message box or prompt that opens is read and closed (a question
    ''' closed this way answers No). Returns the texts shown.
    ''' </summary>
    Public Function AnswerDialogs(action As Action) As List(Of String)
        Dim shown As New List(Of String)
        Using timer As New Timer() With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) TypeOf x IsNot importProfiles).ToList()
                                           Dim text = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                           shown.Add(f.Text & ": " & If(text?.GetValue(f), ""))
                                           f.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

    Public Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "wihowi-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

End Module
