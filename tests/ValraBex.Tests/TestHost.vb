' The tests share ValraBex's static state (events, registry, thread culture): run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the calling program: records every Helper.Connection request, lets a test answer them,
''' and closes each message box the library opens with BoxAnswer, recording "caption|text".
''' Create it on the test's thread: its timer ticks inside the message box's modal loop.
''' </summary>
Friend NotInheritable Class TestHost
    Implements IDisposable

    Public ReadOnly Requests As New List(Of (Key As Helper.Messkeys, Type As Helper.ConnectionTypes, Data1 As Object, Data2 As Object, PlainText As String, AddData As Object))
    Public ReadOnly Boxes As New List(Of String)
    Public BoxAnswer As DialogResult = DialogResult.OK
    Public OnRequest As Action(Of Helper.Messkeys, Helper.ConnectionTypes, String)
    Private ReadOnly BoxCloser As New Timer With {.Interval = 50}

    Public Sub New()
        AddHandler Helper.Connection, AddressOf Answer
        AddHandler BoxCloser.Tick, AddressOf CloseBoxes
        BoxCloser.Start()
    End Sub

    Private Sub Answer(HpId As Helper.Messkeys, ID As Helper.ConnectionTypes, D1 As Object, D2 As Object, D3 As Object,
                       P1 As String, P2 As String, P3 As String, PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        Requests.Add((HpId, ID, D1, D2, PlainText, AddData))
        If OnRequest IsNot Nothing Then OnRequest(HpId, ID, PlainText)
    End Sub

    Private Sub CloseBoxes(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If f.GetType().Name <> "MessageBoxForm" Then Continue For
            ' Mono's message box keeps its text in a private field.
            Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)
            Boxes.Add(f.Text & "|" & CStr(text))
            f.DialogResult = BoxAnswer
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Helper.Connection, AddressOf Answer
        BoxCloser.Dispose()
    End Sub

    ''' <summary>
    ''' Mono keeps HKEY_CURRENT_USER under $HOME/.mono/registry and the other roots under
    ''' MONO_REGISTRY_PATH (else /etc/mono/registry), read at the first registry use: keep both in a
    ''' temporary HOME. Call before anything touches the registry.
    ''' </summary>
    Public Shared Sub Sandbox()
        Dim home As String = Environment.GetEnvironmentVariable("HOME")
        If home Is Nothing OrElse Not home.StartsWith(IO.Path.GetTempPath()) Then
            Throw New InvalidOperationException("Run the tests with HOME set to a temporary folder (HOME=$(mktemp -d)).")
        End If
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(home, "machine-registry"))
        End If
    End Sub

End Class
