Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Starts the program's form as its exe does, with the three settings files beside the program,
' and removes them after each test.
Public MustInherit Class FormTest
    Implements IDisposable

    Protected form As PopClient
    Protected ReadOnly Files As String() = {"EmRedServers.ini", "EmRed.ini", "EmRedFilters.ini"}

    Protected Function SettingsFile(ByVal name As String) As String
        Return Path.Combine(Application.StartupPath, name)
    End Function

    ' One account on the test servers: dovecot's alice on 10110, forwarding through 10025.
    Protected Sub WriteAccount()
        File.WriteAllLines(SettingsFile("EmRedServers.ini"), {"127.0.0.1", "127.0.0.1", "alice", "secret", "Test", "10110", "10025",
            "bob@example.org", "True", "alice@example.org", "NULL", "NULL", "NULL", "NULL"})
    End Sub

    Protected Sub Start()
        form = New PopClient
        form.Show()
        Application.DoEvents()
    End Sub

    ' Runs action, closes the modal window (MsgBox or dialog) that it opens and returns its title.
    Protected Function CloseDialog(ByVal action As Action) As String
        Dim title As String = Nothing
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each open As Form In Application.OpenForms
                                           If open.Modal Then title = open.Text : open.Close() : Exit For
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return title
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then
            form.aTimer.Dispose()
            form.Dispose()
        End If
        For Each name As String In Files
            File.Delete(SettingsFile(name))
        Next
    End Sub
End Class
