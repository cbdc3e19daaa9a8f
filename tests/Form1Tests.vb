Imports System.Windows.Forms

Public Class Form1Tests
    <Fact>
    Public Sub StartOpensForm1()
        Dim title As String = Nothing
        ' Once the message loop goes idle, this records the first open form's title and closes
        ' that form so the entry point call can return.
        Dim closeOnIdle As EventHandler = Sub(sender, e)
                                              If Application.OpenForms.Count > 0 Then
                                                  title = Application.OpenForms(0).Text
                                                  Application.OpenForms(0).Close()
                                              End If
                                          End Sub
        AddHandler Application.Idle, closeOnIdle
        Try
            GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        Finally
            ' Removed in Finally so the handler cannot touch forms opened by later tests.
            RemoveHandler Application.Idle, closeOnIdle
        End Try
        Assert.Equal("Form1", title)
    End Sub
End Class
