''' <summary>
''' Plays the user at the message boxes the library shows itself: a timer that ticks inside their
''' modal loop records each box's text and closes it with the next of Answers, DefaultAnswer once
''' they run out. Create it on the test's thread.
''' </summary>
Public NotInheritable Class BoxCloser
    Implements IDisposable

    Public ReadOnly Answers As New Queue(Of DialogResult)
    Public DefaultAnswer As DialogResult
    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly Ticker As New Timer With {.Interval = 100}

    Public Sub New(Optional DefaultAnswer As DialogResult = DialogResult.OK)
        Me.DefaultAnswer = DefaultAnswer
        AddHandler Ticker.Tick, AddressOf CloseBoxes
        Ticker.Start()
    End Sub

    Private Sub CloseBoxes(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If Not f.Modal Then Continue For
            ' Mono's message box keeps its text in a private field.
            Texts.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)))
            f.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DefaultAnswer)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class

''' <summary>Test data files the hosts write.</summary>
Friend Module TestFiles
    ''' <summary>Writes Size bytes drawn from Seed to FullPath, its folder made first.</summary>
    Public Function WriteFile(ByVal FullPath As String, ByVal Size As Integer, ByVal Seed As Integer) As String
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FullPath))
        Dim data(Size - 1) As Byte
        Call New Random(Seed).NextBytes(data)
        IO.File.WriteAllBytes(FullPath, data)
        Return FullPath
    End Function

End Module
