' Shows the form under Xvfb as the program does, on a LAN of the given units, and answers its
' message boxes as a user would.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Friend Module Harness
    Friend Const ShippedIdn As String = "ICS SyviRa,8013,1234567,01.12,01.03,Ver 17.05.02"
    Friend Answered As New List(Of String) 'captions of the message boxes answered
    Private Answers As New Queue(Of String)
    Private WithEvents Clicker As Timer

    ' No units given: the shipped VXI11units.txt.
    Friend Function Start(Optional ByVal units() As String = Nothing) As FirmwareUpdateForm
        ChDir(AppDomain.CurrentDomain.BaseDirectory)
        Call VXI11lib.disconnectEth488()
        VXI11lib.Units = Nothing
        If units IsNot Nothing Then VXI11lib.Units = New List(Of VXI11lib.Unit)(Array.ConvertAll(units, Function(u) New VXI11lib.Unit(u)))
        Answers.Clear()
        Answered.Clear()
        If Clicker IsNot Nothing Then Clicker.Dispose()
        Clicker = New Timer With {.Interval = 200, .Enabled = True} 'on this test's thread, where the boxes show
        Dim form As New FirmwareUpdateForm()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ' Started, then Find Server and Select and Create Link pressed.
    Friend Function Linked(Optional ByVal units() As String = Nothing) As FirmwareUpdateForm
        Dim form As FirmwareUpdateForm = Start(units)
        form.cmdFindSrvrs.PerformClick()
        form.cmdLink.PerformClick()
        Return form
    End Function

    ' A units file line: the shipped unit with another IDN.
    Friend Function Unit(ByVal idn As String) As String
        Return "192.168.0.254|inst0|" & idn & "|Bench 3 calibrator|00:0B:3C:12:34:67|1"
    End Function

    ' Queues the buttons to press on the next message boxes, in order.
    Friend Sub Answer(ParamArray buttons() As String)
        For Each b As String In buttons
            Answers.Enqueue(b)
        Next
    End Sub

    Private Sub Clicker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clicker.Tick
        For Each box As Form In Application.OpenForms
            If Not TypeOf box Is FirmwareUpdateForm And Answers.Count > 0 Then
                For Each c As Control In box.Controls
                    If TypeOf c Is Button And c.Text = Answers.Peek() Then
                        Answered.Add(box.Text)
                        Answers.Dequeue()
                        CType(c, Button).PerformClick()
                        Exit Sub
                    End If
                Next
            End If
        Next
    End Sub

    ' Raises a protected event of a control, as a user's action or the clock would.
    Friend Sub Raise(ByVal target As Object, ByVal handler As String)
        target.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, New Object() {EventArgs.Empty})
    End Sub
End Module
