Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs a form on its own thread, on an Xvfb display when the tests have none, and clicks its
''' buttons as a user does: the message boxes that a click shows are read and answered.
''' </summary>
Public Class FormDriver
    Implements IDisposable

    Private Shared display As Process
    Public ReadOnly Form As Form
    Private ReadOnly ui As Thread

    Public Sub New(ByVal create As Func(Of Form))
        If display Is Nothing AndAlso String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then
            ' It is stopped once the tests' process has ended. Its number comes from the process's, since an
            ' Xvfb that is stopping removes the socket of a new one that took its number.
            display = Process.Start(New ProcessStartInfo("bash", "-c ""Xvfb :" & 1000 + Process.GetCurrentProcess().Id Mod 50000 & " -displayfd 1 -nolisten tcp & while kill -0 " & Process.GetCurrentProcess().Id &
                                                         " 2>/dev/null; do sleep 1; done; kill $!""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Environment.SetEnvironmentVariable("DISPLAY", ":" & display.StandardOutput.ReadLine())
        End If
        Dim shown As New ManualResetEvent(False)
        Dim made As Form = Nothing
        ui = New Thread(Sub()
                            made = create()
                            AddHandler made.Shown, Sub() shown.Set()
                            Application.Run(made)
                        End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        shown.WaitOne(60000)
        Form = made
    End Sub

    ''' <summary>Reads from the form on its own thread.</summary>
    Public Function Read(Of T)(ByVal getter As Func(Of Form, T)) As T
        Return CType(Form.Invoke(New Func(Of T)(Function() getter(Form))), T)
    End Function

    ''' <summary>Clicks a button and gives back the texts of the message boxes it showed, each answered with answer.</summary>
    Public Function Click(ByVal button As String, Optional ByVal answer As DialogResult = DialogResult.OK) As List(Of String)
        Dim texts As New List(Of String)
        Dim clicked = Form.BeginInvoke(New Action(Sub() CType(Form.Controls.Find(button, True)(0), Button).PerformClick()))
        Do Until clicked.IsCompleted
            Form.Invoke(New Action(Sub()
                                       For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.DialogResult = DialogResult.None).ToList()
                                           texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                           box.DialogResult = answer
                                       Next
                                   End Sub))
            Thread.Sleep(50)
        Loop
        Form.EndInvoke(clicked)
        Return texts
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Invoke(New Action(AddressOf Form.Close))
        ui.Join(30000)
    End Sub
End Class
