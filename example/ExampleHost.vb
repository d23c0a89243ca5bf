Imports J2BasePI
Imports J2_BRILADEX_PP_PI

''' <summary>
''' Stands in for the host accounting program: it creates the plug-in, keeps its "General" setting
''' in the file named on the command line, shows its settings in a PropertyGrid and runs its jobs.
''' </summary>
Module ExampleHost
    ''' <summary>
    ''' Path taken from the second argument; OnSettingsAction reads and writes it, so it must be set
    ''' before any plug-in call can raise SettingsAction.
    ''' </summary>
    Private SettingsFile As String

    <STAThread>
    Function Main(args As String()) As Integer
        ' Import and export also index args(2) and args(3); when those are absent, the
        ' IndexOutOfRangeException is caught below and the exit code is 1.
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: ExampleHost.exe about|settings SETTINGS.xml" & vbLf &
                                    "       ExampleHost.exe import SETTINGS.xml DATA.xml SUPPLIERCODE" & vbLf &
                                    "       ExampleHost.exe export SETTINGS.xml DATA.xml REFERENCE")
            ' Exit codes are 2 for a usage error or unknown command, 1 for any exception and 0 for
            ' success.
            Return 2
        End If
        SettingsFile = args(1)
        Dim oPlugin As New PI
        ' The handlers are attached before any command runs, so settings reads, writes and dialogs
        ' raised during a command reach this host.
        AddHandler oPlugin.SettingsAction, AddressOf OnSettingsAction
        AddHandler oPlugin.PropertyGridSettings, AddressOf OnPropertyGridSettings
        Try
            Select Case args(0)
                Case "about"
                    With oPlugin
                        ' Logo is listed by its Size, because an Image prints only its type name.
                        For Each Item In New Dictionary(Of String, Object) From {
                                {"Name", .Name}, {"AboutFullName", .AboutFullName}, {"AboutDescription", .AboutDescription},
                                {"AboutAuthor", .AboutAuthor}, {"AboutCopyright", .AboutCopyright}, {"AboutVersion", .AboutVersion},
                                {"AboutDate", .AboutDate}, {"DLLFile", .DLLFile}, {"UID", .UID}, {"SortOrder", .SortOrder},
                                {"Enabled", .Enabled}, {"ToolTipText", .ToolTipText}, {"FileDialogFilter", .FileDialogFilter},
                                {"FileLocation", .FileLocation}, {"PreProcessorType", .PreProcessorType}, {"Logo", .Logo.Size}}
                            Console.WriteLine("{0}: {1}", Item.Key, Item.Value)
                        Next
                    End With
                Case "settings"
                    ' Clicks the plug-in's own Settings menu item as a user would; First throws if
                    ' no item has that exact text, and the catch turns that into exit code 1.
                    oPlugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "Settings").PerformClick()
                Case "import"
                    Using oReader As New StreamReader(args(2))
                        ' The second stream is Nothing and args(3) is the supplier code; each
                        ' returned element is printed under its key.
                        For Each Result In oPlugin.PreProcessData(oReader, Nothing, args(3))
                            Console.WriteLine("{0}:{1}{2}", Result.Key, vbLf, Result.Value)
                        Next
                    End Using
                Case "export"
                    oPlugin.ExportTransaction(XElement.Load(args(2)), args(3))
                Case Else
                    Console.Error.WriteLine("Unknown command '{0}'", args(0))
                    Return 2
            End Select
        Catch ex As Exception
            Console.Error.WriteLine("{0}: {1}", ex.GetType.Name, ex.Message)
            Return 1
        End Try
        Return 0
    End Function

    Private Sub OnSettingsAction(sender As Object, e As PluginSettingsEventArgs)
        ' Only the General setting is kept, so for any other name SettingValue stays as the
        ' plug-in set it.
        If e.SettingName <> "General" Then Return
        Select Case e.SettingAction
            Case PluginSettingsEventArgs.enumSettingAction.Read
                ' Before the first Update there is no file, so serialized defaults are handed back
                ' instead of nothing.
                e.SettingValue = If(File.Exists(SettingsFile), File.ReadAllText(SettingsFile), New clsPluginSettings().SerializeToXML)
            Case PluginSettingsEventArgs.enumSettingAction.Update
                File.WriteAllText(SettingsFile, e.SettingValue)
        End Select
    End Sub

    ''' <summary>
    ''' sender is the object to edit; e.Cancel ends true unless OK is pressed, so Cancel and closing
    ''' the window both count as refusal.
    ''' </summary>
    Private Sub OnPropertyGridSettings(sender As Object, e As ComponentModel.CancelEventArgs)
        Using oForm As New Form With {.Text = "Plug-in Settings", .Width = 480, .Height = 560}
            Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            oForm.Controls.Add(New PropertyGrid With {.SelectedObject = sender, .Dock = DockStyle.Fill})
            ' Added after the grid, the buttons are docked first, so they take the bottom edge
            ' with Cancel lowest, and the grid fills what is left.
            oForm.Controls.AddRange({btnOK, btnCancel})
            oForm.AcceptButton = btnOK
            oForm.CancelButton = btnCancel
            e.Cancel = oForm.ShowDialog() <> DialogResult.OK
        End Using
    End Sub
End Module
