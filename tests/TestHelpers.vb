Imports System.Reflection

''' <summary>
''' Opens the program's window as the program does (its default instance), reaches its private
''' members, and answers the dialogs it opens.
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

    ''' <summary>
    ''' The preview program in the temp folder, without its "(Generated: ...)" time line.
    ''' </summary>
    Public Function PreviewLines() As String()
        Return File.ReadAllLines(Path.Combine(Path.GetTempPath(), "wihowi_preview.nc")).Where(Function(l) Not l.StartsWith("(Generated")).ToArray()
    End Function

    Public ReadOnly Property ConfigPath As String
        Get
            Return Path.Combine(Application.StartupPath, "config.ini")
        End Get
    End Property

    ''' <summary>
    ''' A window with a root and a tip DXF imported (chords 200 and 150, one cutout on each surface,
    ''' sync lines at mid-chord) and a wing length of 600.
    ''' </summary>
    Public Function LoadWing(Optional keepConfig As Boolean = False) As importProfiles
        Dim dir = NewFolder()
        WriteDxf(Path.Combine(dir, "root.dxf"), 200, {(1, 60.0, 2.0, 4.0), (2, 130.0, 4.0, 3.0)}, {100.0})
        WriteDxf(Path.Combine(dir, "tip.dxf"), 150, {(1, 45.0, 1.5, 3.0), (2, 97.5, 3.0, 2.2)}, {75.0})
        Dim form = OpenWindow(keepConfig)
        AnswerDialogs(Sub() form.btnImportRoot.PerformClick(), Path.Combine(dir, "root.dxf"))
        AnswerDialogs(Sub() form.btnImportTip.PerformClick(), Path.Combine(dir, "tip.dxf"))
        form.txtWingLength.Text = "600"
        Return form
    End Function

    Public Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Dim m = target.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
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

    Public Function Points(form As importProfiles, name As String) As List(Of Point3D)
        Return DirectCast(GetPrivate(form, name), List(Of Point3D))
    End Function

    Public Function Cutouts(form As importProfiles, name As String) As List(Of List(Of Point3D))
        Return DirectCast(GetPrivate(form, name), List(Of List(Of Point3D)))
    End Function

    Public Sub SetPrivate(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    ''' <summary>
    ''' Runs action while the dialogs it opens are answered: a file dialog or a prompt gets the next
    ''' answer typed in and accepted; a message box is read and closed (a question closed this way
    ''' answers No). Returns the message box texts, as "caption: text".
    ''' </summary>
    Public Function AnswerDialogs(action As Action, ParamArray answers As String()) As List(Of String)
        Dim shown As New List(Of String)
        Dim pending As New Queue(Of String)(answers)
        Using timer As New Timer() With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) TypeOf x IsNot importProfiles AndAlso x.Visible).ToList()
                        Dim input = AllControls(f).FirstOrDefault(Function(c) (TypeOf c Is TextBox AndAlso Not DirectCast(c, TextBox).ReadOnly) OrElse
                                                                      (TypeOf c Is ComboBox AndAlso DirectCast(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown))
                        If input IsNot Nothing AndAlso pending.Count > 0 Then
                            input.Text = pending.Dequeue()
                            f.AcceptButton.PerformClick()
                        Else
                            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                            shown.Add(f.Text & ": " & If(text?.GetValue(f), ""))
                            f.Close()
                        End If
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

    Private Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "wihowi-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

End Module
